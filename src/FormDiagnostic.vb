Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Page de diagnostic/support.
''' Aucune donnée n'est transmise automatiquement :
''' le bouton "Copier le diagnostic" remplit seulement le presse-papiers.
''' </summary>
Public Class FormDiagnostic

    ''' <summary>
    ''' These two fields hold the last API and update-check results. They start as placeholder text
    ''' and only btnTesterApi_Click changes them, so every rebuild of the report shows them
    ''' unchanged until the next test.
    ''' </summary>
    Private etatApi As String = "Non testé"
    Private etatMiseAJour As String = "Non vérifiée"

    ''' <summary>
    ''' The report is built once on load, so the text box is already filled before any button is
    ''' used.
    ''' </summary>
    Private Sub FormDiagnostic_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ActualiserDiagnostic()
    End Sub

    ''' <summary>
    ''' The whole report is rebuilt from scratch on each call, so the date, licence, resource and
    ''' log sections are current. The caret then goes back to the start so the header is visible
    ''' instead of the end of the log.
    ''' </summary>
    Private Sub ActualiserDiagnostic()
        txtDiagnostic.Text = ConstruireDiagnostic()
        txtDiagnostic.SelectionStart = 0
        txtDiagnostic.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Sections are appended in a fixed order, each ending with a blank line. Free-text values from
    ''' GestionLicence and the API go through AfficherOuTiret, so a missing value shows as "-"
    ''' rather than an empty field.
    ''' </summary>
    Private Function ConstruireDiagnostic() As String
        Dim rapport As New StringBuilder()

        rapport.AppendLine("DIAGNOSTIC - GÉNÉRATEUR XML EDOF RENRODOR")
        rapport.AppendLine("======================================")
        rapport.AppendLine()
        rapport.AppendLine("Date locale : " & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
        rapport.AppendLine("Version logiciel : " & InformationsApplication.VersionCourante)
        ' Bitness is reported twice because a 32-bit process can run on 64-bit Windows; comparing
        ' the two lines shows that case.
        rapport.AppendLine("Système : Windows " & If(Environment.Is64BitOperatingSystem, "64 bits", "32 bits"))
        rapport.AppendLine("Processus : " & If(Environment.Is64BitProcess, "64 bits", "32 bits"))
        rapport.AppendLine("CLR : " & Environment.Version.ToString())
        rapport.AppendLine()

        rapport.AppendLine("SPÉCIFICATIONS")
        rapport.AppendLine("--------------")
        rapport.AppendLine("EDOF : V15")
        rapport.AppendLine("Modèle XML : RENRODOR EDOF V15")
        rapport.AppendLine("XSD : RENRODOR V15 renforcé V2")
        rapport.AppendLine("CGU : 0.2-PROJET")
        rapport.AppendLine("Confidentialité : 0.2-PROJET")
        rapport.AppendLine()

        rapport.AppendLine("ÉTABLISSEMENT ET LICENCE")
        rapport.AppendLine("------------------------")
        rapport.AppendLine("SIRET : " & AfficherOuTiret(GestionLicence.ObtenirSiret()))

        ' A null licence state gives a single line and skips the Formule, Clé and Expiration
        ' lines.
        Dim etat As EtatLicenceLocale = GestionLicence.ObtenirEtatLicence()
        If etat Is Nothing Then
            rapport.AppendLine("Licence : État indisponible")
        Else
            rapport.AppendLine("Licence : " & DescriptionStatut(etat.Statut))
            rapport.AppendLine("Formule : " & DescriptionFormule(etat))
            rapport.AppendLine("Clé : " & AfficherOuTiret(etat.CleMasquee))
            ' DateTime.MinValue on the UTC date means there is no expiry date. The test uses the
            ' UTC value, but the printed date is the local one.
            If etat.DateExpirationUtc <> DateTime.MinValue Then
                rapport.AppendLine("Expiration : " & etat.DateExpirationLocale.ToString("dd/MM/yyyy"))
            Else
                rapport.AppendLine("Expiration : -")
            End If
        End If

        ' This line sits outside the licence If, so it appears even when the licence state is
        ' unavailable.
        rapport.AppendLine("Identifiant support : " & ObtenirIdentifiantSupport())
        rapport.AppendLine()

        rapport.AppendLine("CONDITIONS")
        rapport.AppendLine("----------")
        Dim conditions As EtatAcceptationConditions = GestionLicence.ObtenirEtatAcceptationConditions()
        ' Details are printed only when the state exists and Acceptee is true; otherwise the
        ' section is one line. When the acceptance date is MinValue, its line is left out entirely
        ' instead of showing "-".
        If conditions IsNot Nothing AndAlso conditions.Acceptee Then
            rapport.AppendLine("CGU acceptée : " & AfficherOuTiret(conditions.VersionCgu))
            rapport.AppendLine("Confidentialité lue : " & AfficherOuTiret(conditions.VersionConfidentialite))
            If conditions.DateAcceptationUtc <> DateTime.MinValue Then
                rapport.AppendLine("Date : " & conditions.DateAcceptationLocale.ToString("dd/MM/yyyy HH:mm:ss"))
            End If
        Else
            rapport.AppendLine("Acceptation : non disponible")
        End If
        rapport.AppendLine()

        rapport.AppendLine("RESSOURCES LOCALES")
        rapport.AppendLine("------------------")
        ' Only the presence of each file is checked; no file is opened or read.
        AjouterEtatRessource(rapport, "Modèle XML", "structure_code_renrodor-formation.xml")
        AjouterEtatRessource(rapport, "XSD", "edof_renrodor_v15_strict.xsd")
        AjouterEtatRessource(rapport, "CGU", "CGU_0.2-PROJET.txt")
        AjouterEtatRessource(rapport, "Confidentialité", "Politique_Confidentialite_0.2-PROJET.txt")
        rapport.AppendLine()

        rapport.AppendLine("SERVEUR RENRODOR")
        rapport.AppendLine("------------")
        rapport.AppendLine("API : " & etatApi)
        rapport.AppendLine("Mise à jour : " & etatMiseAJour)
        rapport.AppendLine()

        rapport.AppendLine("JOURNAL TECHNIQUE LOCAL - DERNIERS ÉVÉNEMENTS")
        rapport.AppendLine("---------------------------------------------")
        ' Only the last 20 log lines are included, which keeps the copied report short.
        rapport.AppendLine(JournalTechnique.LireDernieresLignes(20))
        rapport.AppendLine()

        rapport.AppendLine("Le diagnostic ne contient pas le contenu des fichiers XML et n'affiche pas la clé de licence complète.")
        Return rapport.ToString()
    End Function

    ''' <summary>
    ''' The path starts from the application base directory, not the working directory, so the
    ''' result does not depend on where the program was started from.
    ''' </summary>
    Private Sub AjouterEtatRessource(ByVal rapport As StringBuilder, ByVal libelle As String, ByVal nomFichier As String)
        Dim chemin As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", nomFichier)
        rapport.AppendLine(libelle & " : " & If(File.Exists(chemin), "OK", "MANQUANT"))
    End Sub

    ''' <summary>
    ''' The installation identifier is hashed, so the report carries a stable value without the raw
    ''' identifier. Trimming and lowercasing first make " ABC " and "abc" give the same result. Any
    ''' failure is logged and turned into "-", so building the report never stops here.
    ''' </summary>
    Private Function ObtenirIdentifiantSupport() As String
        Try
            Dim installation As String = GestionLicence.ObtenirIdentifiantInstallation()
            If String.IsNullOrWhiteSpace(installation) Then
                Return "-"
            End If

            Dim normalise As String = installation.Trim().ToLowerInvariant()
            Using sha As SHA256 = SHA256.Create()
                ' BitConverter gives uppercase pairs joined by dashes, such as "AB-CD-…". Removing
                ' the dashes and lowercasing leaves a plain lowercase hex string.
                Dim hash As String = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(normalise))).Replace("-", "").ToLowerInvariant()
                ' SHA-256 gives 64 hex characters and only the first 40 are kept, so the
                ' identifier is "renrodor-pc-" plus 40 characters, 51 in all. Math.Min keeps
                ' Substring from throwing if the hash string is ever shorter.
                Return "renrodor-pc-" & hash.Substring(0, Math.Min(40, hash.Length))
            End Using
        Catch ex As Exception
            JournalTechnique.EnregistrerException("Identifiant support", ex)
            Return "-"
        End Try
    End Function

    ''' <summary>
    ''' Both trial states replace the stored Formule text. For an active trial, the length comes
    ''' from GestionLicence.DureeEssaiJours; if it were 30, the text would read "Essai gratuit 30
    ''' jours". A null argument returns "-", even though the current caller checks for null first.
    ''' </summary>
    Private Function DescriptionFormule(ByVal etat As EtatLicenceLocale) As String
        If etat Is Nothing Then
            Return "-"
        End If

        Select Case etat.Statut
            Case StatutLicenceLocale.EssaiActif
                Return "Essai gratuit " & GestionLicence.DureeEssaiJours.ToString() & " jours"
            Case StatutLicenceLocale.EssaiExpire
                Return "Essai gratuit terminé"
            Case Else
                Return AfficherOuTiret(etat.Formule)
        End Select
    End Function

    ''' <summary>
    ''' Any status not listed here, including values added to the enum later, falls into Case Else.
    ''' </summary>
    Private Function DescriptionStatut(ByVal statut As StatutLicenceLocale) As String
        Select Case statut
            Case StatutLicenceLocale.LicenceAnnuelleActive
                Return "Licence annuelle active"
            Case StatutLicenceLocale.LicenceAnnuelleExpiree
                Return "Licence annuelle expirée"
            Case StatutLicenceLocale.EssaiActif
                Return "Essai gratuit actif"
            Case StatutLicenceLocale.EssaiExpire
                Return "Essai gratuit expiré"
            Case Else
                Return "État invalide / indisponible"
        End Select
    End Function

    ''' <summary>
    ''' Null, empty and whitespace-only values all become "-". Other values are trimmed, so padding
    ''' from stored data does not reach the report.
    ''' </summary>
    Private Function AfficherOuTiret(ByVal valeur As String) As String
        If String.IsNullOrWhiteSpace(valeur) Then
            Return "-"
        End If
        Return valeur.Trim()
    End Function

    ''' <summary>
    ''' The button is disabled first, so the test cannot start again while DoEvents processes
    ''' pending messages. There is no Catch, so an exception from the API calls still passes through
    ''' Finally before it propagates.
    ''' </summary>
    Private Sub btnTesterApi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTesterApi.Click
        btnTesterApi.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            etatApi = "Test en cours..."
            ActualiserDiagnostic()
            ' DoEvents lets the form repaint "Test en cours..." before the blocking API call.
            ' Without it, the text box would look frozen on its old content.
            Application.DoEvents()

            Dim reponse As ReponseSanteApi3Dis = ClientLicenceApi.TesterSanteApi()
            If reponse IsNot Nothing AndAlso reponse.Ok Then
                etatApi = "OK - API " & AfficherOuTiret(reponse.Version) & " - SLM " &
                          If(reponse.SlmDetected, "détecté", "non détecté") &
                          " - date serveur " & AfficherOuTiret(reponse.ServerDate)
                JournalTechnique.EnregistrerEvenement("Diagnostic", "Test API RENRODOR réussi.")

                ' The version query runs only after a successful health check. After a failed
                ' check, etatMiseAJour keeps its previous value.
                Dim infosVersion As ReponseVersionApi3Dis = ClientLicenceApi.ObtenirInformationsVersion()
                If infosVersion IsNot Nothing AndAlso infosVersion.Ok Then
                    If InformationsApplication.VersionPlusRecenteDisponible(infosVersion.LatestVersion) Then
                        etatMiseAJour = "DISPONIBLE - installée " & InformationsApplication.VersionCourante &
                                        " / disponible " & AfficherOuTiret(infosVersion.LatestVersion)
                    Else
                        etatMiseAJour = "À JOUR - " & InformationsApplication.VersionCourante
                    End If

                    ' The minimum-version note is added to whichever status was set above, so
                    ' "DISPONIBLE" and "À JOUR" can both carry it.
                    If InformationsApplication.VersionMinimaleNonRespectee(infosVersion.MinimumVersion) Then
                        etatMiseAJour &= " - version minimale recommandée : " & AfficherOuTiret(infosVersion.MinimumVersion)
                    End If
                Else
                    ' A null response and a response with Ok false are reported differently: the
                    ' first shows "aucune réponse", the second shows the server's message.
                    etatMiseAJour = "Vérification impossible - " & If(infosVersion Is Nothing, "aucune réponse", AfficherOuTiret(infosVersion.Message))
                End If
            Else
                etatApi = "ÉCHEC - " & If(reponse Is Nothing, "Aucune réponse.", AfficherOuTiret(reponse.Message))
            End If
        Finally
            btnTesterApi.Enabled = True
            Me.Cursor = Cursors.Default
            ' The rebuild happens in Finally, so the report shows the final etatApi and
            ' etatMiseAJour even when the test ends early.
            ActualiserDiagnostic()
        End Try
    End Sub

    Private Sub btnCopier_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopier.Click
        Try
            ' The text box content is copied as it was last built; the report is not rebuilt here.
            ' The Catch covers the case where the clipboard cannot be accessed.
            Clipboard.SetText(txtDiagnostic.Text)
            MessageBox.Show("Le diagnostic a été copié dans le presse-papiers." & vbCrLf & vbCrLf &
                            "Vous pouvez le coller dans votre demande de support.",
                            "Diagnostic copié", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            JournalTechnique.EnregistrerException("Copie diagnostic", ex)
            MessageBox.Show("Le diagnostic n'a pas pu être copié." & vbCrLf & vbCrLf & ex.Message,
                            "Copie impossible", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnOuvrirJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOuvrirJournal.Click
        Try
            ' UseShellExecute = True makes the shell open the folder path rather than trying to
            ' run it as a program.
            Process.Start(New ProcessStartInfo() With {
                .FileName = JournalTechnique.ObtenirDossierJournal(),
                .UseShellExecute = True
            })
        Catch ex As Exception
            JournalTechnique.EnregistrerException("Ouverture dossier diagnostic", ex)
            MessageBox.Show("Impossible d'ouvrir le dossier du journal." & vbCrLf & vbCrLf & ex.Message,
                            "Ouverture impossible", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnActualiser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnActualiser.Click
        ' This rebuilds everything except the API and update lines, which keep the results of the
        ' last test.
        ActualiserDiagnostic()
    End Sub

    Private Sub btnFermer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFermer.Click
        Me.Close()
    End Sub
End Class
