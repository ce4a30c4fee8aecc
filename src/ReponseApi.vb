' Maps the licence server's JSON to .NET objects and back, binding each property to the JSON key
' named in its DataMember. RequeteLicence and its nested ContexteActivation form the body sent for
' a licence check. EnveloppeJws, EnteteJws and ChargeLicence describe a signed reply, while the
' Public Reponse types and ProblemeApi describe plain JSON replies. The types hold no logic;
' whichever data contract serializer reads them fills them.
Imports System.Runtime.Serialization

''' <summary>
''' Modèle DataContract de la réponse détaillée du contrôle de licence.
''' Les champs absents ou null sont désérialisés avec leurs valeurs par défaut .NET.
''' </summary>
<DataContract>
Public Class ReponseLicenceApi
    ' --- Statut global ---
    <DataMember(Name:="ok")> Public Property Ok As Boolean
    <DataMember(Name:="code")> Public Property Code As String
    <DataMember(Name:="message")> Public Property Message As String
    ' --- État de la licence ---
    <DataMember(Name:="license_status")> Public Property LicenseStatus As String
    ''' <summary>
    ''' If device_active is missing, the Boolean stays False, so a missing key reads the same as an
    ''' explicit false.
    ''' </summary>
    <DataMember(Name:="device_active")> Public Property DeviceActive As Boolean
    <DataMember(Name:="registered_installations")> Public Property RegisteredInstallations As Integer
    ''' <summary>
    ''' This is nullable, so an absent or null max_allowed_installations gives Nothing rather than
    ''' 0, and a caller can tell "not sent" apart from a limit of zero.
    ''' </summary>
    <DataMember(Name:="max_allowed_installations")> Public Property MaxAllowedInstallations As Integer?
    <DataMember(Name:="product_ref")> Public Property ProductRef As String
    <DataMember(Name:="company_name")> Public Property CompanyName As String
    <DataMember(Name:="first_name")> Public Property FirstName As String
    <DataMember(Name:="last_name")> Public Property LastName As String
    <DataMember(Name:="email")> Public Property Email As String
    ''' <summary>
    ''' Dates stay as raw strings and no format is checked when they are read, so the code that uses
    ''' them does any parsing and handles its failures.
    ''' </summary>
    <DataMember(Name:="date_created")> Public Property DateCreated As String
    <DataMember(Name:="date_renewed")> Public Property DateRenewed As String
    <DataMember(Name:="date_expiry")> Public Property DateExpiry As String
    <DataMember(Name:="server_date")> Public Property ServerDate As String
    <DataMember(Name:="masked_key")> Public Property MaskedKey As String
    ' --- Informations complémentaires ---
    <DataMember(Name:="siret")> Public Property Siret As String
End Class


''' <summary>
''' Réponse de santé du serveur de licences.
''' </summary>
<DataContract>
Public Class ReponseSanteApi3Dis
    <DataMember(Name:="ok")> Public Property Ok As Boolean
    <DataMember(Name:="plugin")> Public Property Plugin As String
    <DataMember(Name:="version")> Public Property Version As String
    Public Property SlmDetected As Boolean
    Public Property SlmSecretConfigured As Boolean
    Public Property SlmUrlConfigured As Boolean
    Public Property AlertEmailConfigured As Boolean
    Public Property ServerDate As String
    Public Property Message As String
End Class

''' <summary>
''' Réponse de version du serveur de licences.
''' </summary>
<DataContract>
Public Class ReponseVersionApi3Dis
    <DataMember(Name:="ok")> Public Property Ok As Boolean
    <DataMember(Name:="latest_version")> Public Property LatestVersion As String
    <DataMember(Name:="minimum_version")> Public Property MinimumVersion As String
    <DataMember(Name:="download_url")> Public Property DownloadUrl As String
    <DataMember(Name:="message")> Public Property Message As String
    <DataMember(Name:="server_date")> Public Property ServerDate As String
End Class

