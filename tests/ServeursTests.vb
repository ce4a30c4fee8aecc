Imports System.Reflection

''' <summary>
''' Les trois travaux qui joignent un serveur externe, menés contre les serveurs de remplacement
''' (stubs/) : activation de licence, test de l'API du diagnostic ; puis les branches de refus et de
''' serveur injoignable (l'alerte SIRET transmise est essayée par GenerationTests).
''' </summary>
Public Class ServeursTests

    Public Sub New()
        Serveurs.Demarrer()
        GestionLicence.EnregistrerSiret("12345678901234")
    End Sub

    ''' <summary>Adresse d'un port de 127.0.0.1 où rien n'écoute.</summary>
    Private Shared Function AdresseFermee() As String
        Return "http://127.0.0.1:" & Stubs.ServeurLocal.PortLibre() & "/"
    End Function

    <Fact>
    Public Sub ActivationRefuseeParLeServeurNEnregistreRien()
        Dim desactiverActif As Boolean
        Dim etatApresRefus As String = ""
        Using form As New FormLicence(),
              dialogues As New Dialogues(
                  Sub(fenetre) fenetre.BeginInvoke(New MethodInvoker(
                      Sub()
                          ' Hors du tic de la minuterie, pour qu'elle réponde aux boîtes de message.
                          desactiverActif = form.btnDesactiver.Enabled
                          form.txtCleLicence.Text = "RNR-0000-0000-0001"
                          form.btnActiver.PerformClick()
                          etatApresRefus = form.lblEtat.Text
                          form.txtCleLicence.Text = "   "
                          form.btnActiver.PerformClick()
                          form.Close()
                      End Sub)),
                  Dialogues.Repondre(DialogResult.OK),
                  Dialogues.Repondre(DialogResult.OK))
            form.ShowDialog()

            Assert.False(desactiverActif)
            Assert.Equal({"Activation refusée : Clé de licence inconnue.",
                          "Clé de licence manquante : Veuillez saisir votre clé de licence."}, dialogues.Messages)
            Assert.Equal("Clé de licence inconnue.", etatApresRefus)
            Assert.False(GestionLicence.AUneLicenceAnnuelleLocale())
            Assert.False(form.btnDesactiver.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TestApiDuDiagnosticTrouveLeServeurDeLicences()
        Using form As New FormDiagnostic(),
              dialogues As New Dialogues(Sub(fenetre)
                                             form.btnTesterApi.PerformClick()
                                             form.Close()
                                         End Sub)
            form.ShowDialog()

            Assert.Contains("API : OK - API v1 - SLM non détecté - date serveur -", form.txtDiagnostic.Text)
            Assert.Contains("Mise à jour : Vérification impossible - Les mises à jour sont gérées par RENRODOR License Platform.", form.txtDiagnostic.Text)
        End Using
    End Sub

    ''' <summary>Appelle FormGenerateur.EnvoyerAlerteSiretServeur comme le fait la génération.</summary>
    Private Shared Function EnvoyerAlerte(siretReference As String, ByRef rapport As String) As Boolean
        Using form As New FormGenerateur()
            Dim arguments As Object() = {siretReference, New List(Of String) From {"98765432109876"}, "catalogue_edof.xml", ""}
            Dim transmise = CBool(GetType(FormGenerateur).GetMethod("EnvoyerAlerteSiretServeur", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, arguments))
            rapport = CStr(arguments(3))
            Return transmise
        End Using
    End Function

    ''' <summary>
    ''' Sans SIRET de référence, le serveur refuse l'alerte (HTTP 400 et JSON ok false) ; sur un port
    ''' fermé, l'alerte n'arrive nulle part. Aucune n'est transmise ni reçue.
    ''' </summary>
    <Theory>
    <InlineData("", False, "installation_id et siret_reference sont requis.")>
    <InlineData("12345678901234", True, "Serveur d'alerte RENRODOR injoignable : ")>
    Public Sub AlerteSiretNonTransmise(siretReference As String, serveurFerme As Boolean, debutRapport As String)
        Dim alertes = Serveurs.Remplacants.AlerteSiret.Alertes
        Dim nombreAvant = alertes.Count
        Dim rapport = ""
        Dim transmise As Boolean
        If serveurFerme Then
            Environment.SetEnvironmentVariable("RENRODOR_SERVEUR_ALERTE_SIRET", AdresseFermee() & "alert-siret")
        End If
        Try
            transmise = EnvoyerAlerte(siretReference, rapport)
        Finally
            Environment.SetEnvironmentVariable("RENRODOR_SERVEUR_ALERTE_SIRET", Serveurs.Remplacants.AdresseAlerteSiret)
        End Try

        Assert.False(transmise)
        Assert.StartsWith(debutRapport, rapport)
        Assert.Equal(nombreAvant, alertes.Count)
    End Sub

    ''' <summary>
    ''' Le refus du serveur (problème license_not_found) est une décision, pas une erreur technique ;
    ''' un serveur injoignable en est une (NETWORK_ERROR).
    ''' </summary>
    <Theory>
    <InlineData(False, "license_not_found", "Clé de licence inconnue.", False)>
    <InlineData(True, "NETWORK_ERROR", "Impossible de joindre le serveur de licences RENRODOR.", True)>
    Public Sub VerificationDeLicenceRefuseeOuInjoignable(serveurFerme As Boolean, code As String, debutMessage As String, erreurTechnique As Boolean)
        Dim champApi = GetType(ClientLicenceApi).GetField("Api", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim adresseApi = CStr(champApi.GetValue(Nothing))
        Dim reponse As ReponseLicenceApi
        If serveurFerme Then champApi.SetValue(Nothing, AdresseFermee() & "wp-json/renrodor-license/v1/licenses/")
        Try
            reponse = ClientLicenceApi.VerifierLicence("RNR-0000-0000-0001", GestionLicence.ObtenirIdentifiantInstallation())
        Finally
            champApi.SetValue(Nothing, adresseApi)
        End Try

        Assert.False(reponse.Ok)
        Assert.Equal(code, reponse.Code)
        Assert.StartsWith(debutMessage, reponse.Message)
        Assert.Equal(erreurTechnique, ClientLicenceApi.EstErreurTechnique(reponse))
    End Sub

End Class
