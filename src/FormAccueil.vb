'Description : Fenêtre principale. Affiche l'état de la licence locale et ouvre les outils du logiciel.

Public Class FormAccueil

    ''' <summary>
    ''' Message du serveur de licences lorsqu'il a refusé la licence annuelle au démarrage. Vide
    ''' tant qu'aucun refus n'a été reçu ; la licence reste alors inutilisable pour cette exécution.
    ''' </summary>
    Private messageRefusServeur As String = ""

    'Description : Vérifie une fois la licence annuelle auprès du serveur, puis affiche l'état local.
    Private Sub FormAccueil_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Seule une licence annuelle enregistrée peut être à l'état LicenceAnnuelleActive.
        If GestionLicence.ObtenirEtatLicence().Statut = StatutLicenceLocale.LicenceAnnuelleActive Then

            Dim reponse As ReponseLicenceApi = ClientLicenceApi.VerifierLicence(
                GestionLicence.ObtenirCleLicenceAnnuelle(),
                GestionLicence.ObtenirIdentifiantInstallation())

            ' Une erreur technique (réseau, signature...) laisse l'état local en place.
            If Not reponse.Ok AndAlso Not ClientLicenceApi.EstErreurTechnique(reponse) Then
                messageRefusServeur = reponse.Message
            End If
        End If

        ActualiserEtatLicence()

    End Sub

    'Description : Affiche l'état de la période d'essai ou de la licence annuelle.
    Private Sub ActualiserEtatLicence()

        Dim etat As EtatLicenceLocale = GestionLicence.ObtenirEtatLicence()

        Select Case etat.Statut
            Case StatutLicenceLocale.EssaiActif
                lblEtatLicence.Text = "Période d'essai : " & etat.JoursRestants.ToString() & " jour(s) restant(s)."
            Case StatutLicenceLocale.LicenceAnnuelleActive
                lblEtatLicence.Text = "Licence annuelle active jusqu'au " & etat.DateExpirationLocale.ToString("dd/MM/yyyy") & "."
            Case Else
                lblEtatLicence.Text = etat.Message
        End Select

        If messageRefusServeur <> "" Then
            lblEtatLicence.Text = "Licence refusée par le serveur : " & messageRefusServeur
        End If

    End Sub

    'Description : Autorise l'ouverture des outils seulement pendant l'essai ou une licence annuelle active.
    Private Function LicenceUtilisable() As Boolean

        Dim etat As EtatLicenceLocale = GestionLicence.ObtenirEtatLicence()
        Dim motif As String = ""

        If messageRefusServeur <> "" Then
            motif = "Licence refusée par le serveur : " & messageRefusServeur
        ElseIf etat.Statut <> StatutLicenceLocale.EssaiActif AndAlso etat.Statut <> StatutLicenceLocale.LicenceAnnuelleActive Then
            motif = etat.Message
        End If

        If motif = "" Then Return True

        If MessageBox.Show(motif & vbCrLf & vbCrLf & "Voulez-vous ouvrir la gestion de la licence ?",
                           "Licence requise", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            OuvrirLicence()
        End If

        Return False

    End Function

    Private Sub OuvrirLicence()

        Using formLicence As New FormLicence()
            ' Une activation ou une désactivation acceptée par le serveur remplace le refus reçu au démarrage.
            If formLicence.ShowDialog(Me) = DialogResult.OK Then messageRefusServeur = ""
        End Using

        ActualiserEtatLicence()

    End Sub

    Private Sub btnGenerateur_Click(sender As Object, e As EventArgs) Handles btnGenerateur.Click

        If Not LicenceUtilisable() Then Exit Sub

        Using formGenerateur As New FormGenerateur()
            formGenerateur.ShowDialog(Me)
        End Using

    End Sub

    Private Sub btnRecuperation_Click(sender As Object, e As EventArgs) Handles btnRecuperation.Click

        If Not LicenceUtilisable() Then Exit Sub

        If Not FormRecuperationCatalogueEdof.RuntimeAvailable() Then
            MessageBox.Show("La récupération du catalogue EDOF nécessite le runtime Microsoft Edge WebView2, introuvable sur ce poste.",
                            "WebView2 requis", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using formRecuperation As New FormRecuperationCatalogueEdof()
            formRecuperation.ShowDialog(Me)
        End Using

    End Sub

    Private Sub btnLicence_Click(sender As Object, e As EventArgs) Handles btnLicence.Click
        OuvrirLicence()
    End Sub

    Private Sub btnDiagnostic_Click(sender As Object, e As EventArgs) Handles btnDiagnostic.Click

        Using formDiagnostic As New FormDiagnostic()
            formDiagnostic.ShowDialog(Me)
        End Using

    End Sub

End Class
