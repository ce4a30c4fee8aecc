<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormConditions
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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
        Me.pnlEntete = New System.Windows.Forms.Panel()
        Me.lblSousTitre = New System.Windows.Forms.Label()
        Me.lblTitre = New System.Windows.Forms.Label()
        Me.tabDocuments = New System.Windows.Forms.TabControl()
        Me.tabCgu = New System.Windows.Forms.TabPage()
        Me.txtCgu = New System.Windows.Forms.RichTextBox()
        Me.tabConfidentialite = New System.Windows.Forms.TabPage()
        Me.txtConfidentialite = New System.Windows.Forms.RichTextBox()
        Me.lblVersionCgu = New System.Windows.Forms.Label()
        Me.lblVersionConfidentialite = New System.Windows.Forms.Label()
        Me.chkCgu = New System.Windows.Forms.CheckBox()
        Me.chkConfidentialite = New System.Windows.Forms.CheckBox()
        Me.lblEtat = New System.Windows.Forms.Label()
        Me.btnRefuser = New System.Windows.Forms.Button()
        Me.btnAccepter = New System.Windows.Forms.Button()
        Me.pnlEntete.SuspendLayout()
        Me.tabDocuments.SuspendLayout()
        Me.tabCgu.SuspendLayout()
        Me.tabConfidentialite.SuspendLayout()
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
        Me.pnlEntete.Size = New System.Drawing.Size(884, 92)
        Me.pnlEntete.TabIndex = 0
        '
        'lblSousTitre
        '
        Me.lblSousTitre.AutoSize = True
        Me.lblSousTitre.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lblSousTitre.ForeColor = System.Drawing.Color.White
        Me.lblSousTitre.Location = New System.Drawing.Point(31, 56)
        Me.lblSousTitre.Name = "lblSousTitre"
        Me.lblSousTitre.Size = New System.Drawing.Size(545, 17)
        Me.lblSousTitre.TabIndex = 1
        Me.lblSousTitre.Text = "Lecture obligatoire avant l'identification de l'établissement et le démarrage de l'" &
    "essai"
        '
        'lblTitre
        '
        Me.lblTitre.AutoSize = True
        Me.lblTitre.Font = New System.Drawing.Font("Segoe UI Semibold", 18.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitre.ForeColor = System.Drawing.Color.White
        Me.lblTitre.Location = New System.Drawing.Point(28, 18)
        Me.lblTitre.Name = "lblTitre"
        Me.lblTitre.Size = New System.Drawing.Size(482, 32)
        Me.lblTitre.TabIndex = 0
        Me.lblTitre.Text = "CONDITIONS D'UTILISATION ET CONFIDENTIALITÉ"
        '
        'tabDocuments
        '
        Me.tabDocuments.Controls.Add(Me.tabCgu)
        Me.tabDocuments.Controls.Add(Me.tabConfidentialite)
        Me.tabDocuments.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.tabDocuments.Location = New System.Drawing.Point(30, 116)
        Me.tabDocuments.Name = "tabDocuments"
        Me.tabDocuments.SelectedIndex = 0
        Me.tabDocuments.Size = New System.Drawing.Size(824, 384)
        Me.tabDocuments.TabIndex = 1
        '
        'tabCgu
        '
        Me.tabCgu.Controls.Add(Me.txtCgu)
        Me.tabCgu.Location = New System.Drawing.Point(4, 24)
        Me.tabCgu.Name = "tabCgu"
        Me.tabCgu.Padding = New System.Windows.Forms.Padding(8)
        Me.tabCgu.Size = New System.Drawing.Size(816, 356)
        Me.tabCgu.TabIndex = 0
        Me.tabCgu.Text = "Conditions d'utilisation"
        Me.tabCgu.UseVisualStyleBackColor = True
        '
        'txtCgu
        '
        Me.txtCgu.BackColor = System.Drawing.Color.White
        Me.txtCgu.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCgu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCgu.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.txtCgu.Location = New System.Drawing.Point(8, 8)
        Me.txtCgu.Name = "txtCgu"
        Me.txtCgu.ReadOnly = True
        Me.txtCgu.Size = New System.Drawing.Size(800, 340)
        Me.txtCgu.TabIndex = 0
        Me.txtCgu.Text = ""
        '
        'tabConfidentialite
        '
        Me.tabConfidentialite.Controls.Add(Me.txtConfidentialite)
        Me.tabConfidentialite.Location = New System.Drawing.Point(4, 24)
        Me.tabConfidentialite.Name = "tabConfidentialite"
        Me.tabConfidentialite.Padding = New System.Windows.Forms.Padding(8)
        Me.tabConfidentialite.Size = New System.Drawing.Size(816, 356)
        Me.tabConfidentialite.TabIndex = 1
        Me.tabConfidentialite.Text = "Politique de confidentialité"
        Me.tabConfidentialite.UseVisualStyleBackColor = True
        '
        'txtConfidentialite
        '
        Me.txtConfidentialite.BackColor = System.Drawing.Color.White
        Me.txtConfidentialite.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtConfidentialite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtConfidentialite.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.txtConfidentialite.Location = New System.Drawing.Point(8, 8)
        Me.txtConfidentialite.Name = "txtConfidentialite"
        Me.txtConfidentialite.ReadOnly = True
        Me.txtConfidentialite.Size = New System.Drawing.Size(800, 340)
        Me.txtConfidentialite.TabIndex = 0
        Me.txtConfidentialite.Text = ""
        '
        'lblVersionCgu
        '
        Me.lblVersionCgu.AutoSize = True
        Me.lblVersionCgu.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblVersionCgu.ForeColor = System.Drawing.Color.DimGray
        Me.lblVersionCgu.Location = New System.Drawing.Point(32, 513)
        Me.lblVersionCgu.Name = "lblVersionCgu"
        Me.lblVersionCgu.Size = New System.Drawing.Size(88, 15)
        Me.lblVersionCgu.TabIndex = 2
        Me.lblVersionCgu.Text = "Version CGU : -"
        '
        'lblVersionConfidentialite
        '
        Me.lblVersionConfidentialite.AutoSize = True
        Me.lblVersionConfidentialite.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblVersionConfidentialite.ForeColor = System.Drawing.Color.DimGray
        Me.lblVersionConfidentialite.Location = New System.Drawing.Point(220, 513)
        Me.lblVersionConfidentialite.Name = "lblVersionConfidentialite"
        Me.lblVersionConfidentialite.Size = New System.Drawing.Size(137, 15)
        Me.lblVersionConfidentialite.TabIndex = 3
        Me.lblVersionConfidentialite.Text = "Version confidentialité : -"
        '
        'chkCgu
        '
        Me.chkCgu.AutoSize = True
        Me.chkCgu.Font = New System.Drawing.Font("Segoe UI Semibold", 9.4!, System.Drawing.FontStyle.Bold)
        Me.chkCgu.Location = New System.Drawing.Point(34, 548)
        Me.chkCgu.Name = "chkCgu"
        Me.chkCgu.Size = New System.Drawing.Size(434, 21)
        Me.chkCgu.TabIndex = 4
        Me.chkCgu.Text = "J'ai lu et j'accepte les Conditions Générales d'Utilisation."
        Me.chkCgu.UseVisualStyleBackColor = True
        '
        'chkConfidentialite
        '
        Me.chkConfidentialite.AutoSize = True
        Me.chkConfidentialite.Font = New System.Drawing.Font("Segoe UI Semibold", 9.4!, System.Drawing.FontStyle.Bold)
        Me.chkConfidentialite.Location = New System.Drawing.Point(34, 580)
        Me.chkConfidentialite.Name = "chkConfidentialite"
        Me.chkConfidentialite.Size = New System.Drawing.Size(646, 21)
        Me.chkConfidentialite.TabIndex = 5
        Me.chkConfidentialite.Text = "J'ai lu la Politique de confidentialité et je reconnais en avoir pris connaissanc" &
    "e."
        Me.chkConfidentialite.UseVisualStyleBackColor = True
        '
        'lblEtat
        '
        Me.lblEtat.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblEtat.ForeColor = System.Drawing.Color.DimGray
        Me.lblEtat.Location = New System.Drawing.Point(32, 616)
        Me.lblEtat.Name = "lblEtat"
        Me.lblEtat.Size = New System.Drawing.Size(820, 22)
        Me.lblEtat.TabIndex = 6
        Me.lblEtat.Text = "Chargement des documents..."
        '
        'btnRefuser
        '
        Me.btnRefuser.BackColor = System.Drawing.Color.WhiteSmoke
        Me.btnRefuser.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefuser.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.btnRefuser.Location = New System.Drawing.Point(30, 656)
        Me.btnRefuser.Name = "btnRefuser"
        Me.btnRefuser.Size = New System.Drawing.Size(165, 42)
        Me.btnRefuser.TabIndex = 8
        Me.btnRefuser.Text = "Refuser et quitter"
        Me.btnRefuser.UseVisualStyleBackColor = False
        '
        'btnAccepter
        '
        Me.btnAccepter.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(121, Byte), Integer))
        Me.btnAccepter.Enabled = False
        Me.btnAccepter.FlatAppearance.BorderSize = 0
        Me.btnAccepter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAccepter.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnAccepter.ForeColor = System.Drawing.Color.White
        Me.btnAccepter.Location = New System.Drawing.Point(606, 656)
        Me.btnAccepter.Name = "btnAccepter"
        Me.btnAccepter.Size = New System.Drawing.Size(248, 42)
        Me.btnAccepter.TabIndex = 7
        Me.btnAccepter.Text = "Accepter et continuer"
        Me.btnAccepter.UseVisualStyleBackColor = False
        '
        'FormConditions
        '
        Me.AcceptButton = Me.btnAccepter
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnRefuser
        Me.ClientSize = New System.Drawing.Size(884, 724)
        Me.Controls.Add(Me.btnAccepter)
        Me.Controls.Add(Me.btnRefuser)
        Me.Controls.Add(Me.lblEtat)
        Me.Controls.Add(Me.chkConfidentialite)
        Me.Controls.Add(Me.chkCgu)
        Me.Controls.Add(Me.lblVersionConfidentialite)
        Me.Controls.Add(Me.lblVersionCgu)
        Me.Controls.Add(Me.tabDocuments)
        Me.Controls.Add(Me.pnlEntete)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormConditions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Générateur XML EDOF RENRODOR - Conditions d'utilisation"
        Me.pnlEntete.ResumeLayout(False)
        Me.pnlEntete.PerformLayout()
        Me.tabDocuments.ResumeLayout(False)
        Me.tabCgu.ResumeLayout(False)
        Me.tabConfidentialite.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlEntete As Panel
    Friend WithEvents lblSousTitre As Label
    Friend WithEvents lblTitre As Label
    Friend WithEvents tabDocuments As TabControl
    Friend WithEvents tabCgu As TabPage
    Friend WithEvents txtCgu As RichTextBox
    Friend WithEvents tabConfidentialite As TabPage
    Friend WithEvents txtConfidentialite As RichTextBox
    Friend WithEvents lblVersionCgu As Label
    Friend WithEvents lblVersionConfidentialite As Label
    Friend WithEvents chkCgu As CheckBox
    Friend WithEvents chkConfidentialite As CheckBox
    Friend WithEvents lblEtat As Label
    Friend WithEvents btnRefuser As Button
    Friend WithEvents btnAccepter As Button
End Class
