' Holds the credentials for the EDOF private API, builds that API's request URIs, and provides
' result and progress holders, JSON-reading helpers and an exception for refused authentication.
' EdofAuthContext validates a bearer header and a SIRET both at construction and on refresh. Its
' SIRET stays fixed for its lifetime, and a lock guards the header so it can be swapped or cleared
' while other threads read it. EdofApiRoutes builds each deeper route on the one above it, so
' every level escapes its own identifier and shares one base. EdofJson readers turn missing, null
' or mistyped fields into empty strings or Nothing instead of throwing.
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public NotInheritable Class EdofAuthContext
    Implements IDisposable

    ''' <summary>
    ''' Guards authorizationValue only; siretValue is read-only after construction and needs no
    ''' lock.
    ''' </summary>
    Private ReadOnly syncRoot As New Object()
    Private authorizationValue As String
    Private ReadOnly siretValue As String

    Public Sub New(authorization As String, siret As String)
        ValidateValues(authorization, siret)

        authorizationValue = authorization
        siretValue = siret
    End Sub

    ''' <summary>
    ''' The SIRET must be exactly 14 digits, and a Nothing SIRET is tested as empty, so it fails.
    ''' The header must start with "Bearer " in any case and have non-blank text after those 7
    ''' characters: "Bearer abc" passes, "bearer   " fails.
    ''' </summary>
    Private Shared Sub ValidateValues(authorization As String, siret As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(siret, String.Empty), "^\d{14}$") Then
            Throw New ArgumentException("SIRET EDOF invalide.")
        End If

        If String.IsNullOrWhiteSpace(authorization) OrElse
           Not authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(authorization.Substring(7)) Then
            Throw New ArgumentException("Bearer EDOF invalide.")
        End If
    End Sub

    Public Sub RefreshAuthorization(authorization As String, siret As String)
        ValidateValues(authorization, siret)

        ' A refresh may only replace the token, so any SIRET other than the one given at
        ' construction throws.
        If Not String.Equals(siretValue, siret, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Le SIRET de la session EDOF a changé.")
        End If

        ' Readers of AuthorizationHeader and IsValid take the same lock, so they see either the
        ' old header or the new one.
        SyncLock syncRoot
            authorizationValue = authorization
        End SyncLock
    End Sub

    Public ReadOnly Property Siret As String
        Get
            Return siretValue
        End Get
    End Property

    Friend ReadOnly Property AuthorizationHeader As String
        Get
            SyncLock syncRoot
                Return authorizationValue
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' After Clear or Dispose the value is Nothing, so this returns False until
    ''' RefreshAuthorization sets a new header.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            SyncLock syncRoot
                Return Not String.IsNullOrWhiteSpace(authorizationValue) AndAlso
                       authorizationValue.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) AndAlso
                       authorizationValue.Length > 7
            End SyncLock
        End Get
    End Property

    Public Sub Clear()
        SyncLock syncRoot
            authorizationValue = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fixed text, so formatting or logging the object never prints the header or the SIRET.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Session EDOF (données protégées)"
    End Function

    ''' <summary>
    ''' Only forgets the header; a later RefreshAuthorization makes the context usable again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
    End Sub
End Class

