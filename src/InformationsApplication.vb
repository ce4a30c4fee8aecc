''' <summary>
''' Supplies the running program's version, a user agent built from it, server addresses that an
''' environment variable can override, and comparisons of the local version against a given one.
''' Both comparisons parse the versions with System.Version and return False when either side fails
''' to parse.
''' </summary>
Public Module InformationsApplication

    Public ReadOnly Property VersionCourante As String
        Get
            Try
                Dim versionProduit = Application.ProductVersion
                If Not String.IsNullOrWhiteSpace(versionProduit) Then Return versionProduit.Trim()
            Catch
            End Try

            Try
                Dim versionAssembly = Reflection.Assembly.GetExecutingAssembly().GetName().Version
                If versionAssembly IsNot Nothing Then Return versionAssembly.ToString()
            Catch
            End Try

            Return "0.0.0.0"
        End Get
    End Property

    ''' <summary>
    ''' Adresse d'un serveur externe : la variable d'environnement nommée la remplace lorsqu'elle est
    ''' renseignée, sinon l'adresse écrite dans le code s'applique.
    ''' </summary>
    Public Function AdresseServeur(nomVariable As String, adresseParDefaut As String) As String
        Dim valeur = Environment.GetEnvironmentVariable(nomVariable)
        Return If(String.IsNullOrWhiteSpace(valeur), adresseParDefaut, valeur.Trim())
    End Function

    Public ReadOnly Property UserAgent As String
        Get
            Return "Generateur_XML_EDOF_RENRODOR/" & VersionCourante
        End Get
    End Property

    Public Function VersionPlusRecenteDisponible(versionDisponible As String) As Boolean
        Dim versionLocaleObjet As Version = Nothing
        Dim versionDisponibleObjet As Version = Nothing

        If Not Version.TryParse(VersionCourante, versionLocaleObjet) Then Return False
        If Not Version.TryParse((If(versionDisponible, "")).Trim(), versionDisponibleObjet) Then Return False

        ' True only when the given version is strictly newer; for example 1.3 against a local
        ' 1.2.5 returns True.
        Return versionDisponibleObjet.CompareTo(versionLocaleObjet) > 0
    End Function

    Public Function VersionMinimaleNonRespectee(versionMinimale As String) As Boolean
        Dim versionLocaleObjet As Version = Nothing
        Dim versionMinimaleObjet As Version = Nothing

        If Not Version.TryParse(VersionCourante, versionLocaleObjet) Then Return False
        If Not Version.TryParse((If(versionMinimale, "")).Trim(), versionMinimaleObjet) Then Return False

        ' True only when the local version is strictly below the minimum; equal versions pass.
        Return versionLocaleObjet.CompareTo(versionMinimaleObjet) < 0
    End Function

End Module
