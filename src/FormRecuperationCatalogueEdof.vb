' Hosts an embedded WebView2 browser where the user signs in to EDOF. It passively reads the
' Bearer Authorization header from HTTPS responses of the EDOF private API, then uses that header
' to download the catalogue and save it as an Excel workbook. The captured auth context and a
' temporary browser profile folder are held in shared fields guarded by SessionSync, so they
' outlive each form instance until ShutdownApplicationSession disposes the context and deletes the
' folder. OnStart builds a cookie container from the browser and runs the recovery service. Its
' renewal callback reloads the page and waits on a TaskCompletionSource until OnResponse captures
' a different Bearer.
Imports Microsoft.Web.WebView2.Core
Imports System.IO
Imports System.Threading

''' <summary>
''' Fenêtre de connexion et de capture passive du Bearer EDOF.
''' </summary>
Public Class FormRecuperationCatalogueEdof

#Region "Session EDOF partagée et éphémère"

    ''' <summary>
    ''' Temporary profile folder shared by every instance of the form; set once per process by
    ''' GetOrCreateApplicationProfileFolder and cleared by ShutdownApplicationSession.
    ''' </summary>
    Private Shared sharedProfileFolder As String
    ''' <summary>
    ''' Latest captured credentials, shared so a reopened form can reuse them; replaced when a
    ''' request names a different SIRET, refreshed in place otherwise.
    ''' </summary>
    Private Shared sharedAuth As EdofAuthContext
    ''' <summary>
    ''' Single lock for both shared fields above; disposal and folder deletion are done after
    ''' releasing it.
    ''' </summary>
    Private Shared ReadOnly SessionSync As New Object

#End Region

#Region "Interface"

    ''' <summary>
    ''' Guards renewalCompletion and renewalAuthorization, which the response handler, the renewal
    ''' callback and the close handler all read or replace.
    ''' </summary>
    Private ReadOnly renewalSync As New Object
    Private auth As EdofAuthContext
    ''' <summary>
    ''' Non-Nothing only while a recovery run is in progress; the navigation, display and cancel
    ''' handlers test it to tell a running collection from an idle window.
    ''' </summary>
    Private cts As CancellationTokenSource
    Private profileFolder As String
    ''' <summary>
    ''' Pending renewal wait: completed with True by CompleteAuthenticationRenewal, canceled by the
    ''' close handler or by the run's cancellation token.
    ''' </summary>
    Private renewalCompletion As TaskCompletionSource(Of Boolean)
    ''' <summary>
    ''' Bearer in use when the renewal began; a captured header equal to it does not count as a
    ''' renewal.
    ''' </summary>
    Private renewalAuthorization As String

#End Region

#Region "Constructeur"

    ''' <summary>
    ''' Builds the whole layout in code. The browser is added first so it is docked last and fills
    ''' the space left by the bottom toolbar and the top instruction label. Start stays disabled
    ''' until a Bearer has been captured.
    ''' </summary>
    Public Sub New()
        Text = "Récupérer mon catalogue EDOF existant"
        Width = 1100
        Height = 760
        StartPosition = FormStartPosition.CenterParent

        Dim instruction As New Label With {
            .Text = "Connectez-vous directement au site EDOF. La connexion reste active dans RENRODOR jusqu'à la fermeture du logiciel.",
            .Dock = DockStyle.Top,
            .Height = 42,
            .Padding = New Padding(10)
        }

        Dim tools As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 75,
            .Padding = New Padding(8)
        }

        statusLabel.Text = "En attente de connexion EDOF"
        statusLabel.Width = 220
        siretLabel.Width = 180
        progressLabel.Width = 260
        startButton.Text = "Démarrer la récupération"
        startButton.Enabled = False
        startButton.Width = 190
        cancelActionButton.Text = "Annuler"
        helpLink.Text = "Comment récupérer mon catalogue EDOF ?"
        helpLink.Width = 230
        helpLink.Padding = New Padding(5)
        progressBar.Width = 180

        tools.Controls.Add(statusLabel)
        tools.Controls.Add(siretLabel)
        tools.Controls.Add(startButton)
        tools.Controls.Add(cancelActionButton)
        tools.Controls.Add(progressBar)
        tools.Controls.Add(progressLabel)
        tools.Controls.Add(helpLink)

        browser.Dock = DockStyle.Fill

        Controls.Add(browser)
        Controls.Add(tools)
        Controls.Add(instruction)

        AddHandler Load, AddressOf OnLoadForm
        AddHandler FormClosed, AddressOf OnClosedForm
        AddHandler startButton.Click, AddressOf OnStart
        AddHandler cancelActionButton.Click, AddressOf OnCancel
        AddHandler helpLink.Click, AddressOf OnHelp
    End Sub

