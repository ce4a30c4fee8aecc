''' <summary>
''' Licence state record; instants are kept in UTC and converted to local time only through the
''' read-only properties.
''' </summary>
Public Class EtatLicenceLocale
    'Description : Exprime dans un langage métier le statut de la licence locale.
    Public Property Statut As StatutLicenceLocale

    'Description : Enregistre l'instant UTC utilisé comme début de période.
    Public Property DateDebutUtc As DateTime

    'Description : Enregistre l'instant UTC utilisé comme expiration de la licence.
    Public Property DateExpirationUtc As DateTime

    'Description : Mémorise le dernier instant UTC d'exécution observé.
    Public Property DerniereExecutionUtc As DateTime

    'Description : Identifie l'installation à laquelle appartient la licence.
    Public Property IdentifiantInstallation As String

    'Description : Fournit le nombre de jours restants.
    Public Property JoursRestants As Integer

    'Description : Centralise le message destiné à l'utilisateur.
    Public Property Message As String

    'Description : Conserve la clé de licence.
    Public Property CleLicence As String

    'Description : Stocke la clé sous forme masquée.
    Public Property CleMasquee As String

    'Description : Conserve le statut brut renvoyé par le serveur.
    Public Property StatutServeur As String

    'Description : Stocke la référence produit.
    Public Property ProductRef As String

    'Description : Conserve le libellé de la formule.
    Public Property Formule As String

    'Description : Conserve le nom du titulaire.
    Public Property Titulaire As String

    'Description : Conserve le SIRET associé à la licence.
    Public Property Siret As String

    'Description : Conserve l'email du titulaire.
    Public Property Email As String

    'Description : Donne la date de début dans le fuseau horaire local de l'utilisateur.
    Public ReadOnly Property DateDebutLocale As DateTime
        Get
            ' ToLocalTime treats an Unspecified kind as UTC and leaves a Local one unchanged; for
            ' example, 10:00 UTC reads as 12:00 in a UTC+2 zone.
            Return Me.DateDebutUtc.ToLocalTime()
        End Get
    End Property

    'Description : Donne la date d'expiration dans le fuseau horaire local de l'utilisateur.
    Public ReadOnly Property DateExpirationLocale As DateTime
        Get
            ' Same conversion as DateDebutLocale, with no special case for Date.MinValue.
            Return Me.DateExpirationUtc.ToLocalTime()
        End Get
    End Property
End Class

''' <summary>
''' Terms-acceptance record; a DateAcceptationUtc equal to Date.MinValue is treated as having no
''' acceptance date.
''' </summary>
Public Class EtatAcceptationConditions
    'Description : Indique si les conditions ont été acceptées.
    Public Property Acceptee As Boolean

    'Description : Mémorise la version des Conditions Générales d'Utilisation acceptée.
    Public Property VersionCgu As String

    'Description : Mémorise la version de la politique de confidentialité présentée avec ces conditions.
    Public Property VersionConfidentialite As String

    'Description : Mémorise l'instant UTC auquel les conditions ont été acceptées.
    Public Property DateAcceptationUtc As DateTime

    'Description : Porte un message lisible pour l'utilisateur.
    Public Property Message As String

    'Description : Expose l'instant d'acceptation dans le fuseau horaire utilisé par l'utilisateur.
    Public ReadOnly Property DateAcceptationLocale As DateTime
        Get
            ' MinValue is returned unchanged so callers can keep testing for it, since converting
            ' it in a zone east of UTC would shift it by the offset.
            If Me.DateAcceptationUtc = Date.MinValue Then
                Return Date.MinValue
            Else
                Return Me.DateAcceptationUtc.ToLocalTime()
            End If
        End Get
    End Property
End Class
