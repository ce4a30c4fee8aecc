' Activates, checks and deactivates a licence for one installation against a licence server over
' HTTP, and accepts the server's answers only after checking them cryptographically. The three
' public actions share Send. Send builds a JSON request with a fresh request id and a hash of the
' SIRET, posts it, and passes the raw reply to VerifyResponse. VerifyResponse unpacks a JWS
' envelope, checks its header and RS256 signature with the key from GetPublicKey, and ties the
' payload to the request. GetPublicKey downloads the PEM key once, checks its fingerprint, parses
' the DER by hand and caches it under a lock. Every failure comes back as a ReponseLicenceApi
' carrying a code rather than as an exception.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.Serialization.Json

Public Module ClientLicenceApi
    ''' <summary>
    ''' The three URLs below are built by plain concatenation, so this root has to end with a slash
    ''' for the paths to join correctly.
    ''' </summary>
    Private ReadOnly ServerRoot As String = InformationsApplication.AdresseServeur("RENRODOR_SERVEUR_LICENCES", "https://licences.editeur.example/")
    Private ReadOnly Api As String = ServerRoot & "wp-json/renrodor-license/v1/licenses/"
    Private ReadOnly ApiRoot As String = ServerRoot & "wp-json/"
    Private ReadOnly PublicKeyUrl As String = ServerRoot & "wp-content/uploads/renrodor-license-public.pem"
    ''' <summary>
    ''' Compared with the uppercased SHA-256 hex of the whole downloaded PEM file, including its
    ''' armour lines and line endings, so any reformatting of that file changes the hash.
    ''' </summary>
    Private Const PublicKeyFingerprint As String = "97FAABF63B782E85EA4A2CDBA307103B8DAA6CA352E278B5BFC7BD5D4688D6BB"
    ''' <summary>
    ''' Must equal the kid in the response header exactly, otherwise the response is rejected as a
    ''' CryptographicException.
    ''' </summary>
    Private Const ExpectedKid As String = "renrodor-preprod-test-alpha3-202608"
    Private Const ProductId As String = "renrodor-xml-generator"
    Private Const TimeoutMs As Integer = 15000

    ''' <summary>
    ''' Shared by every call for the life of the process and written only inside KeyLock.
    ''' </summary>
    Private CachedKey As RSAParameters
    Private HasCachedKey As Boolean
    Private ReadOnly KeyLock As New Object()

    ''' <summary>
    ''' Builds a fixed answer from the running version and makes no network call.
    ''' </summary>
    Public Function ObtenirInformationsVersion() As ReponseVersionApi3Dis
        ' La vérification de version ne déclenche plus de téléchargement.
        Return New ReponseVersionApi3Dis With {
        .Ok = False,
        .LatestVersion = InformationsApplication.VersionCourante,
        .MinimumVersion = InformationsApplication.VersionCourante,
        .Message = "Les mises à jour sont gérées par RENRODOR License Platform."}
    End Function

    ''' <summary>
    ''' A non-success status makes GetResponse throw a WebException, which the catch turns into Ok
    ''' False with the exception text.
    ''' </summary>
    Public Function TesterSanteApi() As ReponseSanteApi3Dis
        Try
            Using response = CType(CreateRequest(ApiRoot, "GET", "application/json").GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim content = reader.ReadToEnd()
                    ' A plain substring search in the index body: Ok only if the license route
                    ' namespace is listed.
                    Dim serverOk = content.IndexOf("renrodor-license/v1", StringComparison.OrdinalIgnoreCase) >= 0
                    Return New ReponseSanteApi3Dis With {
                       .Ok = serverOk,
                       .Plugin = "RENRODOR License Platform",
                       .Version = "v1",
                       .Message = If(serverOk, "Serveur disponible.", "API non publiée.")}
                End Using
            End Using
        Catch ex As Exception
            Return New ReponseSanteApi3Dis With {.Ok = False, .Message = ex.Message}
        End Try
    End Function

    Public Function ActiverLicence(cle As String, installation As String) As ReponseLicenceApi
        Return Send("activate", cle, installation)
    End Function

    Public Function VerifierLicence(cle As String, installation As String) As ReponseLicenceApi
        Return Send("check", cle, installation)
    End Function

    Public Function DesactiverLicence(cle As String, installation As String) As ReponseLicenceApi
        Return Send("deactivate", cle, installation)
    End Function

    Public Function EstErreurTechnique(response As ReponseLicenceApi) As Boolean
        ' Toute erreur liée au serveur, au réseau, au protocole ou à la signature
        ' est traitée comme technique.
        If response Is Nothing Then Return True
        ' The comparison is made on the uppercased code, so "network_error" from a server matches
        ' as well; licence decisions such as license_expired, and local codes such as
        ' INVALID_SUBJECT, return False.
        Select Case (If(response.Code, "")).ToUpperInvariant()
            Case "NETWORK_ERROR", "HTTP_ERROR", "INVALID_RESPONSE",
                 "INVALID_SIGNATURE", "SIGNING_NOT_CONFIGURED", "INTERNAL_ERROR"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function Send(action As String, cle As String, installation As String) As ReponseLicenceApi
        ' Fresh for each call; VerifyResponse requires the signed payload to echo it, which ties a
        ' reply to this request.
        Dim requestId = Guid.NewGuid().ToString("D").ToLowerInvariant()
        Try
            Dim installationGuid As Guid
            ' The installation id is reformatted below to lowercase "D" form, so braces or
            ' uppercase in the input still reach the server spelled one way.
            If Not Guid.TryParse(installation, installationGuid) Then Return Failure("INVALID_INSTALLATION_ID")
            Dim siret = GestionLicence.ObtenirSiret()
            ' Only the lowercase SHA-256 hex of the SIRET is sent, never the number itself.
            If siret.Length <> 14 Then Return Failure("INVALID_SUBJECT")

            Dim body = Serialize(New RequeteLicence With {
           .SchemaVersion = "1.0",
           .RequestId = requestId,
           .Timestamp = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"),
           .ProductId = ProductId,
           .LicenseKey = (If(cle, "")).Trim(),
           .InstallationId = installationGuid.ToString("D").ToLowerInvariant(),
           .ClientVersion = InformationsApplication.VersionCourante,
           .ActivationContext = New ContexteActivation With {
               .SubjectType = "siret",
               .SubjectHash = Sha256Hex(Encoding.UTF8.GetBytes(siret)),
               .Platform = "windows"}}, GetType(RequeteLicence))

            ' The JOSE type is accepted for signed success replies and problem+json for error
            ' bodies.
            Dim request = CreateRequest(Api & action, "POST", "application/jose+json, application/problem+json")
            request.ContentType = "application/json; charset=utf-8"
            ' Set from the serialized byte count, which is what the stream receives.
            request.ContentLength = body.Length
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using

            Using response = CType(request.GetResponse(), HttpWebResponse)
                Using stream = response.GetResponseStream()
                    ' The response body is read in full before verification, because the signature
                    ' covers the complete envelope text.
                    Return VerifyResponse(ReadAll(stream), requestId, cle, siret)
                End Using
            End Using
        Catch ex As WebException
            ' If the error body parses as a problem with a non-empty code, that server code is
            ' returned. A body that cannot be parsed is ignored by the empty Catch and falls
            ' through to NETWORK_ERROR.
            If ex.Response IsNot Nothing Then
                Try
                    Using response = CType(ex.Response, HttpWebResponse)
                        Using stream = response.GetResponseStream()
                            Dim problem = Deserialize(Of ProblemeApi)(ReadAll(stream))
                            If problem IsNot Nothing AndAlso problem.Code <> "" Then Return Failure(problem.Code)
                        End Using
                    End Using
                Catch
                End Try
            End If
            Return Failure("NETWORK_ERROR", ex.Message)
        Catch ex As CryptographicException
            JournalTechnique.EnregistrerException("Signature licence", ex)
            Return Failure("INVALID_SIGNATURE")
        Catch ex As Exception
            JournalTechnique.EnregistrerException("Réponse licence", ex)
            Return Failure("INVALID_RESPONSE", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The order of steps matters: the header is checked, then the signature, and the payload is
    ''' parsed and trusted only after both pass.
    ''' </summary>
    Private Function VerifyResponse(raw As Byte(), requestId As String, cle As String, siret As String) As ReponseLicenceApi
        Dim envelope = Deserialize(Of EnveloppeJws)(raw)
        If envelope Is Nothing OrElse envelope.ProtectedHeader = "" OrElse envelope.Payload = "" OrElse envelope.Signature = "" Then _
            Throw New InvalidDataException("JWS incomplet.")

        Dim enteteJws = Deserialize(Of EnteteJws)(Base64UrlDecode(envelope.ProtectedHeader))
        If enteteJws Is Nothing OrElse enteteJws.Alg <> "RS256" OrElse enteteJws.Kid <> ExpectedKid OrElse
           enteteJws.Typ <> "renrodor-license+jws" Then Throw New CryptographicException("Entête JWS refusé.")

        Using rsa As New RSACryptoServiceProvider()
            rsa.PersistKeyInCsp = False
            rsa.ImportParameters(GetPublicKey())
            ' The signed input is the ASCII of the two encoded segments exactly as received,
            ' joined by a dot; decoding and re-encoding them could change the bytes and fail
            ' verification.
            If Not rsa.VerifyData(Encoding.ASCII.GetBytes(envelope.ProtectedHeader & "." & envelope.Payload),
                                  CryptoConfig.MapNameToOID("SHA256"),
                                  Base64UrlDecode(envelope.Signature)) Then _
                Throw New CryptographicException("Signature invalide.")
        End Using

        Dim payload = Deserialize(Of ChargeLicence)(Base64UrlDecode(envelope.Payload))
        ' A valid signature is not enough: the schema, this call's request id and this product
        ' must all match, so a signed reply cannot be replayed for another request.
        If payload Is Nothing OrElse payload.SchemaVersion <> "1.0" OrElse
           Not String.Equals(payload.RequestId, requestId, StringComparison.OrdinalIgnoreCase) OrElse
           payload.ProductId <> ProductId Then Throw New CryptographicException("Réponse signée non corrélée.")
        ' LicenseStatus is "active" when allowed, otherwise the raw decision code; the key is
        ' returned masked.
        Return New ReponseLicenceApi With {
        .Ok = payload.Allowed,
        .Code = payload.Decision,
        .Message = DecisionMessage(payload.Decision),
        .LicenseStatus = If(payload.Allowed, "active", payload.Decision),
        .DeviceActive = payload.Allowed,
        .RegisteredInstallations = payload.ActivationCount,
        .MaxAllowedInstallations = payload.ActivationLimit,
        .ProductRef = payload.PlanCode,
        .DateExpiry = payload.ExpiresAt,
        .ServerDate = payload.ServerTime,
        .MaskedKey = Mask(cle),
        .Siret = siret}
    End Function

    ''' <summary>
    ''' A download or parse failure leaves HasCachedKey False, so the next call tries again. The
    ''' lock means concurrent first calls download only once.
    ''' </summary>
    Private Function GetPublicKey() As RSAParameters
        SyncLock KeyLock
            If HasCachedKey Then Return CachedKey
            Dim data As Byte()
            Using response = CType(CreateRequest(PublicKeyUrl, "GET", "application/x-pem-file, text/plain").GetResponse(), HttpWebResponse)
                Using stream = response.GetResponseStream()
                    data = ReadAll(stream)
                End Using
            End Using
            ' The hash covers the raw bytes before any parsing. Sha256Hex yields lowercase, hence
            ' the uppercasing before the comparison.
            If Not FixedEquals(Sha256Hex(data).ToUpperInvariant(), PublicKeyFingerprint) Then _
                Throw New CryptographicException("Empreinte de clé refusée.")
            ' The armour lines, CR, LF and spaces are stripped so that only the base64 body is
            ' decoded.
            CachedKey = ParseSpki(Convert.FromBase64String(Encoding.ASCII.GetString(data) _
                .Replace("-----BEGIN PUBLIC KEY-----", "").Replace("-----END PUBLIC KEY-----", "") _
                .Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")))
            HasCachedKey = True
            Return CachedKey
        End SyncLock
    End Function

    ''' <summary>
    ''' Walks the DER structure: outer SEQUENCE, algorithm SEQUENCE skipped by its length, BIT
    ''' STRING, inner SEQUENCE, then the modulus INTEGER and the exponent INTEGER. The object
    ''' initializer reads the modulus first.
    ''' </summary>
    Private Function ParseSpki(data As Byte()) As RSAParameters
        Dim p = 0
        Tag(data, p, &H30) : Length(data, p)
        Tag(data, p, &H30) : Dim idLength = Length(data, p) : p += idLength
        ' The first content byte of a BIT STRING is its count of unused bits, and it must be 0
        ' here.
        Tag(data, p, &H3) : Length(data, p) : If data(p) <> 0 Then Throw New CryptographicException("SPKI invalide.")
        p += 1
        Tag(data, p, &H30) : Length(data, p)
        Return New RSAParameters With {.Modulus = DerInteger(data, p), .Exponent = DerInteger(data, p)}
    End Function

    Private Sub Tag(data As Byte(), ByRef p As Integer, expected As Integer)
        ' Checks the byte at p against the expected tag and advances one position past it.
        If p >= data.Length OrElse data(p) <> expected Then Throw New CryptographicException("DER invalide.")
        p += 1
    End Sub

    Private Function Length(data As Byte(), ByRef p As Integer) As Integer
        Dim b As Integer = data(p)
        p += 1
        ' Short form: a byte below 0x80 is itself the length, from 0 to 127.
        If (b And &H80) = 0 Then Return b
        ' Long form: the low 7 bits give how many big-endian length bytes follow, with 1 to 4
        ' accepted. For example, 0x82 0x01 0x0F gives 2 bytes, so the value is 0x010F = 271, and p
        ' advances 3.
        Dim count = b And &H7F, value = 0
        If count < 1 OrElse count > 4 Then Throw New CryptographicException("DER invalide.")
        For i = 1 To count
            value = (value << 8) Or data(p)
            p += 1
        Next
        Return value
    End Function

    Private Function DerInteger(data As Byte(), ByRef p As Integer) As Byte()
        Tag(data, p, &H2)
        Dim size = Length(data, p)
        ' DER prefixes a 00 byte when the high bit is set, to keep the integer positive.
        ' RSAParameters wants unsigned bytes, so a 257-byte modulus becomes 256. Requiring size >
        ' 1 keeps a lone zero intact.
        If data(p) = 0 AndAlso size > 1 Then
            p += 1
            size -= 1
        End If
        Dim value = New Byte(size - 1) {}
        System.Buffer.BlockCopy(data, p, value, 0, size)
        p += size
        Return value
    End Function

    ''' <summary>
    ''' Every request gets the same 15-second connect and transfer limits.
    ''' </summary>
    Private Function CreateRequest(url As String, method As String, accept As String) As HttpWebRequest
        Dim httpRequest = CType(WebRequest.Create(url), HttpWebRequest)
        httpRequest.Method = method
        httpRequest.Accept = accept

        ' Le User-Agent identifie l'application Windows.
        httpRequest.UserAgent = InformationsApplication.UserAgent

        ' Timeout global applicable à la phase de connexion
        ' et au transfert de la requête/réponse
        httpRequest.Timeout = TimeoutMs

        ' Timeout spécifique au transfert de données
        httpRequest.ReadWriteTimeout = TimeoutMs

        ' Keep-alive is off, so each request opens its own connection.
        httpRequest.KeepAlive = False
        Return httpRequest
    End Function

    Private Function Serialize(value As Object, kind As Type) As Byte()
        Using stream As New MemoryStream()
            Call New DataContractJsonSerializer(kind).WriteObject(stream, value)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A JSON null gives Nothing, which is why the callers test for Nothing.
    ''' </summary>
    Private Function Deserialize(Of T)(raw As Byte()) As T
        Using stream As New MemoryStream(raw)
            Return DirectCast(New DataContractJsonSerializer(GetType(T)).ReadObject(stream), T)
        End Using
    End Function

    Private Function ReadAll(stream As Stream) As Byte()
        Using buffer As New MemoryStream()
            stream.CopyTo(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    Private Function Base64UrlDecode(value As String) As Byte()
        ' Converts base64url to standard base64 by swapping the two URL characters and restoring
        ' the padding.
        Dim base64 = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' For example, 22 characters give a remainder of 2, so "==" is added to make 24
        ' characters, which decode to 16 bytes. A remainder of 1 cannot come from valid input.
        Select Case base64.Length Mod 4
            Case 2 : base64 &= "=="
            Case 3 : base64 &= "="
            Case 1 : Throw New InvalidDataException("Base64url invalide.")
        End Select
        Return Convert.FromBase64String(base64)
    End Function

    Private Function Sha256Hex(raw As Byte()) As String
        ' Returns 64 lowercase hex characters.
        Using sha = SHA256.Create()
            Dim builder As New StringBuilder(64)
            For Each b In sha.ComputeHash(raw)
                builder.Append(b.ToString("x2"))
            Next
            Return builder.ToString()
        End Using
    End Function

    Private Function FixedEquals(a As String, b As String) As Boolean
        ' Null or unequal lengths return False at once. Otherwise every character is compared by
        ' OR-ing the XOR differences, so the loop runs the full length even after a mismatch.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
        Dim diff = 0
        For i = 0 To a.Length - 1
            diff = diff Or (AscW(a(i)) Xor AscW(b(i)))
        Next
        Return diff = 0
    End Function

    Private Function Mask(cle As String) As String
        Dim value = (If(cle, "")).Trim()
        ' Keys of four characters or fewer are fully starred. A 14-character key becomes 10 stars
        ' followed by its last 4 characters.
        If value.Length <= 4 Then Return New String("*"c, value.Length)
        Return New String("*"c, value.Length - 4) & value.Substring(value.Length - 4)
    End Function

    Private Function Failure(code As String, Optional detail As String = "") As ReponseLicenceApi
        Dim message = DecisionMessage(code)
        ' The detail is appended only for NETWORK_ERROR, and the test is case-sensitive; other
        ' codes show only their mapped message.
        If detail <> "" AndAlso code = "NETWORK_ERROR" Then message &= vbCrLf & detail
        Return New ReponseLicenceApi With {.Ok = False, .Code = code, .Message = message, .LicenseStatus = code}
    End Function

    Private Function DecisionMessage(code As String) As String
        ' Lowercasing lets uppercase local codes and lowercase server decisions reach the same
        ' cases. Codes with no case, such as INVALID_RESPONSE, are echoed, and an empty or null
        ' code gives the generic message.
        Select Case (If(code, "")).ToLowerInvariant()
            Case "activation_created" : Return "Licence activée sur ce poste."
            Case "activation_existing", "allowed" : Return "Licence valide sur ce poste."
            Case "activation_reactivated" : Return "Licence réactivée sur ce poste."
            Case "activation_deactivated", "activation_already_inactive" : Return "Licence désactivée sur ce poste."
            Case "activation_limit_reached" : Return "Le nombre maximal de postes autorisés est atteint."
            Case "license_not_found" : Return "Clé de licence inconnue."
            Case "license_expired" : Return "Cette licence a expiré."
            Case "license_suspended" : Return "Cette licence est suspendue."
            Case "license_revoked" : Return "Cette licence a été révoquée."
            Case "subject_mismatch", "license_subject_mismatch", "activation_context_mismatch", "context_mismatch" : Return "Cette licence appartient à un autre établissement."
            Case "installation_not_found", "installation_not_active" : Return "Ce poste n'est pas activé."
            Case "invalid_subject" : Return "Veuillez renseigner un SIRET valide."
            Case "invalid_signature" : Return "La signature de sécurité du serveur est invalide."
            Case "network_error" : Return "Impossible de joindre le serveur de licences RENRODOR."
            Case Else : Return If(code = "", "Réponse inconnue du serveur.", "Décision du serveur : " & code)
        End Select
    End Function
End Module
