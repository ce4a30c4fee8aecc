<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLicence
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitre = New System.Windows.Forms.Label()
        Me.lblSousTitre = New System.Windows.Forms.Label()
        Me.grpActivation = New System.Windows.Forms.GroupBox()
        Me.lblCle = New System.Windows.Forms.Label()
        Me.txtCleLicence = New System.Windows.Forms.TextBox()
        Me.btnActiver = New System.Windows.Forms.Button()
        Me.lblEtat = New System.Windows.Forms.Label()
        Me.btnDesactiver = New System.Windows.Forms.Button()
        Me.grpAchat = New System.Windows.Forms.GroupBox()
        Me.lblAchat = New System.Windows.Forms.Label()
        Me.btnAcheter = New System.Windows.Forms.Button()
        Me.btnFermer = New System.Windows.Forms.Button()
        Me.grpActivation.SuspendLayout()
        Me.grpAchat.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitre
        '
        Me.lblTitre.AutoSize = True
        Me.lblTitre.Font = New System.Drawing.Font("Segoe UI Semibold", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitre.Location = New System.Drawing.Point(24, 20)
        Me.lblTitre.Name = "lblTitre"
        Me.lblTitre.Size = New System.Drawing.Size(210, 30)
        Me.lblTitre.TabIndex = 0
        Me.lblTitre.Text = "Gestion de la licence"
        '
        'lblSousTitre
        '
        Me.lblSousTitre.AutoSize = True
        Me.lblSousTitre.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblSousTitre.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblSousTitre.Location = New System.Drawing.Point(27, 56)
        Me.lblSousTitre.Name = "lblSousTitre"
        Me.lblSousTitre.Size = New System.Drawing.Size(393, 15)
        Me.lblSousTitre.TabIndex = 1
        Me.lblSousTitre.Text = "Activez une licence annuelle ou accédez à la page d'achat RENRODOR Formation."
        '
        'grpActivation
        '
        Me.grpActivation.Controls.Add(Me.lblCle)
        Me.grpActivation.Controls.Add(Me.txtCleLicence)
        Me.grpActivation.Controls.Add(Me.btnActiver)
        Me.grpActivation.Controls.Add(Me.lblEtat)
        Me.grpActivation.Controls.Add(Me.btnDesactiver)
        Me.grpActivation.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.grpActivation.Location = New System.Drawing.Point(29, 94)
        Me.grpActivation.Name = "grpActivation"
        Me.grpActivation.Size = New System.Drawing.Size(626, 190)
        Me.grpActivation.TabIndex = 2
        Me.grpActivation.TabStop = False
        Me.grpActivation.Text = "Licence annuelle"
        '
        'lblCle
        '
        Me.lblCle.AutoSize = True
        Me.lblCle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblCle.Location = New System.Drawing.Point(20, 31)
        Me.lblCle.Name = "lblCle"
        Me.lblCle.Size = New System.Drawing.Size(81, 15)
        Me.lblCle.TabIndex = 0
        Me.lblCle.Text = "Clé de licence"
        '
        'txtCleLicence
        '
        Me.txtCleLicence.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtCleLicence.Location = New System.Drawing.Point(23, 52)
        Me.txtCleLicence.Name = "txtCleLicence"
        Me.txtCleLicence.Size = New System.Drawing.Size(577, 25)
        Me.txtCleLicence.TabIndex = 1
        '
        'btnActiver
        '
        Me.btnActiver.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnActiver.Location = New System.Drawing.Point(23, 91)
        Me.btnActiver.Name = "btnActiver"
        Me.btnActiver.Size = New System.Drawing.Size(280, 35)
        Me.btnActiver.TabIndex = 2
        Me.btnActiver.Text = "Activer la licence"
        Me.btnActiver.UseVisualStyleBackColor = True
        '
        'lblEtat
        '
        Me.lblEtat.AutoSize = True
        Me.lblEtat.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblEtat.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblEtat.Location = New System.Drawing.Point(20, 149)
        Me.lblEtat.Name = "lblEtat"
        Me.lblEtat.Size = New System.Drawing.Size(247, 15)
        Me.lblEtat.TabIndex = 4
        Me.lblEtat.Text = "Aucune licence annuelle n'est activée."
        '
        'btnDesactiver
        '
        Me.btnDesactiver.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnDesactiver.Location = New System.Drawing.Point(320, 91)
        Me.btnDesactiver.Name = "btnDesactiver"
        Me.btnDesactiver.Size = New System.Drawing.Size(280, 35)
        Me.btnDesactiver.TabIndex = 3
        Me.btnDesactiver.Text = "Désactiver ce poste"
        Me.btnDesactiver.UseVisualStyleBackColor = True
        '
        'grpAchat
        '
        Me.grpAchat.Controls.Add(Me.lblAchat)
        Me.grpAchat.Controls.Add(Me.btnAcheter)
        Me.grpAchat.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.grpAchat.Location = New System.Drawing.Point(29, 300)
        Me.grpAchat.Name = "grpAchat"
        Me.grpAchat.Size = New System.Drawing.Size(626, 119)
        Me.grpAchat.TabIndex = 3
        Me.grpAchat.TabStop = False
        Me.grpAchat.Text = "Acheter une licence"
        '
        'lblAchat
        '
        Me.lblAchat.AutoSize = True
        Me.lblAchat.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblAchat.Location = New System.Drawing.Point(20, 28)
        Me.lblAchat.Name = "lblAchat"
        Me.lblAchat.Size = New System.Drawing.Size(421, 15)
        Me.lblAchat.TabIndex = 0
        Me.lblAchat.Text = "L'achat s'effectue sur le site RENRODOR Formation. La clé sera ensuite activable ici."
        '
        'btnAcheter
        '
        Me.btnAcheter.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnAcheter.Location = New System.Drawing.Point(23, 59)
        Me.btnAcheter.Name = "btnAcheter"
        Me.btnAcheter.Size = New System.Drawing.Size(577, 35)
        Me.btnAcheter.TabIndex = 1
        Me.btnAcheter.Text = "Acheter une licence sur renrodor-formation.fr"
        Me.btnAcheter.UseVisualStyleBackColor = True
        '
        'btnFermer
        '
        Me.btnFermer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnFermer.Location = New System.Drawing.Point(475, 438)
        Me.btnFermer.Name = "btnFermer"
        Me.btnFermer.Size = New System.Drawing.Size(180, 34)
        Me.btnFermer.TabIndex = 4
        Me.btnFermer.Text = "Fermer"
        Me.btnFermer.UseVisualStyleBackColor = True
        '
        'FormLicence
        '
        Me.AcceptButton = Me.btnActiver
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnFermer
        Me.ClientSize = New System.Drawing.Size(684, 493)
        Me.Controls.Add(Me.btnFermer)
        Me.Controls.Add(Me.grpAchat)
        Me.Controls.Add(Me.grpActivation)
        Me.Controls.Add(Me.lblSousTitre)
        Me.Controls.Add(Me.lblTitre)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLicence"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Gestion de la licence - Générateur XML EDOF"
        Me.grpActivation.ResumeLayout(False)
        Me.grpActivation.PerformLayout()
        Me.grpAchat.ResumeLayout(False)
        Me.grpAchat.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTitre As Label
    Friend WithEvents lblSousTitre As Label
    Friend WithEvents grpActivation As GroupBox
    Friend WithEvents lblCle As Label
    Friend WithEvents txtCleLicence As TextBox
    Friend WithEvents btnActiver As Button
    Friend WithEvents lblEtat As Label
    Friend WithEvents btnDesactiver As Button
    Friend WithEvents grpAchat As GroupBox
    Friend WithEvents lblAchat As Label
    Friend WithEvents btnAcheter As Button
    Friend WithEvents btnFermer As Button
End Class
