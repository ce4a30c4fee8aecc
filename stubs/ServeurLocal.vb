' Socle commun des serveurs de remplacement : ne remplace aucun serveur à lui seul. Il écoute en
' HTTP sur 127.0.0.1 (HttpListener) et confie chaque requête reçue au serveur qui en hérite.

Public MustInherit Class ServeurLocal
    Implements IDisposable

    Private ReadOnly ecouteur As New HttpListener()
    Private portEcoute As Integer

    ''' <summary>Adresse racine du serveur, terminée par « / » (ex : http://127.0.0.1:8771/).</summary>
    Public ReadOnly Property AdresseRacine As String
        Get
            Return "http://127.0.0.1:" & portEcoute & "/"
        End Get
    End Property

    ''' <summary>
    ''' Démarre l'écoute sur le port donné ; le port 0 en choisit un libre.
    ''' </summary>
    Public Sub Demarrer(Optional port As Integer = 0)
        portEcoute = If(port = 0, PortLibre(), port)
        ecouteur.Prefixes.Add(AdresseRacine)
        ecouteur.Start()
        Dim boucle As New Threading.Thread(AddressOf Ecouter) With {.IsBackground = True}
        boucle.Start()
    End Sub

    Public Shared Function PortLibre() As Integer
        Dim essai As New Sockets.TcpListener(IPAddress.Loopback, 0)
        essai.Start()
        Dim port = CType(essai.LocalEndpoint, IPEndPoint).Port
        essai.Stop()
        Return port
    End Function

    Private Sub Ecouter()
        While ecouteur.IsListening
            Dim contexte As HttpListenerContext
            Try
                contexte = ecouteur.GetContext()
            Catch
                ' L'écouteur a été arrêté.
                Return
            End Try
            Try
                Traiter(contexte.Request, contexte.Response)
            Catch ex As Exception
                Try
                    Repondre(contexte.Response, 500, "application/json", New JObject From {{"code", "internal_error"}, {"message", ex.Message}})
                Catch
                End Try
            End Try
        End While
    End Sub

    ''' <summary>Répond à une requête ; chaque serveur de remplacement écrit la sienne.</summary>
    Protected MustOverride Sub Traiter(requete As HttpListenerRequest, reponse As HttpListenerResponse)

    ''' <summary>Chemin de la requête sans la barre finale (ex : /geocodage/search).</summary>
    Protected Shared Function Chemin(requete As HttpListenerRequest) As String
        Return requete.Url.AbsolutePath.TrimEnd("/"c)
    End Function

    Protected Shared Function LireCorps(requete As HttpListenerRequest) As String
        Using lecteur As New StreamReader(requete.InputStream, Encoding.UTF8)
            Return lecteur.ReadToEnd()
        End Using
    End Function

    Protected Shared Sub Repondre(reponse As HttpListenerResponse, statut As Integer, typeContenu As String, corps As JToken)
        Dim octets = Encoding.UTF8.GetBytes(corps.ToString(Newtonsoft.Json.Formatting.None))
        reponse.StatusCode = statut
        reponse.ContentType = typeContenu & "; charset=utf-8"
        reponse.ContentLength64 = octets.Length
        reponse.OutputStream.Write(octets, 0, octets.Length)
        reponse.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If ecouteur.IsListening Then ecouteur.Stop()
        ecouteur.Close()
    End Sub
End Class
