<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormGenerateur

    Inherits Form

    Private WithEvents btnChargerExcel As Button
    Private WithEvents btnChargerXMLModele As Button
    Private WithEvents btnGenererXML As Button

    Private txtCheminFichier As TextBox
    Private txtCheminXMLModele As TextBox
    Private txtErreurs As TextBox

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnChargerExcel = New Button()
        Me.btnChargerXMLModele = New Button()
        Me.btnGenererXML = New Button()
        Me.txtCheminFichier = New TextBox()
        Me.txtCheminXMLModele = New TextBox()
        Me.txtErreurs = New TextBox()

        Me.SuspendLayout()

        Me.Text = "Générateur XML"
        Me.ClientSize = New Size(720, 400)

        Me.btnChargerExcel.Location = New Point(20, 20)
        Me.btnChargerExcel.Size = New Size(150, 30)
        Me.btnChargerExcel.Text = "Charger Excel"

        Me.txtCheminFichier.Location = New Point(180, 25)
        Me.txtCheminFichier.Size = New Size(500, 22)

        Me.btnChargerXMLModele.Location = New Point(20, 60)
        Me.btnChargerXMLModele.Size = New Size(150, 30)
        Me.btnChargerXMLModele.Text = "Charger XML Modèle"

        Me.txtCheminXMLModele.Location = New Point(180, 65)
        Me.txtCheminXMLModele.Size = New Size(500, 22)

        Me.btnGenererXML.Location = New Point(20, 100)
        Me.btnGenererXML.Size = New Size(150, 30)
        Me.btnGenererXML.Text = "Générer XML"

        Me.txtErreurs.Location = New Point(20, 150)
        Me.txtErreurs.Multiline = True
        Me.txtErreurs.ScrollBars = ScrollBars.Vertical
        Me.txtErreurs.Size = New Size(660, 200)

        Me.Controls.Add(Me.btnChargerExcel)
        Me.Controls.Add(Me.txtCheminFichier)
        Me.Controls.Add(Me.btnChargerXMLModele)
        Me.Controls.Add(Me.txtCheminXMLModele)
        Me.Controls.Add(Me.btnGenererXML)
        Me.Controls.Add(Me.txtErreurs)

        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