#End Region

#Region "Initialisation WebView2"

    ''' <summary>
    ''' Usable before any form exists: True only when the loader is ready and a runtime version
    ''' string is found; any exception from the probe counts as no runtime.
    ''' </summary>
    Public Shared Function RuntimeAvailable() As Boolean
        If Not WebView2LoaderBootstrap.EnsureLoaderReady() Then Return False
        Try
            Return Not String.IsNullOrWhiteSpace(CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing, Nothing))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Order matters here: the environment must exist on the shared profile before the control is
    ''' initialised, and both handlers are attached before the first navigation so the very first
    ''' API responses are seen.
    ''' </summary>
    Private Async Sub OnLoadForm(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not WebView2LoaderBootstrap.EnsureLoaderReady() Then Throw New InvalidOperationException("Le chargeur WebView2 de l'application n'a pas pu être initialisé. " & WebView2LoaderBootstrap.LastDiagnostic)

            ' Reusing one folder per process keeps cookies from an earlier sign-in, so the site
            ' may reconnect without asking for credentials again.
            profileFolder = GetOrCreateApplicationProfileFolder()

            Dim webView2Environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, profileFolder, Nothing)
            Await browser.EnsureCoreWebView2Async(webView2Environment)
            browser.CoreWebView2.Settings.IsPasswordAutosaveEnabled = False
            browser.CoreWebView2.Settings.IsGeneralAutofillEnabled = False
            AddHandler browser.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
            AddHandler browser.CoreWebView2.WebResourceResponseReceived, AddressOf OnResponse

            ' A session left by an earlier instance is shown with its SIRET, but Start stays
            ' disabled until the page load captures a fresh Bearer.
            auth = GetSharedAuth()
            If auth IsNot Nothing AndAlso auth.IsValid Then
                statusLabel.Text = "Actualisation de la session EDOF"
                siretLabel.Text = "SIRET : " & auth.Siret
                startButton.Enabled = False
            End If

            browser.CoreWebView2.Navigate("https://of.moncompteformation.gouv.fr")
        Catch ex As Exception
            MessageBox.Show("Microsoft Edge WebView2 Runtime est nécessaire pour ouvrir EDOF." & vbCrLf & ex.Message, "WebView2", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every navigation disables Start until a new Bearer is captured; while a run is active the
    ''' status tells the user the page change is part of the automatic renewal.
    ''' </summary>
    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        startButton.Enabled = False
        If cts IsNot Nothing Then
            statusLabel.Text = "Renouvellement automatique EDOF"
        Else
            statusLabel.Text = "Actualisation de la session EDOF"
        End If
    End Sub

    ''' <summary>
    ''' Only HTTPS requests to EdofApiRoutes.Host whose path begins with PrivatePrefix are
    ''' considered. A path with a segment like /siret/ followed by 14 digits creates or refreshes
    ''' the shared context for that SIRET. Any other path only refreshes an existing context, and is
    ''' ignored when none exists yet.
    ''' </summary>
    Private Sub OnResponse(sender As Object, e As CoreWebView2WebResourceResponseReceivedEventArgs)
        Dim requestUri As Uri = Nothing
        If Not Uri.TryCreate(e.Request.Uri, UriKind.Absolute, requestUri) Then Exit Sub
        If requestUri.Scheme <> Uri.UriSchemeHttps Then Exit Sub
        If Not String.Equals(requestUri.Host, EdofApiRoutes.Host, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If Not requestUri.AbsolutePath.StartsWith(EdofApiRoutes.PrivatePrefix, StringComparison.Ordinal) Then Exit Sub

        Dim authorization As String = Nothing
        Try
            ' Reading the header can throw for some requests; such responses are simply skipped.
            authorization = e.Request.Headers.GetHeader("Authorization")
        Catch
            Exit Sub
        End Try
        If String.IsNullOrWhiteSpace(authorization) Then Exit Sub
        ' The length test rejects a header that is exactly "Bearer " with nothing after it.
        If Not authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) OrElse authorization.Length <= 7 Then Exit Sub
        Try
            ' The SIRET must be exactly 14 digits followed by a slash or the end of the path, so a
            ' 15-digit segment does not match.
            Dim siretMatch = System.Text.RegularExpressions.Regex.Match(requestUri.AbsolutePath, "/siret/(\d{14})(?:/|$)")
            If siretMatch.Success Then
                auth = CaptureSharedAuthorization(authorization, siretMatch.Groups(1).Value)
            Else
                auth = RefreshSharedAuthorization(authorization)
            End If
            ' Called after the shared context is updated, so a renewal waiter resumes with the new
            ' header already stored in auth.
            CompleteAuthenticationRenewal(authorization)
            ' The UI update is posted with BeginInvoke and only while the form still has a live
            ' handle, so a late response after closing does nothing.
            If auth IsNot Nothing AndAlso auth.IsValid AndAlso IsHandleCreated AndAlso Not IsDisposed Then
                BeginInvoke(New Action(AddressOf ShowConnectedState))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Releases a pending renewal only when one is waiting, the previous Bearer is known and the
    ''' new header differs from it ordinally. A response that still carries the expired token after
    ''' a reload therefore leaves the waiter blocked. The completion is set outside the lock, and
    ''' its continuations run asynchronously.
    ''' </summary>
    Private Sub CompleteAuthenticationRenewal(ByVal authorization As String)
        Dim completion As TaskCompletionSource(Of Boolean) = Nothing
        SyncLock renewalSync
            If renewalCompletion IsNot Nothing AndAlso Not renewalCompletion.Task.IsCompleted AndAlso
               Not String.IsNullOrWhiteSpace(renewalAuthorization) AndAlso
               Not String.Equals(authorization, renewalAuthorization, StringComparison.Ordinal) Then
                completion = renewalCompletion
            End If
        End SyncLock
        If completion IsNot Nothing Then completion.TrySetResult(True)
    End Sub

    ''' <summary>
    ''' During a run Start stays disabled and the label says collection continues; when idle the
    ''' user may start a run.
    ''' </summary>
    Private Sub ShowConnectedState()
        If auth IsNot Nothing AndAlso auth.IsValid Then
            If cts IsNot Nothing Then
                statusLabel.Text = "Connexion EDOF renouvelée - récupération en cours"
                startButton.Enabled = False
            Else
                statusLabel.Text = "Connexion EDOF détectée"
                startButton.Enabled = True
            End If
            siretLabel.Text = "SIRET : " & auth.Siret
        End If
    End Sub

    ''' <summary>
    ''' Loops until the export succeeds, the user closes the folder dialog, or declines to pick
    ''' another folder after a write error. savedPath and rows are set only on success. Exceptions
    ''' other than access and IO errors reach OnStart.
    ''' </summary>
    Private Function SaveRecoveredWorkbook(ByVal result As EdofRecoveryResult, ByVal templatePath As String, ByVal siret As String, ByRef savedPath As String, ByRef rows As Integer) As Boolean
        Dim initialFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

        While True
            Using dialog As New FolderBrowserDialog
                dialog.Description = "Choisissez le dossier dans lequel enregistrer le catalogue Excel récupéré."
                dialog.ShowNewFolderButton = True
                If Not String.IsNullOrWhiteSpace(initialFolder) AndAlso Directory.Exists(initialFolder) Then dialog.SelectedPath = initialFolder

                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
                ' Remembered so that a retry reopens the dialog in the folder that failed.
                initialFolder = dialog.SelectedPath

                Dim destination As String = BuildUniqueOutputPath(initialFolder)

                Try
                    rows = EdofWorkbookExporter.Export(templatePath, destination, result, siret)
                    savedPath = destination
                    Return True
                Catch ex As UnauthorizedAccessException
                    If MessageBox.Show(
                        "Windows refuse l'écriture de RENRODOR dans ce dossier." & vbCrLf & vbCrLf &
                        "Aucun fichier final incomplet n'a été conservé." & vbCrLf &
                        "Voulez-vous choisir un autre dossier ?",
                        "Enregistrement refusé",
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning) <> DialogResult.Yes Then
                        Return False
                    End If
                Catch ex As IOException
                    If MessageBox.Show(
                        "Le fichier ne peut pas être écrit dans ce dossier :" & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                        "Voulez-vous choisir un autre dossier ?",
                        "Enregistrement impossible",
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Warning) <> DialogResult.Yes Then
                        Return False
                    End If
                End Try
            End Using
        End While
    End Function

    ''' <summary>
    ''' The name carries a timestamp to the second; if that file exists, _2, then _3 and so on are
    ''' appended until a free name is found, so nothing is overwritten.
    ''' </summary>
    Private Shared Function BuildUniqueOutputPath(ByVal folder As String) As String
        Dim baseName As String = "Catalogue_EDOF_recupere_RENRODOR_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim result As String = Path.Combine(folder, baseName & ".xlsx")
        Dim suffix As Integer = 2

        While File.Exists(result)
            result = Path.Combine(folder, baseName & "_" & suffix.ToString() & ".xlsx")
            suffix += 1
        End While

        Return result
    End Function

