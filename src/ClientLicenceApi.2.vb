Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text

''' <summary>
''' Appelle l’API licence RENRODOR.
''' </summary>
Public Module ClientLicenceApi
    ''' <summary>
    ''' Every call trims the trailing slash before appending its endpoint, so the address works
    ''' with or without one.
    ''' </summary>
    Private Const BaseApiUrl As String = "https://www.licences-editeur.example/wp-json/generateur-xml-edof/v1/"
    ''' <summary>
    ''' Used for the licence POSTs only; the version and health checks use a shorter fixed 7000
    ''' ms.
    ''' </summary>
    Private Const DelaiReseauMs As Integer = 15000

    ''' <summary>
    ''' Demande au serveur les informations de version disponibles.
    ''' </summary>
    Public Function ObtenirInformationsVersion() As ReponseVersionApi3Dis
        ' Never throws. Any failure, including a non-2xx status that GetResponse raises as a
        ' WebException, is logged and returned as Ok = False with the exception message.
        Try
            Dim requete As HttpWebRequest = DirectCast(WebRequest.Create(BaseApiUrl.TrimEnd("/"c) & "/version"), HttpWebRequest)
            requete.Method = "GET"
            requete.Accept = "application/json"
            requete.UserAgent = InformationsApplication.UserAgent
            ' Timeout bounds the wait for the response and ReadWriteTimeout each read of the
            ' body; both are 7 s here, against 15 s for licence calls.
            requete.Timeout = 7000
            requete.ReadWriteTimeout = 7000
            ' The connection is closed after each call instead of being reused.
            requete.KeepAlive = False

            Using reponseHttp As HttpWebResponse = DirectCast(requete.GetResponse(), HttpWebResponse)
                Using fluxReponse As IO.Stream = reponseHttp.GetResponseStream()
                    ' Malformed JSON throws into the Catch below; a result that is not a
                    ' ReponseVersionApi3Dis becomes Ok = False.
                    Dim reponse As Object = New DataContractJsonSerializer(GetType(ReponseVersionApi3Dis)).ReadObject(fluxReponse)
                    Dim reponseTyped As ReponseVersionApi3Dis = TryCast(reponse, ReponseVersionApi3Dis)
                    If reponseTyped Is Nothing Then
                        Return New ReponseVersionApi3Dis() With {
                            .Ok = False,
                            .Message = "Réponse de version vide ou invalide."
                        }
                    End If
                    Return reponseTyped
                End Using
            End Using
        Catch ex As Exception
            JournalTechnique.EnregistrerException("Vérification des mises à jour", ex)
            Return New ReponseVersionApi3Dis() With {
                .Ok = False,
                .Message = "Impossible de vérifier la version disponible : " & ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Contrôle l'accessibilité de l'API RENRODOR.
    ''' </summary>
    Public Function TesterSanteApi() As ReponseSanteApi3Dis
        Try
            Dim requete As HttpWebRequest = DirectCast(WebRequest.Create(BaseApiUrl.TrimEnd("/"c) & "/health"), HttpWebRequest)
            requete.Method = "GET"
            requete.Accept = "application/json"
            requete.UserAgent = InformationsApplication.UserAgent
            requete.Timeout = 7000
            requete.ReadWriteTimeout = 7000
            requete.KeepAlive = False

            Using reponseHttp As HttpWebResponse = DirectCast(requete.GetResponse(), HttpWebResponse)
                Using fluxReponse As IO.Stream = reponseHttp.GetResponseStream()
                    Dim reponse As Object = New DataContractJsonSerializer(GetType(ReponseSanteApi3Dis)).ReadObject(fluxReponse)
                    Dim reponseTyped As ReponseSanteApi3Dis = TryCast(reponse, ReponseSanteApi3Dis)
                    If reponseTyped Is Nothing Then
                        Return New ReponseSanteApi3Dis() With {
                            .Ok = False,
                            .Message = "Réponse vide ou invalide du serveur RENRODOR."
                        }
                    End If
                    Return reponseTyped
                End Using
            End Using
        Catch ex As Exception
            ' Logged like the version check, whereas the licence calls below return their
            ' errors without logging.
            JournalTechnique.EnregistrerException("Test API RENRODOR", ex)
            Return New ReponseSanteApi3Dis() With {
                .Ok = False,
                .Message = "Impossible de joindre l'API RENRODOR : " & ex.Message
            }
        End Try
    End Function

    Public Function ActiverLicence(cleLicence As String, identifiantInstallation As String) As ReponseLicenceApi
        Return EnvoyerRequete("activate", cleLicence, identifiantInstallation)
    End Function

    Public Function VerifierLicence(cleLicence As String, identifiantInstallation As String) As ReponseLicenceApi
        Return EnvoyerRequete("check", cleLicence, identifiantInstallation)
    End Function

    Public Function DesactiverLicence(cleLicence As String, identifiantInstallation As String) As ReponseLicenceApi
        Return EnvoyerRequete("deactivate", cleLicence, identifiantInstallation)
    End Function

    ''' <summary>
    ''' Nothing counts as technical. Code is compared without regard to case, and a missing Code
    ''' is read as empty, so it returns False.
    ''' </summary>
    Public Function EstErreurTechnique(reponse As ReponseLicenceApi) As Boolean
        If reponse Is Nothing Then
            Return True
        End If

        Select Case (If(reponse.Code, "")).ToUpperInvariant()
            ' The first three codes are set by this module itself; the SLM_ codes are set
            ' nowhere here, so they can only arrive in a server body. Any other code, such as
            ' a refusal of the key, is not technical.
            Case "NETWORK_ERROR", "HTTP_ERROR", "INVALID_RESPONSE", "SLM_UNREACHABLE",
                 "SLM_INVALID_RESPONSE", "SLM_SECRET_MISSING", "SLM_URL_MISSING"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Never throws. The result is the server's own body when one can be read, HTTP_ERROR for a
    ''' non-2xx body without a code, NETWORK_ERROR when no readable body arrives, and
    ''' INVALID_RESPONSE for anything else.
    ''' </summary>
    Private Function EnvoyerRequete(action As String, cleLicence As String, identifiantInstallation As String) As ReponseLicenceApi
        Try
            Dim adresse As String = BaseApiUrl.TrimEnd("/"c) & "/" & action
            ' Both values are trimmed and percent-encoded, so " AB C&D " becomes
            ' license_key=AB%20C%26D and an ampersand cannot open a new field. A Nothing
            ' argument throws here and ends as INVALID_RESPONSE.
            Dim donnees As String =
                "license_key=" & Uri.EscapeDataString(cleLicence.Trim()) &
                "&installation_id=" & Uri.EscapeDataString(identifiantInstallation.Trim())
            ' ContentLength must be the byte count, not the character count: "é" is one
            ' character but two UTF-8 bytes.
            Dim octetsDonnees As Byte() = Encoding.UTF8.GetBytes(donnees)

            Dim requete As HttpWebRequest = DirectCast(WebRequest.Create(adresse), HttpWebRequest)
            requete.Method = "POST"
            requete.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
            requete.Accept = "application/json"
            requete.UserAgent = InformationsApplication.UserAgent
            requete.Timeout = DelaiReseauMs
            requete.ReadWriteTimeout = DelaiReseauMs
            ' Must be set before GetRequestStream and equal the number of bytes written.
            requete.ContentLength = octetsDonnees.Length
            requete.KeepAlive = False

            ' The request stream is closed before GetResponse so the body is complete when the
            ' response is requested.
            Using fluxEnvoi As IO.Stream = requete.GetRequestStream()
                fluxEnvoi.Write(octetsDonnees, 0, octetsDonnees.Length)
            End Using

            Using reponseHttp As HttpWebResponse = DirectCast(requete.GetResponse(), HttpWebResponse)
                Using fluxReponse As IO.Stream = reponseHttp.GetResponseStream()
                    Return LireJson(fluxReponse)
                End Using
            End Using
        Catch ex As WebException
            ' HttpWebRequest throws on a non-2xx status but still exposes the response, so the
            ' server's JSON body is read to keep its code and message.
            If ex.Response IsNot Nothing Then
                Try
                    Using reponseHttp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                        Using fluxReponse As IO.Stream = reponseHttp.GetResponseStream()
                            Dim reponse As ReponseLicenceApi = LireJson(fluxReponse)
                            If reponse IsNot Nothing Then
                                ' An error body without a code is marked HTTP_ERROR so
                                ' EstErreurTechnique treats it as technical.
                                If String.IsNullOrWhiteSpace(reponse.Code) Then
                                    reponse.Code = "HTTP_ERROR"
                                End If
                                Return reponse
                            End If
                        End Using
                    End Using
                Catch
                End Try
            End If

            ' Reached when no response arrived, or when the error body could not be read or
            ' parsed, since the empty Catch above swallows that failure.
            Return New ReponseLicenceApi() With {
                .Ok = False,
                .Code = "NETWORK_ERROR",
                .Message = "Impossible de joindre le serveur de licences RENRODOR." & vbCrLf & ex.Message
            }
        Catch ex As Exception
            ' Covers a 2xx body that is not valid JSON for ReponseLicenceApi, or any failure
            ' while building or sending the request.
            Return New ReponseLicenceApi() With {
                .Ok = False,
                .Code = "INVALID_RESPONSE",
                .Message = "La réponse du serveur de licences n'a pas pu être traitée." & vbCrLf & ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Malformed JSON throws from ReadObject; the caller's Catch blocks turn that into an error
    ''' code.
    ''' </summary>
    Private Function LireJson(flux As IO.Stream) As ReponseLicenceApi
        If flux Is Nothing Then
            Return New ReponseLicenceApi() With {
                .Ok = False,
                .Code = "INVALID_RESPONSE",
                .Message = "Le serveur a retourné une réponse vide."
            }
        End If

        ' Unknown JSON members are ignored and absent ones keep their defaults: ok becomes
        ' False, counts become 0, and max_allowed_installations stays Nothing rather than 0.
        Dim reponse As Object = New DataContractJsonSerializer(GetType(ReponseLicenceApi)).ReadObject(flux)
        Dim resultat As ReponseLicenceApi = TryCast(reponse, ReponseLicenceApi)
        If resultat Is Nothing Then
            Return New ReponseLicenceApi() With {
                .Ok = False,
                .Code = "INVALID_RESPONSE",
                .Message = "Réponse JSON du serveur invalide."
            }
        End If

        Return resultat
    End Function
End Module

''' <summary>
''' Santé de l'API RENRODOR et activation SLM.
''' </summary>
<DataContract()>
Public Class ReponseSanteApi3Dis
    <DataMember(Name:="ok")>
    Public Property Ok As Boolean

    <DataMember(Name:="plugin")>
    Public Property Plugin As String

    <DataMember(Name:="version")>
    Public Property Version As String

    <DataMember(Name:="slm_detected")>
    Public Property SlmDetected As Boolean

    <DataMember(Name:="slm_secret_configured")>
    Public Property SlmSecretConfigured As Boolean

    <DataMember(Name:="slm_url_configured")>
    Public Property SlmUrlConfigured As Boolean

    <DataMember(Name:="alert_email_configured")>
    Public Property AlertEmailConfigured As Boolean

    <DataMember(Name:="server_date")>
    Public Property ServerDate As String

    ''' <summary>
    ''' Not a DataMember, so a message in the health JSON is never read; it is filled only by
    ''' the client's own failure results.
    ''' </summary>
    Public Property Message As String
End Class

''' <summary>
''' Informations de version diffusées par l’API.
''' </summary>
<DataContract()>
Public Class ReponseVersionApi3Dis
    <DataMember(Name:="ok")>
    Public Property Ok As Boolean

    <DataMember(Name:="latest_version")>
    Public Property LatestVersion As String

    <DataMember(Name:="minimum_version")>
    Public Property MinimumVersion As String

    <DataMember(Name:="download_url")>
    Public Property DownloadUrl As String

    <DataMember(Name:="message")>
    Public Property Message As String

    <DataMember(Name:="server_date")>
    Public Property ServerDate As String
End Class

''' <summary>
''' Réponse JSON que renvoie le site WordPress aux requêtes
''' d’activation, de vérification ou de désactivation d’une licence.
''' </summary>
<DataContract()>
Public Class ReponseLicenceApi
    ''' <summary>
    ''' Indique si l’API a fonctionné sans erreur technique.
    ''' Ce champ ne dit pas forcément que la licence est active.
    ''' </summary>
    <DataMember(Name:="ok")>
    Public Property Ok As Boolean

    ''' <summary>
    ''' Code technique renvoyé par l’API.
    ''' Il permet de traiter les erreurs prévues de façon stable.
    ''' </summary>
    <DataMember(Name:="code")>
    Public Property Code As String

    ''' <summary>
    ''' Message explicatif à afficher à l’utilisateur.
    ''' </summary>
    <DataMember(Name:="message")>
    Public Property Message As String

    ''' <summary>
    ''' État de la licence sur le serveur, par exemple active, expired ou revoked.
    ''' </summary>
    <DataMember(Name:="license_status")>
    Public Property LicenseStatus As String

    ''' <summary>
    ''' Indique si cette installation est reconnue par le serveur de licences.
    ''' </summary>
    <DataMember(Name:="device_active")>
    Public Property DeviceActive As Boolean

    ''' <summary>
    ''' Nombre d’installations déjà associées à la licence côté serveur.
    ''' </summary>
    <DataMember(Name:="registered_installations")>
    Public Property RegisteredInstallations As Integer

    ''' <summary>
    ''' Nombre maximal d’installations autorisées.
    ''' La valeur peut être absente si aucune limite n’est renvoyée.
    ''' </summary>
    <DataMember(Name:="max_allowed_installations")>
    Public Property MaxAllowedInstallations As Integer?

    ''' <summary>
    ''' Référence du produit renvoyée par le serveur de licences, lorsqu’elle est disponible.
    ''' </summary>
    <DataMember(Name:="product_ref")>
    Public Property ProductRef As String

    ''' <summary>
    ''' Structure associée à la licence. Cette information reste facultative.
    ''' </summary>
    <DataMember(Name:="company_name")>
    Public Property CompanyName As String

    ''' <summary>
    ''' Prénom du bénéficiaire, si transmis par le serveur.
    ''' </summary>
    <DataMember(Name:="first_name")>
    Public Property FirstName As String

    ''' <summary>
    ''' Nom du bénéficiaire, si transmis par le serveur.
    ''' </summary>
    <DataMember(Name:="last_name")>
    Public Property LastName As String

    ''' <summary>
    ''' Courriel du bénéficiaire, si transmis par le serveur.
    ''' </summary>
    <DataMember(Name:="email")>
    Public Property Email As String

    ''' <summary>
    ''' Date de création ou de première activation renvoyée par le serveur.
    ''' </summary>
    <DataMember(Name:="date_created")>
    Public Property DateCreated As String

    ''' <summary>
    ''' Date de renouvellement renvoyée par le serveur.
    ''' Elle peut différer de la date de création.
    ''' </summary>
    <DataMember(Name:="date_renewed")>
    Public Property DateRenewed As String

    ''' <summary>
    ''' Date de fin de validité renvoyée par le serveur, lorsqu’elle existe.
    ''' </summary>
    <DataMember(Name:="date_expiry")>
    Public Property DateExpiry As String

    ''' <summary>
    ''' Date du serveur au moment de la réponse.
    ''' </summary>
    <DataMember(Name:="server_date")>
    Public Property ServerDate As String

    ''' <summary>
    ''' Version masquée de la clé, pouvant servir au support sans exposer la clé complète.
    ''' </summary>
    <DataMember(Name:="masked_key")>
    Public Property MaskedKey As String

    ''' <summary>
    ''' SIRET enregistré avec la licence, lorsqu’il est renvoyé par le serveur.
    ''' </summary>
    <DataMember(Name:="siret")>
    Public Property Siret As String
End Class
