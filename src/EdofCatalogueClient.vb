' Fetches JSON from private EDOF HTTPS routes, spacing request starts apart, backing off after
' HTTP 429, retrying early server errors and recovering from rejected sessions. GetJsonAsync
' checks the route, then runs up to seven attempts. Each attempt first waits in
' WaitForPacingAsync. That method shares the pacing fields with SlowDownAfterRateLimit under one
' lock, so a 429 on any call slows every later call on the same instance. The authorization header
' is read from the shared auth context on every attempt, so a renewal made elsewhere is picked up
' by the next attempt.
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Mime
Imports System.Security
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public NotInheritable Class EdofCatalogueClient
    Implements IDisposable

    ''' <summary>
    ''' Counts every pass through the loop in GetJsonAsync. Auth retries, 429 waits and 5xx retries
    ''' all draw from this same budget.
    ''' </summary>
    Private Const MaximumAttempts As Integer = 7
    ''' <summary>
    ''' The interval starts at 1200 ms. The first 429 raises it to 3000 ms, and each later 429 adds
    ''' 1000 ms: 3000, 4000, 5000, 6000, then it stays at 6000. Nothing in this class lowers it
    ''' again.
    ''' </summary>
    Private Const InitialRequestIntervalMilliseconds As Integer = 1200
    Private Const RateLimitedRequestIntervalMilliseconds As Integer = 3000
    Private Const MaximumRequestIntervalMilliseconds As Integer = 6000

    Private ReadOnly auth As EdofAuthContext
    Private ReadOnly http As HttpClient
    Private ReadOnly authenticationRenewal As Func(Of String, CancellationToken, Task(Of Boolean))
    Private ReadOnly pacingSync As New Object()
    ''' <summary>
    ''' MinValue makes the first request's next allowed time lie in the past, so the first call
    ''' never waits.
    ''' </summary>
    Private lastRequestStartedUtc As DateTimeOffset = DateTimeOffset.MinValue
    Private requestIntervalMilliseconds As Integer = InitialRequestIntervalMilliseconds

    Public Sub New(context As EdofAuthContext,
                   cookieContainer As CookieContainer,
                   Optional renewAuthenticationAsync As Func(Of String, CancellationToken, Task(Of Boolean)) = Nothing)
        ' A null container throws ArgumentNullException from CreateCookieHandler before the other
        ' constructor runs.
        Me.New(context, CreateCookieHandler(cookieContainer), renewAuthenticationAsync)
    End Sub

    Public Sub New(context As EdofAuthContext,
                   Optional handler As HttpMessageHandler = Nothing,
                   Optional renewAuthenticationAsync As Func(Of String, CancellationToken, Task(Of Boolean)) = Nothing)
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        auth = context
        authenticationRenewal = renewAuthenticationAsync
        If handler Is Nothing Then
            handler = CreateCookieHandler(New CookieContainer())
        End If
        ' With disposeHandler set, Dispose also disposes the handler, including one supplied by
        ' the caller. When the 45 second timeout expires, SendAsync fails with a cancellation
        ' exception, and the loop does not retry it.
        http = New HttpClient(handler, disposeHandler:=True) With {
            .Timeout = TimeSpan.FromSeconds(45)
        }
    End Sub

    Private Shared Function CreateCookieHandler(cookieContainer As CookieContainer) As HttpMessageHandler
        If cookieContainer Is Nothing Then Throw New ArgumentNullException(NameOf(cookieContainer))
        ' Because redirects are off, a 3xx response reaches EnsureSuccessStatusCode and throws
        ' HttpRequestException instead of being followed.
        Return New HttpClientHandler() With {
            .AllowAutoRedirect = False,
            .UseCookies = True,
            .CookieContainer = cookieContainer
        }
    End Function

    ''' <summary>
    ''' A null URI, a non-HTTPS scheme, a different host (compared case-insensitively) or a path
    ''' outside the private prefix (compared case-sensitively) all raise SecurityException.
    ''' </summary>
    Public Shared Sub ValidateUri(uri As Uri)
        If uri Is Nothing OrElse uri.Scheme <> Uri.UriSchemeHttps OrElse
           Not String.Equals(uri.Host, EdofApiRoutes.Host, StringComparison.OrdinalIgnoreCase) OrElse
           Not uri.AbsolutePath.StartsWith(EdofApiRoutes.PrivatePrefix, StringComparison.Ordinal) Then
            Throw New SecurityException("Route EDOF refusée.")
        End If
    End Sub

    Private Sub SlowDownAfterRateLimit()
        SyncLock pacingSync
            ' The first 429 jumps straight to the rate-limited floor; only later 429s grow the
            ' interval in 1000 ms steps.
            If requestIntervalMilliseconds < RateLimitedRequestIntervalMilliseconds Then
                requestIntervalMilliseconds = RateLimitedRequestIntervalMilliseconds
            Else
                requestIntervalMilliseconds = Math.Min(
                    MaximumRequestIntervalMilliseconds,
                    requestIntervalMilliseconds + 1000)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A positive Retry-After delta wins. Otherwise a future Retry-After date gives the time
    ''' remaining. Otherwise attempt 0 through 4 gives 10, 20, 40, 60 or 90 seconds, and any later
    ''' attempt gives 120. Every result is capped at 120 s, so a header of 300 seconds yields 120.
    ''' </summary>
    Private Shared Function GetRateLimitDelay(response As HttpResponseMessage, attempt As Integer) As TimeSpan
        Dim retryAfter = response.Headers.RetryAfter
        Dim delay As TimeSpan = TimeSpan.Zero
        If retryAfter IsNot Nothing Then
            If retryAfter.Delta.HasValue AndAlso retryAfter.Delta.Value > TimeSpan.Zero Then
                delay = retryAfter.Delta.Value
            ElseIf retryAfter.Date.HasValue Then
                Dim untilRetry = retryAfter.Date.Value - DateTimeOffset.UtcNow
                If untilRetry > TimeSpan.Zero Then delay = untilRetry
            End If
        End If
        If delay <= TimeSpan.Zero Then
            Select Case attempt
                Case 0
                    delay = TimeSpan.FromSeconds(10)
                Case 1
                    delay = TimeSpan.FromSeconds(20)
                Case 2
                    delay = TimeSpan.FromSeconds(40)
                Case 3
                    delay = TimeSpan.FromSeconds(60)
                Case 4
                    delay = TimeSpan.FromSeconds(90)
                Case Else
                    delay = TimeSpan.FromSeconds(120)
            End Select
        End If
        If delay > TimeSpan.FromSeconds(120) Then delay = TimeSpan.FromSeconds(120)
        Return delay
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        http.Dispose()
    End Sub

    Private Async Function WaitForPacingAsync(cancellationToken As CancellationToken) As Task
        Dim delay As TimeSpan
        SyncLock pacingSync
            Dim nowUtc As DateTimeOffset = DateTimeOffset.UtcNow
            ' Spaces request starts, not completions, by the current interval; the start is
            ' reserved here, so concurrent calls take successive slots.
            Dim nextAllowedUtc As DateTimeOffset = lastRequestStartedUtc.AddMilliseconds(requestIntervalMilliseconds)
            If nextAllowedUtc > nowUtc Then
                delay = nextAllowedUtc - nowUtc
            Else
                delay = TimeSpan.Zero
            End If
            ' The reserved start includes the wait. For example, with a 1200 ms interval and the
            ' last start at t=0, a call at t=500 waits 700 ms and reserves t=1200. A call at t=600
            ' then gets t=2400 and waits 1800 ms. A cancelled delay still keeps its reservation.
            lastRequestStartedUtc = nowUtc + delay
        End SyncLock
        If delay > TimeSpan.Zero Then
            Await Task.Delay(delay, cancellationToken)
        End If
    End Function

    Public Async Function GetJsonAsync(uri As Uri, cancellationToken As CancellationToken) As Task(Of JToken)
        ValidateUri(uri)
        For attempt As Integer = 0 To MaximumAttempts - 1
            cancellationToken.ThrowIfCancellationRequested()
            Await WaitForPacingAsync(cancellationToken)
            ' This header is kept so it can be compared after a 401 or 403, to tell whether
            ' another caller has already replaced it.
            Dim authorizationHeader = auth.AuthorizationHeader
            ' An invalid context ends the call at once, before any request, without using the
            ' remaining attempts.
            If Not auth.IsValid OrElse String.IsNullOrWhiteSpace(authorizationHeader) Then
                Throw New EdofSessionExpiredException()
            End If
            Using request As New HttpRequestMessage(HttpMethod.Get, uri)
                request.Headers.TryAddWithoutValidation("Accept", "application/json, text/plain, */*")
                request.Headers.TryAddWithoutValidation("Authorization", authorizationHeader)
                ' Only the headers are awaited here. The body is read later, and only once the
                ' status has passed every check.
                Using response = Await http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                    If response.StatusCode = HttpStatusCode.Unauthorized OrElse response.StatusCode = HttpStatusCode.Forbidden Then
                        Dim currentAuthorization = auth.AuthorizationHeader
                        ' If the context now holds a different valid header, this request simply
                        ' raced a renewal, so it retries without calling the renewal callback.
                        ' This shortcut is not taken on the final attempt.
                        If attempt < MaximumAttempts - 1 AndAlso auth.IsValid AndAlso
                           Not String.Equals(currentAuthorization, authorizationHeader, StringComparison.Ordinal) Then
                            Continue For
                        End If
                        If attempt >= MaximumAttempts - 1 OrElse authenticationRenewal Is Nothing Then
                            Throw New EdofSessionExpiredException()
                        End If
                        ' The callback receives the header that was rejected. A retry follows only
                        ' when it returns True and the context then holds a valid, non-blank
                        ' header that differs from the rejected one. Every other outcome throws
                        ' EdofSessionExpiredException.
                        Dim renewed As Boolean = Await authenticationRenewal(authorizationHeader, cancellationToken)
                        currentAuthorization = auth.AuthorizationHeader
                        If renewed AndAlso auth.IsValid AndAlso Not String.IsNullOrWhiteSpace(currentAuthorization) AndAlso
                           Not String.Equals(currentAuthorization, authorizationHeader, StringComparison.Ordinal) Then
                            Continue For
                        End If
                        Throw New EdofSessionExpiredException()
                    End If

                    ' A 404 is not retried. It is reported with a user-facing French message.
                    If response.StatusCode = HttpStatusCode.NotFound Then
                        Throw New InvalidOperationException("EDOF semble avoir modifié son service. La récupération est momentanément indisponible. Aucune donnée n'a été modifiée sur EDOF.")
                    End If

                    Select Case CInt(response.StatusCode)
                        Case 429
                            SlowDownAfterRateLimit()
                            If attempt >= MaximumAttempts - 1 Then
                                Throw New HttpRequestException("EDOF limite temporairement le nombre de requêtes (HTTP 429). RENRODOR a ralenti et réessayé automatiquement, mais la limite est toujours active. Aucune donnée n'a été modifiée sur EDOF.")
                            End If
                            ' The 429 wait is added on top of the pacing wait that the next
                            ' attempt will take with the already raised interval.
                            Await Task.Delay(GetRateLimitDelay(response, attempt), cancellationToken)
                            Continue For
                        ' Server errors are retried only after attempts 0 and 1, waiting 2 s and
                        ' then 4 s. From attempt 2 onward they fall through to
                        ' EnsureSuccessStatusCode, which throws.
                        Case Is >= 500
                            If attempt < 2 Then
                                Await Task.Delay(TimeSpan.FromSeconds((attempt + 1) * 2), cancellationToken)
                                Continue For
                            End If
                    End Select
                    response.EnsureSuccessStatusCode()
                    Dim responseBody = Await response.Content.ReadAsStringAsync()
                    Try
                        ' With DateParseHandling set to None, date-like strings stay strings in
                        ' the token. Malformed JSON is wrapped in an InvalidOperationException
                        ' with the original kept as the inner exception.
                        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of JToken)(responseBody, New Newtonsoft.Json.JsonSerializerSettings With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
                    Catch ex As Exception
                        Throw New InvalidOperationException("La structure de la réponse EDOF est invalide.", ex)
                    End Try
                End Using
            End Using
        Next
        Throw New HttpRequestException("Le service EDOF est temporairement indisponible.")
    End Function
End Class
