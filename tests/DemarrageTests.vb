Imports System.Reflection

''' <summary>
''' Premier démarrage du programme (conditions, SIRET, fenêtre principale) et verrou de licence de
''' la fenêtre principale.
''' </summary>
Public Class DemarrageTests

    Private Shared ReadOnly DossierLicence As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RENRODOR Formation", "Generateur XML EDOF")

    Public Sub New()
        ' Chaque test part d'un poste vierge : ni conditions, ni SIRET, ni essai.
        If Directory.Exists(DossierLicence) Then Directory.Delete(DossierLicence, True)
    End Sub

    ''' <summary>Clique après le retour de la minuterie, pour que la fenêtre ouverte par le clic soit vue à son tour.</summary>
    Private Shared Sub Cliquer(fenetre As Form, bouton As Button)
        fenetre.BeginInvoke(New Action(AddressOf bouton.PerformClick))
    End Sub

    <Fact>
    Public Sub PremierDemarrage_ConditionsPuisSiretPuisAccueilAvecEssaiDe15Jours()
        Dim accepterAvecUneCase As Boolean = True
        Dim etatAccueil As String = ""

        Using dialogues As New Dialogues(
            Sub(f)
                Dim conditions = DirectCast(f, FormConditions)
                conditions.chkCgu.Checked = True
                accepterAvecUneCase = conditions.btnAccepter.Enabled
                ' Le gestionnaire lui-même refuse tant qu'une case reste décochée.
                conditions.GetType().GetMethod("btnAccepter_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(conditions, {Nothing, EventArgs.Empty})
                accepterAvecUneCase = accepterAvecUneCase OrElse GestionLicence.ConditionsAccepteesPourVersionCourante()
                conditions.chkConfidentialite.Checked = True
                Cliquer(conditions, conditions.btnAccepter)
            End Sub,
            Sub(f)
                Dim siret = DirectCast(f, FormSiret)
                siret.txtSiret.Text = "1234567890123"
                Cliquer(siret, siret.btnValider)
            End Sub,
            Sub(f)
                f.DialogResult = DialogResult.OK
                Dim siret = Application.OpenForms.OfType(Of FormSiret)().Single()
                siret.txtSiret.Text = "12345678901234"
                Cliquer(siret, siret.btnValider)
            End Sub,
            Dialogues.Repondre(DialogResult.Yes),
            Sub(f)
                etatAccueil = DirectCast(f, FormAccueil).lblEtatLicence.Text
                f.Close()
            End Sub)

            Program.Main()

            Assert.False(accepterAvecUneCase)
            Assert.StartsWith("SIRET invalide", dialogues.Messages(0))
            Assert.StartsWith("Confirmer le SIRET", dialogues.Messages(1))
        End Using

        Assert.True(GestionLicence.ConditionsAccepteesPourVersionCourante())
        Assert.Equal("12345678901234", GestionLicence.ObtenirSiret())
        Assert.Equal("Période d'essai : 15 jour(s) restant(s).", etatAccueil)
    End Sub

    <Fact>
    Public Sub LicenceInutilisable_LeGenerateurNeSOuvrePas()
        ' Un fichier de licence annuelle illisible donne DonneesInvalides, et l'essai n'est plus consulté.
        Directory.CreateDirectory(DossierLicence)
        File.WriteAllBytes(Path.Combine(DossierLicence, "licence_annuelle.dat"), {1, 2, 3})
        Dim fenetres As New List(Of String)

        Using accueil As New FormAccueil()
            Using dialogues As New Dialogues(
                Sub(f)
                    fenetres.Add(f.GetType().Name)
                    ' Le clic ouvre sa boîte de message ; la fenêtre principale se ferme une fois la réponse donnée.
                    f.BeginInvoke(New Action(Sub()
                                                 accueil.btnGenerateur.PerformClick()
                                                 accueil.Close()
                                             End Sub))
                End Sub,
                Sub(f)
                    fenetres.Add(f.GetType().Name)
                    f.DialogResult = DialogResult.No
                End Sub)

                Application.Run(accueil)

                Assert.Equal({"FormAccueil", "MessageBoxForm"}, fenetres)
                Assert.StartsWith("Licence requise : Impossible de lire la licence annuelle locale", dialogues.Messages.Single())
            End Using
            Assert.StartsWith("Impossible de lire la licence annuelle locale", accueil.lblEtatLicence.Text)
        End Using
    End Sub

End Class
