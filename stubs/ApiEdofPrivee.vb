''' <summary>
''' Remplace l'API privée EDOF (https://of.moncompteformation.gouv.fr/edof-api/v1/api/private/) que
''' EdofCatalogueClient interroge avec le Bearer capturé : ce gestionnaire HTTP, passé au second
''' constructeur du client, répond aux routes d'EdofApiRoutes (liste paginée des formations à partir
''' de l'indice 0, formation, actions, action, sessions, session) depuis le petit catalogue
''' stubs/catalogue-edof.json (ou celui que le test lui donne). Une requête sans le Bearer en cours
''' reçoit 401 ; une route ou un identifiant inconnu, 404.
''' </summary>
Public Class ApiEdofPrivee
    Inherits Net.Http.HttpMessageHandler

    ''' <summary>Bearer en cours : toute requête qui en porte un autre reçoit 401.</summary>
    Public Property Bearer As String
    ''' <summary>Nombre des prochaines requêtes refusées par 429, avec un Retry-After d'une seconde.</summary>
    Public Property Refus429 As Integer
    ''' <summary>Total annoncé par la liste des formations ; Nothing l'omet de la réponse.</summary>
    Public Property TotalAnnonce As Integer?
    ''' <summary>Chemin et paramètres de chaque requête reçue, dans l'ordre.</summary>
    Public ReadOnly Property Requetes As New List(Of String)

    Private ReadOnly formations As JArray

    Public Sub New(bearer As String, Optional catalogue As JObject = Nothing)
        Me.Bearer = bearer
        If catalogue Is Nothing Then
            Using flux = GetType(ApiEdofPrivee).Assembly.GetManifestResourceStream("catalogue-edof.json"), lecteur As New IO.StreamReader(flux)
                catalogue = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(lecteur.ReadToEnd(), New Newtonsoft.Json.JsonSerializerSettings With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
            End Using
        End If
        formations = DirectCast(catalogue("trainings"), JArray)
        TotalAnnonce = formations.Count
    End Sub

    Protected Overrides Function SendAsync(request As Net.Http.HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task(Of Net.Http.HttpResponseMessage)
        SyncLock Requetes
            Requetes.Add(request.RequestUri.PathAndQuery)
        End SyncLock
        Dim autorisation As IEnumerable(Of String) = Nothing
        If Not request.Headers.TryGetValues("Authorization", autorisation) OrElse autorisation.FirstOrDefault() <> Bearer Then
            Return Task.FromResult(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.Unauthorized))
        End If
        If Refus429 > 0 Then
            Refus429 -= 1
            Dim limite As New Net.Http.HttpResponseMessage(CType(429, Net.HttpStatusCode))
            limite.Headers.RetryAfter = New Net.Http.Headers.RetryConditionHeaderValue(TimeSpan.FromSeconds(1))
            Return Task.FromResult(limite)
        End If
        Dim contenu = Repondre(request.RequestUri)
        If contenu Is Nothing Then Return Task.FromResult(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.NotFound))
        Return Task.FromResult(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.OK) With {
            .Content = New Net.Http.StringContent(contenu.ToString(), Text.Encoding.UTF8, "application/json")})
    End Function

    ''' <summary>
    ''' Après "siret/{siret}/" : "organisms/current/trainings?firstElementIndex=&amp;numberOfElements="
    ''' pour la liste, sinon une suite collection/identifiant comme trainings/F01/actions/A1/sessions/S1
    ''' (se terminant par une collection pour sa liste, par un identifiant pour son détail).
    ''' </summary>
    Private Function Repondre(uri As Uri) As JToken
        Dim segments = uri.AbsolutePath.Substring("/edof-api/v1/api/private/".Length).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        If segments.Length < 4 OrElse segments(0) <> "siret" Then Return Nothing
        If String.Join("/", segments.Skip(2)) = "organisms/current/trainings" Then
            Dim parametres = uri.Query.TrimStart("?"c).Split("&"c).Select(Function(p) p.Split("="c)).ToDictionary(Function(p) p(0), Function(p) CInt(p(1)))
            Dim page As New JObject(New JProperty("trainings", Liste(formations.Skip(parametres("firstElementIndex")).Take(parametres("numberOfElements")))))
            If TotalAnnonce.HasValue Then page("totalTrainingsCount") = TotalAnnonce.Value
            Return page
        End If
        Dim collections = {"trainings", "actions", "sessions"}
        Dim niveau As JArray = formations
        Dim element As JObject = Nothing
        For i = 2 To segments.Length - 1
            Dim segment = segments(i)
            If i Mod 2 = 1 Then
                element = niveau.OfType(Of JObject)().FirstOrDefault(Function(e) CStr(e("shortId")) = segment)
                If element Is Nothing Then Return Nothing
            ElseIf i \ 2 - 1 >= collections.Length OrElse segments(i) <> collections(i \ 2 - 1) Then
                Return Nothing
            ElseIf element IsNot Nothing Then
                niveau = If(TryCast(element(segments(i)), JArray), New JArray())
            End If
        Next
        If segments.Length Mod 2 = 1 Then Return Liste(niveau)
        Dim detail = DirectCast(element.DeepClone(), JObject)
        detail.Remove("actions")
        detail.Remove("sessions")
        Return detail
    End Function

    Private Shared Function Liste(elements As IEnumerable(Of JToken)) As JArray
        Return New JArray(elements.Select(Function(e) New JObject(New JProperty("shortId", e("shortId")), New JProperty("title", e("title")))))
    End Function
End Class
