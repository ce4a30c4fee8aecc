<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormDiagnostic
    Inherits System.Windows.Forms.Form

    'Form écrase la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        pnlEntete = New Panel()
        lblSousTitre = New Label()
        lblTitre = New Label()
        txtDiagnostic = New RichTextBox()
        lblAide = New Label()
        btnTesterApi = New Button()
        btnCopier = New Button()
        btnOuvrirJournal = New Button()
        btnActualiser = New Button()
        btnFermer = New Button()
        pnlEntete.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlEntete
        ' 
        pnlEntete.BackColor = Color.FromArgb(CByte(35), CByte(75), CByte(145))
        pnlEntete.Controls.Add(lblSousTitre)
        pnlEntete.Controls.Add(lblTitre)
        pnlEntete.Dock = DockStyle.Top
        pnlEntete.Location = New Point(0, 0)
        pnlEntete.Name = "pnlEntete"
        pnlEntete.Size = New Size(824, 92)
        pnlEntete.TabIndex = 0
        ' 
        ' lblSousTitre
        ' 
        lblSousTitre.AutoSize = True
        lblSousTitre.Font = New Font("Segoe UI", 9.75F)
        lblSousTitre.ForeColor = Color.White
        lblSousTitre.Location = New Point(30, 56)
        lblSousTitre.Name = "lblSousTitre"
        lblSousTitre.Size = New Size(443, 17)
        lblSousTitre.TabIndex = 1
        lblSousTitre.Text = "Informations techniques à copier en cas de demande d'assistance"
        ' 
        ' lblTitre
        ' 
        lblTitre.AutoSize = True
        lblTitre.Font = New Font("Segoe UI Semibold", 18F, FontStyle.Bold)
        lblTitre.ForeColor = Color.White
        lblTitre.Location = New Point(27, 18)
        lblTitre.Name = "lblTitre"
        lblTitre.Size = New Size(285, 32)
        lblTitre.TabIndex = 0
        lblTitre.Text = "DIAGNOSTIC / SUPPORT"
        ' 
        ' txtDiagnostic
        ' 
        txtDiagnostic.BackColor = Color.White
        txtDiagnostic.Font = New Font("Consolas", 9.5F)
        txtDiagnostic.Location = New Point(30, 129)
        txtDiagnostic.Name = "txtDiagnostic"
        txtDiagnostic.ReadOnly = True
        txtDiagnostic.Size = New Size(764, 430)
        txtDiagnostic.TabIndex = 1
        txtDiagnostic.Text = ""
        txtDiagnostic.WordWrap = False
        ' 
        ' lblAide
        ' 
        lblAide.AutoSize = True
        lblAide.Font = New Font("Segoe UI", 8.5F)
        lblAide.ForeColor = Color.DimGray
        lblAide.Location = New Point(30, 574)
        lblAide.Name = "lblAide"
        lblAide.Size = New Size(670, 15)
        lblAide.TabIndex = 2
        lblAide.Text = "Le diagnostic ne transmet rien automatiquement : utilisez « Copier le diagnostic » uniquement si vous souhaitez le communiquer à RENRODOR."
        ' 
        ' btnTesterApi
        ' 
        btnTesterApi.Font = New Font("Segoe UI", 9F)
        btnTesterApi.Location = New Point(30, 608)
        btnTesterApi.Name = "btnTesterApi"
        btnTesterApi.Size = New Size(142, 40)
        btnTesterApi.TabIndex = 3
        btnTesterApi.Text = "Tester l'API RENRODOR"
        btnTesterApi.UseVisualStyleBackColor = True
        ' 
        ' btnCopier
        ' 
        btnCopier.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        btnCopier.Location = New Point(182, 608)
        btnCopier.Name = "btnCopier"
        btnCopier.Size = New Size(165, 40)
        btnCopier.TabIndex = 4
        btnCopier.Text = "Copier le diagnostic"
        btnCopier.UseVisualStyleBackColor = True
        ' 
        ' btnOuvrirJournal
        ' 
        btnOuvrirJournal.Font = New Font("Segoe UI", 9F)
        btnOuvrirJournal.Location = New Point(357, 608)
        btnOuvrirJournal.Name = "btnOuvrirJournal"
        btnOuvrirJournal.Size = New Size(154, 40)
        btnOuvrirJournal.TabIndex = 5
        btnOuvrirJournal.Text = "Dossier du journal"
        btnOuvrirJournal.UseVisualStyleBackColor = True
        ' 
        ' btnActualiser
        ' 
        btnActualiser.Font = New Font("Segoe UI", 9F)
        btnActualiser.Location = New Point(521, 608)
        btnActualiser.Name = "btnActualiser"
        btnActualiser.Size = New Size(120, 40)
        btnActualiser.TabIndex = 6
        btnActualiser.Text = "Actualiser"
        btnActualiser.UseVisualStyleBackColor = True
        ' 
        ' btnFermer
        ' 
        btnFermer.Font = New Font("Segoe UI", 9F)
        btnFermer.Location = New Point(651, 608)
        btnFermer.Name = "btnFermer"
        btnFermer.Size = New Size(143, 40)
        btnFermer.TabIndex = 7
        btnFermer.Text = "Fermer"
        btnFermer.UseVisualStyleBackColor = True
        ' 
        ' FormDiagnostic
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(824, 674)
        Controls.Add(btnFermer)
        Controls.Add(btnActualiser)
        Controls.Add(btnOuvrirJournal)
        Controls.Add(btnCopier)
        Controls.Add(btnTesterApi)
        Controls.Add(lblAide)
        Controls.Add(txtDiagnostic)
        Controls.Add(pnlEntete)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FormDiagnostic"
        StartPosition = FormStartPosition.CenterParent
        Text = "Générateur XML EDOF RENRODOR - Diagnostic / Support"
        pnlEntete.ResumeLayout(False)
        pnlEntete.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents pnlEntete As Panel
    Friend WithEvents lblTitre As Label
    Friend WithEvents lblSousTitre As Label
    Friend WithEvents txtDiagnostic As RichTextBox
    Friend WithEvents lblAide As Label
    Friend WithEvents btnTesterApi As Button
    Friend WithEvents btnCopier As Button
    Friend WithEvents btnOuvrirJournal As Button
    Friend WithEvents btnActualiser As Button
    Friend WithEvents btnFermer As Button
End Class
