Imports System.Globalization
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Résout côté serveur les coordonnées GPS d'une adresse RENRODOR grâce à la Base
''' Adresse nationale (BAN). Usage principal : retrouver les coordonnées d'un lieu de
''' formation dont l'adresse existe dans RENRODOR mais dont l'API n'expose pas de localisation.
''' </summary>
Public NotInheritable Class EdofGeocoder
    Implements IDisposable

    Private ReadOnly http As HttpClient
    Private ReadOnly ownsClient As Boolean
    ''' <summary>Cache mémoire dédoublonnant les appels BAN pour une même adresse en cours de session.</summary>
    Private ReadOnly cache As New Dictionary(Of String, EdofCoordinates)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A client passed in stays owned by the caller, and Dispose leaves it open.
    ''' </summary>
    Public Sub New(Optional client As HttpClient = Nothing)
        If client Is Nothing Then
            ' Client dédié ayant son propre délai d'expiration.
            http = New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
            ownsClient = True
        Else
            http = client
            ownsClient = False
        End If
    End Sub

    ''' <summary>
    ''' Reconstitue une adresse postale à partir de l'objet <c>address</c> RENRODOR et
    ''' d'éventuels champs en aplat (<c>fullAddress</c>).
    ''' </summary>
    Public Shared Function BuildAddress(address As JObject) As String
        If address Is Nothing Then Return String.Empty

        Dim roadType As String = EdofJson.Str(address, "roadTypeLabel")
        If String.IsNullOrWhiteSpace(roadType) Then roadType = EdofJson.Str(address, "roadType")

        ' Blank parts are dropped, so missing fields never leave double spaces.
        Dim composite As String = String.Join(" ",
            {EdofJson.Str(address, "number"),
             EdofJson.Str(address, "repetitionIndex"),
             roadType,
             EdofJson.Str(address, "roadName"),
             EdofJson.Str(address, "zipCode"),
             EdofJson.Str(address, "city")}.Where(Function(value) Not String.IsNullOrWhiteSpace(value))).Trim()

        ' fullAddress is used only when every structured field is blank. It is never merged with
        ' them.
        If String.IsNullOrWhiteSpace(composite) Then
            composite = EdofJson.Str(address, "fullAddress").Trim()
        End If
        Return composite
    End Function

    ''' <summary>
    ''' Interroge la BAN avec l'adresse reconstituée et renvoie les coordonnées du premier
    ''' résultat trouvé, ou <c>Nothing</c> si aucune correspondance. Les pannes de la BAN
    ''' ne sont pas fatales : elles sont propagées à l'appelant, qui décide de l'avertissement
    ''' à produire.
    ''' </summary>
    Public Async Function FindAsync(address As JObject, ct As Threading.CancellationToken) As Task(Of EdofCoordinates)
        Dim q As String = BuildAddress(address)
        ' An empty address returns Nothing without sending a request or adding a cache entry.
        If String.IsNullOrWhiteSpace(q) Then Return Nothing

        ' Résultat déjà connu ? Le cache couvre aussi bien les succès que les « non résolu ».
        Dim cached As EdofCoordinates = Nothing
        ' The key is the rebuilt text compared case-insensitively, so addresses differing only in
        ' case share one entry.
        If cache.TryGetValue(q, cached) Then Return cached

        Dim requestUri As New Uri(InformationsApplication.AdresseServeur("RENRODOR_BASE_ADRESSE", "https://data.geopf.fr/geocodage/search") & "?q=" & Uri.EscapeDataString(q) & "&limit=5")
        Dim response As HttpResponseMessage = Await http.GetAsync(requestUri, ct)
        Using response
            ' A non-success status throws to the caller, which decides what warning to report.
            response.EnsureSuccessStatusCode()
            Dim body As String = Await response.Content.ReadAsStringAsync()
            Dim features As JArray = TryCast(JObject.Parse(body)("features"), JArray)
            ' Ne retenir que les candidats dont le code postal et la commune correspondent
            ' exactement à ceux de RENRODOR : un résultat ambigu est ignoré (prudence).
            Dim matches As New List(Of JObject)()
            If features IsNot Nothing Then
                Dim expectedZip As String = EdofJson.Str(address, "zipCode")
                Dim expectedCity As String = EdofJson.Str(address, "city")
                For Each feature In features.OfType(Of JObject)()
                    Dim props As JObject = TryCast(feature("properties"), JObject)
                    If props Is Nothing Then Continue For
                    ' A blank expected zip code or city accepts any value for that field. An
                    ' address with neither therefore keeps every feature that has properties.
                    Dim zipOk As Boolean = String.IsNullOrWhiteSpace(expectedZip) OrElse String.Equals(EdofJson.Str(props, "postcode"), expectedZip, StringComparison.OrdinalIgnoreCase)
                    Dim cityOk As Boolean = String.IsNullOrWhiteSpace(expectedCity) OrElse String.Equals(EdofJson.Str(props, "city"), expectedCity, StringComparison.OrdinalIgnoreCase)
                    If zipOk AndAlso cityOk Then matches.Add(feature)
                Next
            End If

            Dim result As EdofCoordinates = Nothing
            ' Zero or several matches both give Nothing. With limit=5, two matching candidates
            ' among the five are enough to leave the address unresolved.
            If matches.Count = 1 Then
                Dim coords As JArray = TryCast(matches(0).SelectToken("geometry.coordinates"), JArray)
                If coords IsNot Nothing AndAlso coords.Count >= 2 Then
                    ' GeoJSON stores longitude first, then latitude. Invariant culture keeps "."
                    ' as the decimal separator whatever the machine locale.
                    result = New EdofCoordinates With {
                        .Longitude = Convert.ToString(coords(0), CultureInfo.InvariantCulture),
                        .Latitude = Convert.ToString(coords(1), CultureInfo.InvariantCulture)}
                End If
            End If

            ' Nothing is cached too, so an unresolved address is not queried again for the life of
            ' this instance. HTTP errors throw before this line and are never cached, so a later
            ' call retries them.
            cache(q) = result
            Return result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If ownsClient Then http.Dispose()
    End Sub
End Class
