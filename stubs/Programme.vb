' Démarre les serveurs de remplacement : en programme (Sub Main, pour la commande de démarrage)
' ou depuis les tests (Remplacants.Demarrer sur des ports libres).

''' <summary>Les trois serveurs de remplacement démarrés ensemble, et les adresses à donner au programme.</summary>
Public NotInheritable Class Remplacants
    Implements IDisposable

    Public ReadOnly Licences As New ServeurLicences()
    Public ReadOnly AlerteSiret As ServeurAlerteSiret
    Public ReadOnly BaseAdresse As New BaseAdresse()

    Private Sub New(fichierAlertes As String)
        AlerteSiret = New ServeurAlerteSiret(fichierAlertes)
    End Sub

    ''' <summary>Valeur de RENRODOR_SERVEUR_LICENCES.</summary>
    Public ReadOnly Property AdresseLicences As String
        Get
            Return Licences.AdresseRacine
        End Get
    End Property

    ''' <summary>Valeur de RENRODOR_SERVEUR_ALERTE_SIRET.</summary>
    Public ReadOnly Property AdresseAlerteSiret As String
        Get
            Return AlerteSiret.AdresseRacine & "alert-siret"
        End Get
    End Property

    ''' <summary>Valeur de RENRODOR_BASE_ADRESSE.</summary>
    Public ReadOnly Property AdresseBaseAdresse As String
        Get
            Return BaseAdresse.AdresseRacine & "geocodage/search"
        End Get
    End Property

    ''' <summary>
    ''' Démarre les trois serveurs sur 127.0.0.1 ; un port à 0 (par défaut) est choisi libre.
    ''' </summary>
    Public Shared Function Demarrer(Optional portLicences As Integer = 0, Optional portAlerteSiret As Integer = 0,
                                    Optional portBaseAdresse As Integer = 0, Optional fichierAlertes As String = "") As Remplacants
        Dim serveurs As New Remplacants(fichierAlertes)
        serveurs.Licences.Demarrer(portLicences)
        serveurs.AlerteSiret.Demarrer(portAlerteSiret)
        serveurs.BaseAdresse.Demarrer(portBaseAdresse)
        Return serveurs
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Licences.Dispose()
        AlerteSiret.Dispose()
        BaseAdresse.Dispose()
    End Sub
End Class

Public Module Programme

    ''' <summary>
    ''' Arguments : [port licences] [port alerte SIRET] [port base adresse] [fichier des alertes],
    ''' par défaut 8771 8772 8773 et aucun fichier. Tourne jusqu'à l'arrêt du processus.
    ''' </summary>
    Public Sub Main(args As String())
        Dim port = Function(i As Integer, defaut As Integer) If(args.Length > i, Integer.Parse(args(i)), defaut)
        Dim serveurs = Remplacants.Demarrer(port(0, 8771), port(1, 8772), port(2, 8773), If(args.Length > 3, args(3), ""))
        Console.WriteLine("Serveur de licences (refuse toujours)   : RENRODOR_SERVEUR_LICENCES=" & serveurs.AdresseLicences)
        Console.WriteLine("Serveur d'alerte SIRET                  : RENRODOR_SERVEUR_ALERTE_SIRET=" & serveurs.AdresseAlerteSiret)
        Console.WriteLine("Base adresse (géocodage)                : RENRODOR_BASE_ADRESSE=" & serveurs.AdresseBaseAdresse)
        If args.Length > 3 Then Console.WriteLine("Alertes SIRET reçues ajoutées à         : " & args(3))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