#End Region

#Region "Interface"

    ''' <summary>
    ''' Runs on the UI thread because the Progress instance is created in OnStart on that thread. A
    ''' Total of zero leaves the bar unchanged. Current is clamped into range, so Total 50 with
    ''' Current 60 shows 50.
    ''' </summary>
    Private Sub UpdateProgress(ByVal info As EdofProgressInfo)
        If info Is Nothing Then Exit Sub
        progressLabel.Text = info.Message
        If info.Total > 0 Then
            progressBar.Maximum = Math.Max(1, info.Total)
            progressBar.Value = Math.Min(Math.Max(0, info.Current), progressBar.Maximum)
        End If
    End Sub

    ''' <summary>
    ''' When idle the button closes the window; during a run it only cancels the token, and OnStart
    ''' reports the cancellation through OperationCanceledException.
    ''' </summary>
    Private Sub OnCancel(ByVal sender As Object, ByVal e As EventArgs)
        If cts Is Nothing Then
            Close()
            Exit Sub
        End If
        cts.Cancel()
    End Sub

    Private Sub OnHelp(ByVal sender As Object, ByVal e As EventArgs)
        MessageBox.Show(
            "1. Connectez-vous normalement sur le site EDOF affiché." & vbCrLf &
            "2. Attendez que RENRODOR indique « Connexion EDOF détectée »." & vbCrLf &
            "3. Cliquez sur « Démarrer la récupération »." & vbCrLf &
            "4. Si EDOF renouvelle le Bearer pendant l'opération, RENRODOR recharge automatiquement la page et reprend la requête interrompue sans recommencer le catalogue." & vbCrLf &
            "5. Choisissez le dossier dans lequel enregistrer votre fichier Excel." & vbCrLf &
            "6. Ouvrez ensuite ce fichier dans le Générateur XML EDOF RENRODOR si vous souhaitez le modifier puis recréer un XML." & vbCrLf & vbCrLf &
            "Le Bearer EDOF est lu uniquement en mémoire depuis la session du navigateur intégré, remplacé automatiquement lorsqu'EDOF le renouvelle et supprimé à la fermeture de RENRODOR.",
            "Aide EDOF",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Cancels the run first, then takes and clears the pending renewal under the lock and cancels
    ''' it outside, so an awaiting renewal ends instead of waiting forever. The shared context is
    ''' not disposed here, only this instance's reference, so the session remains for the next form.
    ''' </summary>
    Private Sub OnClosedForm(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        If cts IsNot Nothing Then cts.Cancel()
        Dim completion As TaskCompletionSource(Of Boolean) = Nothing
        SyncLock renewalSync
            completion = renewalCompletion
            renewalCompletion = Nothing
            renewalAuthorization = Nothing
        End SyncLock
        If completion IsNot Nothing Then completion.TrySetCanceled()
        Try
            If browser.CoreWebView2 IsNot Nothing Then
                RemoveHandler browser.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
                RemoveHandler browser.CoreWebView2.WebResourceResponseReceived, AddressOf OnResponse
            End If
        Catch
        End Try
        browser.Dispose()
        auth = Nothing
    End Sub

#End Region

#Region "Dossier WebView2"

    ''' <summary>
    ''' The first call in the process deletes leftover RENRODOR-EDOF-SESSION-* folders in the temp
    ''' path, then picks a new GUID-named folder; later calls return the same path.
    ''' </summary>
    Private Shared Function GetOrCreateApplicationProfileFolder() As String
        SyncLock SessionSync
            If String.IsNullOrWhiteSpace(sharedProfileFolder) Then
                CleanupOldProfiles()
                sharedProfileFolder = Path.Combine(Path.GetTempPath(), "RENRODOR-EDOF-SESSION-" & Guid.NewGuid().ToString("N"))
            End If
            Return sharedProfileFolder
        End SyncLock
    End Function

    Private Shared Function GetSharedAuth() As EdofAuthContext
        SyncLock SessionSync
            Return sharedAuth
        End SyncLock
    End Function

    ''' <summary>
    ''' Same SIRET as the stored context: the Bearer is refreshed in place, so the object already
    ''' handed to a running client sees it. Otherwise a new context replaces the old one, which is
    ''' disposed after the lock is released.
    ''' </summary>
    Private Shared Function CaptureSharedAuthorization(ByVal authorization As String, ByVal siret As String) As EdofAuthContext
        Dim capturedAuth As EdofAuthContext = Nothing
        Dim oldAuth As EdofAuthContext = Nothing

        SyncLock SessionSync
            If sharedAuth IsNot Nothing AndAlso String.Equals(sharedAuth.Siret, siret, StringComparison.Ordinal) Then
                sharedAuth.RefreshAuthorization(authorization, siret)
                capturedAuth = sharedAuth
            Else
                capturedAuth = New EdofAuthContext(authorization, siret)
                oldAuth = sharedAuth
                sharedAuth = capturedAuth
            End If
        End SyncLock

        If oldAuth IsNot Nothing Then oldAuth.Dispose()
        Return capturedAuth
    End Function

    ''' <summary>
    ''' Returns Nothing when no request naming a SIRET has been seen yet, which keeps Start
    ''' disabled.
    ''' </summary>
    Private Shared Function RefreshSharedAuthorization(ByVal authorization As String) As EdofAuthContext
        SyncLock SessionSync
            If sharedAuth Is Nothing Then Return Nothing
            sharedAuth.RefreshAuthorization(authorization, sharedAuth.Siret)
            Return sharedAuth
        End SyncLock
    End Function

    ''' <summary>
    ''' Detaches both shared values under the lock, then disposes and deletes outside it. It blocks
    ''' the calling thread for the pause plus any deletion retries, then sweeps other leftover
    ''' session folders.
    ''' </summary>
    Public Shared Sub ShutdownApplicationSession()
        Dim oldAuth As EdofAuthContext = Nothing
        Dim oldProfile As String = Nothing

        SyncLock SessionSync
            oldAuth = sharedAuth
            sharedAuth = Nothing
            oldProfile = sharedProfileFolder
            sharedProfileFolder = Nothing
        End SyncLock

        If oldAuth IsNot Nothing Then oldAuth.Dispose()
        ' Les processus WebView2 peuvent libérer le profil avec un court délai.
        Thread.Sleep(400)
        DeleteProfile(oldProfile)
        CleanupOldProfiles()
    End Sub

    ''' <summary>
    ''' A failure to list the temp folder is ignored; each folder is handled by DeleteProfile.
    ''' </summary>
    Private Shared Sub CleanupOldProfiles()
        Try
            For Each folder As String In Directory.GetDirectories(Path.GetTempPath(), "RENRODOR-EDOF-SESSION-*")
                DeleteProfile(folder)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Up to 20 attempts 200 ms apart, about four seconds at worst, while browser processes release
    ''' their files; after that it gives up silently.
    ''' </summary>
    Private Shared Sub DeleteProfile(ByVal path As String)
        If String.IsNullOrWhiteSpace(path) Then Exit Sub
        For attempt As Integer = 1 To 20
            Try
                If Directory.Exists(path) Then Directory.Delete(path, True)
                Exit For
            Catch
                Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Renewal callback given to the catalogue client. Concurrent calls share one pending
    ''' completion, so only one reload is triggered. If auth already holds a Bearer different from
    ''' the failed one, it completes at once without reloading. Otherwise it reloads the page and
    ''' waits for OnResponse. Cancelling the token cancels the wait, and the awaited task then
    ''' throws OperationCanceledException.
    ''' </summary>
    Private Async Function RenewAuthenticationAsync(ByVal previousAuthorization As String, ByVal cookieContainer As System.Net.CookieContainer, ByVal cancellationToken As CancellationToken) As Task(Of Boolean)
        cancellationToken.ThrowIfCancellationRequested()

        Dim completion As TaskCompletionSource(Of Boolean)
        SyncLock renewalSync
            If renewalCompletion Is Nothing OrElse renewalCompletion.Task.IsCompleted Then
                renewalCompletion = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                renewalAuthorization = previousAuthorization
            End If
            completion = renewalCompletion
        End SyncLock

        Dim latestAuthorization As String = auth.AuthorizationHeader
        If auth.IsValid AndAlso Not String.IsNullOrWhiteSpace(latestAuthorization) AndAlso
           Not String.Equals(latestAuthorization, previousAuthorization, StringComparison.Ordinal) Then
            completion.TrySetResult(True)
        Else
            statusLabel.Text = "Bearer expiré - rechargement EDOF automatique"
            progressLabel.Text = "Récupération en pause : renouvellement de l'authentification EDOF..."
            startButton.Enabled = False
            ' Without a browser there is nothing to reload, so renewal reports failure to the
            ' caller.
            If browser.CoreWebView2 Is Nothing Then Return False
            browser.CoreWebView2.Reload()
        End If

        Using cancellationToken.Register(Sub() completion.TrySetCanceled())
            Try
                Dim renewed As Boolean = Await completion.Task
                If Not renewed Then Return False
                ' The reload may have set new session cookies, so they are copied into the same
                ' container the client already uses.
                Await RefreshEdofCookieContainerAsync(cookieContainer)
                statusLabel.Text = "Connexion EDOF renouvelée - reprise automatique"
                Return True
            Finally
                ' Clears the pending state only if it is still this wait, so a newer renewal
                ' started meanwhile is not erased.
                SyncLock renewalSync
                    If ReferenceEquals(renewalCompletion, completion) Then
                        renewalCompletion = Nothing
                        renewalAuthorization = Nothing
                    End If
                End SyncLock
            End Try
        End Using
    End Function

#End Region

#Region "Collecte"

    ''' <summary>
    ''' Creates cts before any await so navigation and display handlers treat page changes as part
    ''' of the run. The client receives a lambda bound to the same cookie container, letting renewal
    ''' refresh cookies the client is using. On success the form closes; on cancellation or error it
    ''' stays open for another attempt.
    ''' </summary>
    Private Async Sub OnStart(ByVal sender As Object, ByVal e As EventArgs)
        If auth Is Nothing OrElse Not auth.IsValid Then
            MessageBox.Show("Connectez-vous d'abord à EDOF dans la fenêtre affichée.", "Connexion EDOF", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        startButton.Enabled = False
        cts = New CancellationTokenSource

        Try
            Dim cookieContainer As System.Net.CookieContainer = Await BuildEdofCookieContainerAsync()
            Dim recoveryResult As EdofRecoveryResult
            Using client As New EdofCatalogueClient(auth, cookieContainer, Function(previousAuthorization As String, cancellationToken As CancellationToken) RenewAuthenticationAsync(previousAuthorization, cookieContainer, cancellationToken))
                Dim progress As New Progress(Of EdofProgressInfo)(AddressOf UpdateProgress)
                Dim recovery As New EdofCatalogueRecoveryService(client, auth.Siret)
                recoveryResult = Await recovery.RecoverAsync(progress, cts.Token)
            End Using

            progressLabel.Text = "Catalogue récupéré. Choisissez le dossier d'enregistrement."
            ' The Excel template is expected in a Ressources folder beside the executable.
            Dim templatePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "Modele_Catalogue_EDOF_RENRODOR.xlsx")
            Dim savedPath As String = Nothing
            Dim rows As Integer = 0

            If Not SaveRecoveredWorkbook(recoveryResult, templatePath, auth.Siret, savedPath, rows) Then
                progressLabel.Text = "Catalogue récupéré, enregistrement annulé."
                Exit Sub
            End If

            MessageBox.Show(
                "Récupération terminée." & vbCrLf & vbCrLf &
                recoveryResult.FormationCount.ToString & " formations" & vbCrLf &
                recoveryResult.ActionCount.ToString & " actions" & vbCrLf &
                recoveryResult.SessionCount.ToString & " sessions" & vbCrLf &
                rows.ToString & " lignes Excel" & vbCrLf &
                recoveryResult.GeocodedCount.ToString & " adresses géocodées" & vbCrLf &
                recoveryResult.UngeocodedCount.ToString & " adresses sans coordonnées" & vbCrLf &
                recoveryResult.Warnings.Count.ToString & " avertissements" & vbCrLf & vbCrLf &
                "Catalogue enregistré :" & vbCrLf &
                savedPath,
                "Catalogue EDOF",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Close()
        Catch ex As OperationCanceledException
            progressLabel.Text = "Récupération annulée."
        Catch ex As EdofSessionExpiredException
            statusLabel.Text = "Authentification API EDOF refusée"
            MessageBox.Show(ex.Message & vbCrLf & vbCrLf & "Le renouvellement automatique n'a pas fourni de nouveau Bearer. La récupération a été interrompue sans modifier EDOF.", "Authentification EDOF", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Récupération impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' cts is cleared whatever the outcome so the window returns to idle, and Start is
            ' re-enabled only if a valid session is still held.
            If cts IsNot Nothing Then
                cts.Dispose()
                cts = Nothing
            End If
            startButton.Enabled = auth IsNot Nothing AndAlso auth.IsValid
        End Try
    End Sub

    ''' <summary>
    ''' Fails when the browser was never initialised, for example after a failed load.
    ''' </summary>
    Private Async Function BuildEdofCookieContainerAsync() As Task(Of System.Net.CookieContainer)
        If browser.CoreWebView2 Is Nothing Then Throw New InvalidOperationException("Le navigateur EDOF n'est pas initialisé.")
        Dim container As New System.Net.CookieContainer
        Await RefreshEdofCookieContainerAsync(container)
        Return container
    End Function

    ''' <summary>
    ''' Copies every cookie the browser holds for the EDOF site into the container; a cookie with
    ''' the same name, domain and path as one already present replaces it, so a refresh updates
    ''' rather than duplicates.
    ''' </summary>
    Private Async Function RefreshEdofCookieContainerAsync(ByVal container As System.Net.CookieContainer) As Task
        If container Is Nothing Then Throw New ArgumentNullException(NameOf(container))
        If browser.CoreWebView2 Is Nothing Then Throw New InvalidOperationException("Le navigateur EDOF n'est pas initialisé.")

        ' WebView2 expose les cookies HttpOnly uniquement par cette API native.
        Dim cookies As Collections.Generic.List(Of CoreWebView2Cookie) = Await browser.CoreWebView2.CookieManager.GetCookiesAsync("https://of.moncompteformation.gouv.fr/")
        For Each cookie As CoreWebView2Cookie In cookies
            Try
                ' A cookie that cannot be converted or that the container rejects is skipped and
                ' the remaining cookies are still added.
                container.Add(cookie.ToSystemNetCookie())
            Catch
                ' Un cookie atypique ne doit pas bloquer les appels API EDOF.
            End Try
        Next
    End Function

#End Region

End Class
