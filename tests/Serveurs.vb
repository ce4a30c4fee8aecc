''' <summary>
''' Serveurs de remplacement (stubs/) partagés par tous les tests : démarrés une seule fois sur des
''' ports libres de 127.0.0.1, avec les trois variables d'environnement qui y conduisent le programme.
''' Les modules et formulaires lisent ces variables à leur premier usage : chaque classe de test
''' appelle donc Serveurs.Demarrer() au début de son constructeur.
''' </summary>
Public Module Serveurs

    Private serveursDemarres As Stubs.Remplacants

    Public Sub Demarrer()
        SyncLock GetType(Serveurs)
            If serveursDemarres IsNot Nothing Then Return
            serveursDemarres = Stubs.Remplacants.Demarrer()
            Environment.SetEnvironmentVariable("RENRODOR_SERVEUR_LICENCES", serveursDemarres.AdresseLicences)
            Environment.SetEnvironmentVariable("RENRODOR_SERVEUR_ALERTE_SIRET", serveursDemarres.AdresseAlerteSiret)
            Environment.SetEnvironmentVariable("RENRODOR_BASE_ADRESSE", serveursDemarres.AdresseBaseAdresse)
        End SyncLock
    End Sub

    ''' <summary>Les serveurs démarrés (alertes SIRET reçues : Remplacants.AlerteSiret.Alertes).</summary>
    Public ReadOnly Property Remplacants As Stubs.Remplacants
        Get
            Demarrer()
            Return serveursDemarres
        End Get
    End Property

End Module
