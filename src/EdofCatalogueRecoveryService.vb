''' <summary>
''' Parcourt les endpoints du module catalogue EDOF pour récupérer les formations, actions et sessions exposées pour le SIRET connecté.
''' </summary>
Public NotInheritable Class EdofCatalogueRecoveryService
    ''' <summary>
    ''' Every EDOF request in RecoverAsync goes through this client, always scoped by the SIRET
    ''' below.
    ''' </summary>
    Private ReadOnly client As EdofCatalogueClient
    Private ReadOnly siret As String
    Private ReadOnly geocoder As New EdofGeocoder()

    Public Sub New(c As EdofCatalogueClient, s As String)
        If c Is Nothing Then Throw New ArgumentNullException(NameOf(c))
        client = c : siret = s
    End Sub

    ''' <summary>
    ''' Returns the "shortId" of a list entry or detail reply, and throws when it is blank. On
    ''' detail replies the value is discarded, so the call serves only as a check that the reply
    ''' names an object.
    ''' </summary>
    Private Shared Function RequiredId(o As Newtonsoft.Json.Linq.JObject, kind As String) As String
        Dim id = EdofJson.Str(o, "shortId")
        If String.IsNullOrWhiteSpace(id) Then Throw New InvalidOperationException("Identifiant " & kind & " absent dans la réponse EDOF.")
        Return id
    End Function

    ''' <summary>
    ''' Writes the address base's coordinates into an address that carries none (latitude,
    ''' longitude, read back by EdofCatalogueMapper) and counts the outcome. An address-base failure
    ''' leaves the address without coordinates and becomes a warning.
    ''' </summary>
    Private Async Function GeocodeAsync(address As Newtonsoft.Json.Linq.JObject, result As EdofRecoveryResult, ct As Threading.CancellationToken) As Task
        ' Addresses that already carry a latitude are skipped, so existing coordinates are never
        ' overwritten and are not counted.
        If address Is Nothing OrElse Not String.IsNullOrWhiteSpace(EdofJson.Str(address, "latitude")) Then Return
        Try
            Dim coordinates = Await geocoder.FindAsync(address, ct)
            ' A lookup that finds nothing is counted as ungeocoded but adds no warning.
            If coordinates Is Nothing Then result.UngeocodedCount += 1 : Return
            address("latitude") = coordinates.Latitude
            address("longitude") = coordinates.Longitude
            result.GeocodedCount += 1
        Catch ex As Exception When Not ct.IsCancellationRequested
            result.UngeocodedCount += 1
            result.Warnings.Add("Adresse non géocodée (" & EdofGeocoder.BuildAddress(address) & ") : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works in two phases: it pages through the training list to collect formation ids, then walks
    ''' each formation's actions and sessions. Each session yields one item. An action without
    ''' sessions, or a formation without actions, yields a single item of its own.
    ''' </summary>
    Public Async Function RecoverAsync(progress As IProgress(Of EdofProgressInfo), ct As Threading.CancellationToken) As Task(Of EdofRecoveryResult)
        Dim result As New EdofRecoveryResult()
        Dim formationIds As New List(Of String)()
        ' Drops ids repeated across pages while keeping first-seen order.
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        Dim firstElementIndex As Integer = 0
        ' -1 means the reply has not yet given a usable total.
        Dim total As Integer = -1
        Dim guard As Integer = 0
        Do
            ' Pages are requested 10 at a time, starting at firstElementIndex.
            Dim reply = Await client.GetJsonAsync(EdofApiRoutes.Trainings(siret, firstElementIndex, 10), ct)
            Dim obj = TryCast(reply, Newtonsoft.Json.Linq.JObject)
            If obj Is Nothing Then Throw New InvalidOperationException("La liste des formations EDOF est invalide.")
            Dim trainings = TryCast(obj("trainings"), Newtonsoft.Json.Linq.JArray)
            If trainings Is Nothing Then Throw New InvalidOperationException("La liste trainings est absente de la réponse EDOF.")
            Dim n As Integer
            If obj("totalTrainingsCount") IsNot Nothing AndAlso Integer.TryParse(obj("totalTrainingsCount").ToString(), n) Then total = n
            For Each tr As Newtonsoft.Json.Linq.JObject In trainings.OfType(Of Newtonsoft.Json.Linq.JObject)()
                Dim id = RequiredId(tr, "formation")
                If seen.Add(id) Then formationIds.Add(id)
            Next
            ' With a total of 23, pages start at 0, 10 and 20. After the third page 23 distinct
            ' ids are held and the loop ends.
            If total >= 0 AndAlso formationIds.Count >= total Then Exit Do
            ' Without a total, a page shorter than 10 is taken as the last one.
            If total < 0 AndAlso trainings.Count < 10 Then Exit Do
            ' Reached only when a total is known and not yet met; an empty page then could never
            ' reach it.
            If trainings.Count = 0 Then Throw New InvalidOperationException("Pagination EDOF incohérente.")
            firstElementIndex += 10
            guard += 1
            If guard > 999 Then Exit Do
        Loop

        ' Fails when more distinct ids arrived than announced, or when the page guard stopped
        ' collection early.
        If total >= 0 AndAlso formationIds.Count <> total Then Throw New InvalidOperationException("Nombre total de formations EDOF incohérent.")
        result.FormationCount = formationIds.Count
        For fi = 0 To formationIds.Count - 1
            ct.ThrowIfCancellationRequested()
            progress?.Report(New EdofProgressInfo With {
                .Message = "Formations : " & (fi + 1).ToString() & " / " & formationIds.Count.ToString(),
                .Current = fi + 1,
                .Total = formationIds.Count
            })
            Dim formationDetail = Await client.GetJsonAsync(EdofApiRoutes.Training(siret, formationIds(fi)), ct)
            Dim formationObj = TryCast(formationDetail, Newtonsoft.Json.Linq.JObject)
            ' The formation detail is kept whole in each item; only its shortId is checked.
            RequiredId(formationObj, "formation")
            Dim actionsReply = Await client.GetJsonAsync(EdofApiRoutes.Actions(siret, formationIds(fi)), ct)
            Dim actions = TryCast(actionsReply, Newtonsoft.Json.Linq.JArray)
            If actions Is Nothing Then Throw New InvalidOperationException("Liste actions EDOF invalide.")
            If actions.Count = 0 Then
                result.Items.Add(New EdofRecoveryItem() With {.Formation = formationObj})
                Continue For
            End If
            For Each ac As Newtonsoft.Json.Linq.JObject In actions.OfType(Of Newtonsoft.Json.Linq.JObject)()
                Dim actionId = RequiredId(ac, "action")
                Dim actionDetail = Await client.GetJsonAsync(EdofApiRoutes.ActionDetail(siret, formationIds(fi), actionId), ct)
                Dim actionObj = TryCast(actionDetail, Newtonsoft.Json.Linq.JObject)
                RequiredId(actionObj, "action")
                ' Geocoding writes into actionObj itself before it is stored, so every item that
                ' shares this action carries the coordinates.
                Await GeocodeAsync(EdofJson.Obj(actionObj, "trainingAddress"), result, ct)
                Await GeocodeAsync(EdofJson.Obj(actionObj, "informationAddress"), result, ct)
                ' Counts each action, including those that end up with no sessions.
                result.ActionCount += 1
                Dim sessionsReply = Await client.GetJsonAsync(EdofApiRoutes.Sessions(siret, formationIds(fi), actionId), ct)
                Dim sessions = TryCast(sessionsReply, Newtonsoft.Json.Linq.JArray)
                If sessions Is Nothing Then Throw New InvalidOperationException("Liste sessions EDOF invalide.")
                If sessions.Count = 0 Then
                    ' This Continue For moves to the next action, not the next formation.
                    result.Items.Add(New EdofRecoveryItem() With {.Formation = formationObj, .Action = actionObj})
                    Continue For
                End If
                For Each se As Newtonsoft.Json.Linq.JObject In sessions.OfType(Of Newtonsoft.Json.Linq.JObject)()
                    Dim sessionId = RequiredId(se, "session")
                    Dim sessionDetail = Await client.GetJsonAsync(EdofApiRoutes.SessionDetail(siret, formationIds(fi), actionId, sessionId), ct)
                    Dim sessionObj = TryCast(sessionDetail, Newtonsoft.Json.Linq.JObject)
                    RequiredId(sessionObj, "session")
                    ' As with actions, any coordinates are written into sessionObj before it is
                    ' added to an item.
                    Await GeocodeAsync(EdofJson.Obj(sessionObj, "subscriptionAddress"), result, ct)
                    ' Items under one formation share the same formationObj and actionObj
                    ' references, so changing one item's formation changes them all.
                    result.Items.Add(New EdofRecoveryItem() With {.Formation = formationObj, .Action = actionObj, .Session = sessionObj})
                    result.SessionCount += 1
                Next
            Next
        Next

        Return result
    End Function
End Class
