<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAccueil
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
        Me.lblEtatLicence = New System.Windows.Forms.Label()
        Me.btnGenerateur = New System.Windows.Forms.Button()
        Me.btnRecuperation = New System.Windows.Forms.Button()
        Me.btnLicence = New System.Windows.Forms.Button()
        Me.btnDiagnostic = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblTitre
        '
        Me.lblTitre.AutoSize = True
        Me.lblTitre.Font = New System.Drawing.Font("Segoe UI Semibold", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitre.Location = New System.Drawing.Point(24, 20)
        Me.lblTitre.Name = "lblTitre"
        Me.lblTitre.Size = New System.Drawing.Size(330, 30)
        Me.lblTitre.TabIndex = 0
        Me.lblTitre.Text = "Générateur XML EDOF RENRODOR"
        '
        'lblEtatLicence
        '
        Me.lblEtatLicence.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblEtatLicence.Location = New System.Drawing.Point(27, 60)
        Me.lblEtatLicence.Name = "lblEtatLicence"
        Me.lblEtatLicence.Size = New System.Drawing.Size(430, 40)
        Me.lblEtatLicence.TabIndex = 1
        '
        'btnGenerateur
        '
        Me.btnGenerateur.Location = New System.Drawing.Point(30, 110)
        Me.btnGenerateur.Name = "btnGenerateur"
        Me.btnGenerateur.Size = New System.Drawing.Size(420, 34)
        Me.btnGenerateur.TabIndex = 2
        Me.btnGenerateur.Text = "Générer le XML EDOF depuis le catalogue Excel"
        Me.btnGenerateur.UseVisualStyleBackColor = True
        '
        'btnRecuperation
        '
        Me.btnRecuperation.Location = New System.Drawing.Point(30, 152)
        Me.btnRecuperation.Name = "btnRecuperation"
        Me.btnRecuperation.Size = New System.Drawing.Size(420, 34)
        Me.btnRecuperation.TabIndex = 3
        Me.btnRecuperation.Text = "Récupérer mon catalogue EDOF existant"
        Me.btnRecuperation.UseVisualStyleBackColor = True
        '
        'btnLicence
        '
        Me.btnLicence.Location = New System.Drawing.Point(30, 194)
        Me.btnLicence.Name = "btnLicence"
        Me.btnLicence.Size = New System.Drawing.Size(205, 34)
        Me.btnLicence.TabIndex = 4
        Me.btnLicence.Text = "Gestion de la licence"
        Me.btnLicence.UseVisualStyleBackColor = True
        '
        'btnDiagnostic
        '
        Me.btnDiagnostic.Location = New System.Drawing.Point(245, 194)
        Me.btnDiagnostic.Name = "btnDiagnostic"
        Me.btnDiagnostic.Size = New System.Drawing.Size(205, 34)
        Me.btnDiagnostic.TabIndex = 5
        Me.btnDiagnostic.Text = "Diagnostic"
        Me.btnDiagnostic.UseVisualStyleBackColor = True
        '
        'FormAccueil
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 250)
        Me.Controls.Add(Me.btnDiagnostic)
        Me.Controls.Add(Me.btnLicence)
        Me.Controls.Add(Me.btnRecuperation)
        Me.Controls.Add(Me.btnGenerateur)
        Me.Controls.Add(Me.lblEtatLicence)
        Me.Controls.Add(Me.lblTitre)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FormAccueil"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Générateur XML EDOF RENRODOR"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTitre As Label
    Friend WithEvents lblEtatLicence As Label
    Friend WithEvents btnGenerateur As Button
    Friend WithEvents btnRecuperation As Button
    Friend WithEvents btnLicence As Button
    Friend WithEvents btnDiagnostic As Button
End Class
