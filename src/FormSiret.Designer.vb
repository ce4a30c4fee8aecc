<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormSiret
    Inherits System.Windows.Forms.Form

    'Description : Libère les ressources utilisées par le formulaire.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Description : Exigé par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.pnlEntete = New System.Windows.Forms.Panel()
        Me.lblSousTitre = New System.Windows.Forms.Label()
        Me.lblTitre = New System.Windows.Forms.Label()
        Me.grpSiret = New System.Windows.Forms.GroupBox()
        Me.lblErreur = New System.Windows.Forms.Label()
        Me.lblCompteur = New System.Windows.Forms.Label()
        Me.lblAide = New System.Windows.Forms.Label()
        Me.txtSiret = New System.Windows.Forms.TextBox()
        Me.lblSiret = New System.Windows.Forms.Label()
        Me.lblInformation = New System.Windows.Forms.Label()
        Me.btnValider = New System.Windows.Forms.Button()
        Me.btnQuitter = New System.Windows.Forms.Button()
        Me.pnlEntete.SuspendLayout()
        Me.grpSiret.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlEntete
        '
        Me.pnlEntete.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(121, Byte), Integer))
        Me.pnlEntete.Controls.Add(Me.lblSousTitre)
        Me.pnlEntete.Controls.Add(Me.lblTitre)
        Me.pnlEntete.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlEntete.Location = New System.Drawing.Point(0, 0)
        Me.pnlEntete.Name = "pnlEntete"
        Me.pnlEntete.Size = New System.Drawing.Size(594, 93)
        Me.pnlEntete.TabIndex = 0
        '
        'lblSousTitre
        '
        Me.lblSousTitre.AutoSize = True
        Me.lblSousTitre.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSousTitre.ForeColor = System.Drawing.Color.White
        Me.lblSousTitre.Location = New System.Drawing.Point(31, 56)
        Me.lblSousTitre.Name = "lblSousTitre"
        Me.lblSousTitre.Size = New System.Drawing.Size(408, 17)
        Me.lblSousTitre.TabIndex = 1
        Me.lblSousTitre.Text = "Identification de l'établissement avant la première utilisation"
        '
        'lblTitre
        '
        Me.lblTitre.AutoSize = True
        Me.lblTitre.Font = New System.Drawing.Font("Segoe UI Semibold", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitre.ForeColor = System.Drawing.Color.White
        Me.lblTitre.Location = New System.Drawing.Point(28, 18)
        Me.lblTitre.Name = "lblTitre"
        Me.lblTitre.Size = New System.Drawing.Size(365, 32)
        Me.lblTitre.TabIndex = 0
        Me.lblTitre.Text = "SIRET DE VOTRE ÉTABLISSEMENT"
        '
        'grpSiret
        '
        Me.grpSiret.Controls.Add(Me.lblErreur)
        Me.grpSiret.Controls.Add(Me.lblCompteur)
        Me.grpSiret.Controls.Add(Me.lblAide)
        Me.grpSiret.Controls.Add(Me.txtSiret)
        Me.grpSiret.Controls.Add(Me.lblSiret)
        Me.grpSiret.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpSiret.Location = New System.Drawing.Point(31, 124)
        Me.grpSiret.Name = "grpSiret"
        Me.grpSiret.Size = New System.Drawing.Size(532, 146)
        Me.grpSiret.TabIndex = 1
        Me.grpSiret.TabStop = False
        Me.grpSiret.Text = "Identification"
        '
        'lblErreur
        '
        Me.lblErreur.AutoSize = True
        Me.lblErreur.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErreur.ForeColor = System.Drawing.Color.Firebrick
        Me.lblErreur.Location = New System.Drawing.Point(137, 109)
        Me.lblErreur.Name = "lblErreur"
        Me.lblErreur.Size = New System.Drawing.Size(278, 15)
        Me.lblErreur.TabIndex = 4
        Me.lblErreur.Text = "Le SIRET doit contenir exactement 14 chiffres."
        Me.lblErreur.Visible = False
        '
        'lblCompteur
        '
        Me.lblCompteur.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompteur.ForeColor = System.Drawing.Color.DimGray
        Me.lblCompteur.Location = New System.Drawing.Point(390, 78)
        Me.lblCompteur.Name = "lblCompteur"
        Me.lblCompteur.Size = New System.Drawing.Size(113, 18)
        Me.lblCompteur.TabIndex = 3
        Me.lblCompteur.Text = "0 / 14 chiffres"
        Me.lblCompteur.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblAide
        '
        Me.lblAide.AutoSize = True
        Me.lblAide.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAide.ForeColor = System.Drawing.Color.DimGray
        Me.lblAide.Location = New System.Drawing.Point(137, 80)
        Me.lblAide.Name = "lblAide"
        Me.lblAide.Size = New System.Drawing.Size(143, 13)
        Me.lblAide.TabIndex = 2
        Me.lblAide.Text = "Saisissez les 14 chiffres."
        '
        'txtSiret
        '
        Me.txtSiret.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSiret.Location = New System.Drawing.Point(140, 42)
        Me.txtSiret.MaxLength = 14
        Me.txtSiret.Name = "txtSiret"
        Me.txtSiret.Size = New System.Drawing.Size(363, 31)
        Me.txtSiret.TabIndex = 1
        '
        'lblSiret
        '
        Me.lblSiret.AutoSize = True
        Me.lblSiret.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSiret.Location = New System.Drawing.Point(24, 49)
        Me.lblSiret.Name = "lblSiret"
        Me.lblSiret.Size = New System.Drawing.Size(110, 19)
        Me.lblSiret.TabIndex = 0
        Me.lblSiret.Text = "Numéro SIRET :"
        '
        'lblInformation
        '
        Me.lblInformation.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInformation.ForeColor = System.Drawing.Color.DimGray
        Me.lblInformation.Location = New System.Drawing.Point(34, 288)
        Me.lblInformation.Name = "lblInformation"
        Me.lblInformation.Size = New System.Drawing.Size(526, 49)
        Me.lblInformation.TabIndex = 2
        Me.lblInformation.Text = "Ce SIRET servira de référence pour contrôler automatiquement les catalogues XML g" &
    "énérés. La fermeture de cette fenêtre annulera le démarrage du logiciel."
        '
        'btnValider
        '
        Me.btnValider.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(121, Byte), Integer))
        Me.btnValider.FlatAppearance.BorderSize = 0
        Me.btnValider.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnValider.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnValider.ForeColor = System.Drawing.Color.White
        Me.btnValider.Location = New System.Drawing.Point(322, 354)
        Me.btnValider.Name = "btnValider"
        Me.btnValider.Size = New System.Drawing.Size(241, 42)
        Me.btnValider.TabIndex = 3
        Me.btnValider.Text = "Valider et continuer"
        Me.btnValider.UseVisualStyleBackColor = False
        '
        'btnQuitter
        '
        Me.btnQuitter.BackColor = System.Drawing.Color.WhiteSmoke
        Me.btnQuitter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnQuitter.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnQuitter.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnQuitter.Location = New System.Drawing.Point(31, 354)
        Me.btnQuitter.Name = "btnQuitter"
        Me.btnQuitter.Size = New System.Drawing.Size(115, 42)
        Me.btnQuitter.TabIndex = 4
        Me.btnQuitter.Text = "Quitter"
        Me.btnQuitter.UseVisualStyleBackColor = False
        '
        'FormSiret
        '
        Me.AcceptButton = Me.btnValider
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnQuitter
        Me.ClientSize = New System.Drawing.Size(594, 422)
        Me.Controls.Add(Me.btnQuitter)
        Me.Controls.Add(Me.btnValider)
        Me.Controls.Add(Me.lblInformation)
        Me.Controls.Add(Me.grpSiret)
        Me.Controls.Add(Me.pnlEntete)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormSiret"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Générateur XML EDOF RENRODOR - Identification"
        Me.pnlEntete.ResumeLayout(False)
        Me.pnlEntete.PerformLayout()
        Me.grpSiret.ResumeLayout(False)
        Me.grpSiret.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlEntete As System.Windows.Forms.Panel
    Friend WithEvents lblSousTitre As System.Windows.Forms.Label
    Friend WithEvents lblTitre As System.Windows.Forms.Label
    Friend WithEvents grpSiret As System.Windows.Forms.GroupBox
    Friend WithEvents lblSiret As System.Windows.Forms.Label
    Friend WithEvents txtSiret As System.Windows.Forms.TextBox
    Friend WithEvents lblAide As System.Windows.Forms.Label
    Friend WithEvents lblCompteur As System.Windows.Forms.Label
    Friend WithEvents lblErreur As System.Windows.Forms.Label
    Friend WithEvents lblInformation As System.Windows.Forms.Label
    Friend WithEvents btnValider As System.Windows.Forms.Button
    Friend WithEvents btnQuitter As System.Windows.Forms.Button
End Class