''' <summary>
''' Contexte concis d'activation envoyé dans la requête de licence.
''' </summary>
<DataContract>
Friend Class ContexteActivation
    ''' <summary>
    ''' Order fixes the key sequence inside activation_context the same way it does in the outer
    ''' request.
    ''' </summary>
    <DataMember(Name:="subject_type", Order:=1)> Public Property SubjectType As String
    <DataMember(Name:="subject_hash", Order:=2)> Public Property SubjectHash As String
    <DataMember(Name:="platform", Order:=3)> Public Property Platform As String
End Class

''' <summary>
''' Corps de requête stable envoyé pour le contrôle de licence.
''' </summary>
<DataContract>
Friend Class RequeteLicence
    ''' <summary>
    ''' Explicit Order values make the serializer write keys in this sequence, schema_version first
    ''' and activation_context last, instead of the default alphabetical order, so the same values
    ''' always give the same JSON text.
    ''' </summary>
    <DataMember(Name:="schema_version", Order:=1)> Public Property SchemaVersion As String
    <DataMember(Name:="request_id", Order:=2)> Public Property RequestId As String
    <DataMember(Name:="timestamp", Order:=3)> Public Property Timestamp As String
    <DataMember(Name:="product_id", Order:=4)> Public Property ProductId As String
    <DataMember(Name:="license_key", Order:=5)> Public Property LicenseKey As String
    <DataMember(Name:="installation_id", Order:=6)> Public Property InstallationId As String
    <DataMember(Name:="client_version", Order:=7)> Public Property ClientVersion As String
    ''' <summary>
    ''' This is written as a nested object under activation_context, and as null if left Nothing.
    ''' </summary>
    <DataMember(Name:="activation_context", Order:=8)> Public Property ActivationContext As ContexteActivation
End Class

''' <summary>
''' Enveloppe JSON Web Signature retournée par le serveur de licences.
''' </summary>
<DataContract>
Friend Class EnveloppeJws
    ''' <summary>
    ''' Protected is a Visual Basic keyword, so the property is called ProtectedHeader while the
    ''' JSON key stays protected.
    ''' </summary>
    <DataMember(Name:="protected")> Public Property ProtectedHeader As String
    <DataMember(Name:="payload")> Public Property Payload As String
    <DataMember(Name:="signature")> Public Property Signature As String
End Class

''' <summary>
''' Holds the JWS header parameters alg, kid and typ, the JSON carried base64url-encoded in the
''' protected field of EnveloppeJws.
''' </summary>
<DataContract>
Friend Class EnteteJws
    <DataMember(Name:="alg")> Public Property Alg As String
    <DataMember(Name:="kid")> Public Property Kid As String
    <DataMember(Name:="typ")> Public Property Typ As String
End Class

''' <summary>
''' Charge utile interne signée du contrôle de licence.
''' </summary>
<DataContract>
Friend Class ChargeLicence
    ''' <summary>
    ''' These use the same keys as RequeteLicence, with server_time in place of the request's
    ''' timestamp.
    ''' </summary>
    <DataMember(Name:="schema_version")> Public Property SchemaVersion As String
    <DataMember(Name:="request_id")> Public Property RequestId As String
    <DataMember(Name:="server_time")> Public Property ServerTime As String
    <DataMember(Name:="product_id")> Public Property ProductId As String
    <DataMember(Name:="decision")> Public Property Decision As String
    <DataMember(Name:="allowed")> Public Property Allowed As Boolean
    <DataMember(Name:="plan_code")> Public Property PlanCode As String
    <DataMember(Name:="expires_at")> Public Property ExpiresAt As String
    <DataMember(Name:="activation_count")> Public Property ActivationCount As Integer
    ''' <summary>
    ''' activation_limit may be Nothing, and unlimited is a separate flag that this class does not
    ''' link to it.
    ''' </summary>
    <DataMember(Name:="activation_limit")> Public Property ActivationLimit As Integer?
    <DataMember(Name:="unlimited")> Public Property Unlimited As Boolean
End Class

''' <summary>
''' Only code is mapped, so any other keys in an error body are ignored, and code is Nothing when it
''' is absent.
''' </summary>
<DataContract>
Friend Class ProblemeApi
    <DataMember(Name:="code")> Public Property Code As String
End Class