Public NotInheritable Class EdofApiRoutes
    Public Const Host As String = "of.moncompteformation.gouv.fr"
    Public Const PrivatePrefix As String = "/edof-api/v1/api/private/"
    Public Shared ReadOnly BaseUri As New Uri(
        "https://of.moncompteformation.gouv.fr/edof-api/v1/api/private/")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Escapes "/", "?" and "&amp;" so an identifier cannot add path segments or query parameters;
    ''' Nothing becomes an empty segment.
    ''' </summary>
    Private Shared Function EncodeSegment(value As String) As String
        Return Uri.EscapeDataString(If(value, String.Empty))
    End Function

    ''' <summary>
    ''' BaseUri ends in "/", so the relative path is appended rather than replacing "private". For
    ''' example, SIRET 12345678901234, first 0 and count 50 give
    ''' ".../private/siret/12345678901234/organisms/current/trainings?firstElementIndex=0&amp;numberOfElements=50".
    ''' </summary>
    Public Shared Function Trainings(siret As String, first As Integer, count As Integer) As Uri
        Dim relativePath As String = "siret/" & EncodeSegment(siret) &
            "/organisms/current/trainings?firstElementIndex=" & first.ToString() &
            "&numberOfElements=" & count.ToString()
        Return New Uri(BaseUri, relativePath)
    End Function

    Public Shared Function Training(siret As String, trainingId As String) As Uri
        Return New Uri(BaseUri, "siret/" & EncodeSegment(siret) & "/trainings/" & EncodeSegment(trainingId))
    End Function

    Public Shared Function Actions(siret As String, trainingId As String) As Uri
        ' Appends to the absolute string because resolving "actions" against a URI with no
        ' trailing slash would replace the training id segment.
        Return New Uri(Training(siret, trainingId).AbsoluteUri & "/actions")
    End Function

    Public Shared Function ActionDetail(siret As String, trainingId As String, actionId As String) As Uri
        Return New Uri(Actions(siret, trainingId).AbsoluteUri & "/" & EncodeSegment(actionId))
    End Function

    Public Shared Function Sessions(siret As String, trainingId As String, actionId As String) As Uri
        Return New Uri(ActionDetail(siret, trainingId, actionId).AbsoluteUri & "/sessions")
    End Function

    Public Shared Function SessionDetail(siret As String, trainingId As String, actionId As String, sessionId As String) As Uri
        Return New Uri(Sessions(siret, trainingId, actionId).AbsoluteUri & "/" & EncodeSegment(sessionId))
    End Function
End Class

''' <summary>
''' One formation, action and session triple kept as raw JSON.
''' </summary>
Public Class EdofRecoveryItem
    Public Property Formation As JObject
    Public Property Action As JObject
    Public Property Session As JObject
End Class

Public Class EdofRecoveryResult
    ''' <summary>
    ''' The lists are created with the object and cannot be replaced, only filled.
    ''' </summary>
    Public ReadOnly Property Items As New List(Of EdofRecoveryItem)()
    Public ReadOnly Property Warnings As New List(Of String)()
    Public Property FormationCount As Integer
    Public Property ActionCount As Integer
    Public Property SessionCount As Integer
    Public Property GeocodedCount As Integer
    Public Property UngeocodedCount As Integer
End Class

Public Class EdofProgressInfo
    Public Property Message As String
    Public Property Current As Integer
    Public Property Total As Integer
End Class

Public NotInheritable Class EdofJson
    Private Sub New()
    End Sub

    Public Shared Function Str(o As JObject, name As String) As String
        If o Is Nothing Then
            Return String.Empty
        End If

        ' The JObject indexer yields Nothing for an absent property, which is treated the same as
        ' an explicit null.
        Dim value As JToken = o(name)
        If value Is Nothing OrElse value.Type = JTokenType.Null Then
            Return String.Empty
        End If

        ' Non-string tokens return their JSON text, so the number 5 gives "5".
        Return value.ToString()
    End Function

    Public Shared Function Obj(o As JObject, name As String) As JObject
        ' Returns Nothing both when the field is absent and when it holds another token type, such
        ' as an array.
        Return If(o Is Nothing, Nothing, TryCast(o(name), JObject))
    End Function

    Public Shared Function Arr(o As JObject, name As String) As JArray
        Return If(o Is Nothing, Nothing, TryCast(o(name), JArray))
    End Function

    Public Shared Function Bool01(o As JObject, name As String) As String
        If o Is Nothing Then
            Return String.Empty
        End If

        Dim value As JToken = o(name)
        If value Is Nothing OrElse value.Type = JTokenType.Null Then
            Return String.Empty
        End If

        Dim parsed As Boolean
        ' A JSON true, or the string "True" or "false" in any case, parses; 1, "yes" or "oui" fail
        ' and give an empty string.
        If Boolean.TryParse(value.ToString(), parsed) Then
            Return If(parsed, "1", "0")
        End If

        Return String.Empty
    End Function
End Class

Public Class EdofSessionExpiredException
    Inherits Exception

    ''' <summary>
    ''' Takes no arguments and carries only this fixed message, with no inner exception or HTTP
    ''' status.
    ''' </summary>
    Public Sub New()
        MyBase.New("EDOF a refusé l'authentification de la récupération. La session affichée dans RENRODOR n'est pas supprimée automatiquement.")
    End Sub
End Class
