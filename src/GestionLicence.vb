' Keeps per-user licensing state on disk in four files under the local application data folder: a
' 15-day trial, an annual licence validated by a server, a SIRET number, and acceptance of the
' terms. Each file holds key=value lines encrypted with DPAPI for the current Windows user, using
' a separate entropy array per file. ObtenirEtatLicence uses the annual file when it exists and
' otherwise falls back to the trial, creating the trial on first call. The trial and annual checks
' both reject a clock set more than six hours before the last recorded run; otherwise they record
' the current time as the last run and rewrite the file. The private Lire* helpers throw on a
' missing field, an unknown version or a bad date, and the public readers report those failures as
' an invalid state or an empty value.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization

Public Module GestionLicence

    ''' <summary>
    ''' Only reported as the remaining days of a freshly created trial; creation and validation use
    ''' the literal 15, so changing this constant alone does not change the trial length.
    ''' </summary>
    Public Const DureeEssaiJours As Integer = 15
    ''' <summary>
    ''' Compared by exact ordinal equality in ConditionsAccepteesPourVersionCourante, so changing
    ''' either version string makes stored acceptances count as not accepted until the user accepts
    ''' again.
    ''' </summary>
    Public Const VersionCguCourante As String = "0.2-PROJET"
    Public Const VersionConfidentialiteCourante As String = "0.2-PROJET"
    Public Const UrlAchat As String = "https://www.renrodor-formation.fr/convertisseur-xml/"

    ''' <summary>
    ''' Each format version is written as the first key and compared on read; a stored value that
    ''' differs makes the reader treat the file as unknown.
    ''' </summary>
    Private Const VersionFichierEssai As String = "1"
    Private Const VersionFichierAnnuel As String = "1"
    Private Const VersionFichierSiret As String = "1"
    Private Const VersionFichierConditions As String = "1"
    ''' <summary>
    ''' Combined under LocalApplicationData, so all four files share one per-user folder.
    ''' </summary>
    Private Const NomDossierEditeur As String = "RENRODOR Formation"
    Private Const NomDossierProduit As String = "Generateur XML EDOF"
    Private Const NomFichierEssai As String = "licence.dat"
    Private Const NomFichierAnnuel As String = "licence_annuelle.dat"
    Private Const NomFichierSiret As String = "siret.dat"
    Private Const NomFichierConditions As String = "conditions.dat"

    ''' <summary>
    ''' Extra entropy passed to DPAPI: data protected with one array cannot be unprotected with
    ''' another, so changing a value makes the existing file of that kind unreadable.
    ''' </summary>
    Private ReadOnly EntropieEssai As Byte() = Encoding.UTF8.GetBytes("RENRODOR-GenerateurXML-EDOF-Trial-v1")
    Private ReadOnly EntropieAnnuelle As Byte() = Encoding.UTF8.GetBytes("RENRODOR-GenerateurXML-EDOF-Annual-v1")
    Private ReadOnly EntropieSiret As Byte() = Encoding.UTF8.GetBytes("RENRODOR-GenerateurXML-EDOF-SIRET-v1")
    Private ReadOnly EntropieConditions As Byte() = Encoding.UTF8.GetBytes("RENRODOR-GenerateurXML-EDOF-Conditions-v1")

    ''' <summary>
    ''' True only when a stored acceptance exists, carries the accepted flag and names exactly the
    ''' current CGU and privacy versions.
    ''' </summary>
    Public Function ConditionsAccepteesPourVersionCourante() As Boolean
        Dim etat = ObtenirEtatAcceptationConditions()
        Return etat IsNot Nothing AndAlso etat.Acceptee AndAlso
               String.Equals(etat.VersionCgu, VersionCguCourante, StringComparison.Ordinal) AndAlso
               String.Equals(etat.VersionConfidentialite, VersionConfidentialiteCourante, StringComparison.Ordinal)
    End Function

    Public Sub EnregistrerAcceptationConditions()
        ' The state object only supplies the text written below and is not returned; the
        ' acceptance is timestamped with the current UTC time.
        Dim etat = New EtatAcceptationConditions With {
            .Acceptee = True,
            .VersionCgu = VersionCguCourante,
            .VersionConfidentialite = VersionConfidentialiteCourante,
            .DateAcceptationUtc = DateTime.UtcNow,
            .Message = "Conditions acceptées."
        }

        ' Versions are Base64-encoded so that an '=' or a line break inside them cannot break the
        ' key=value parsing; the date is stored as raw ticks.
        Dim contenuBrut = "version_fichier=" & VersionFichierConditions & vbLf &
                          "acceptee=1" & vbLf &
                          "version_cgu=" & EncoderChamp(etat.VersionCgu) & vbLf &
                          "version_confidentialite=" & EncoderChamp(etat.VersionConfidentialite) & vbLf &
                          "date_acceptation_utc=" & etat.DateAcceptationUtc.Ticks.ToString(CultureInfo.InvariantCulture)

        Dim donneesProtegees = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(contenuBrut),
            EntropieConditions,
            DataProtectionScope.CurrentUser
        )

        ' Overwrites any earlier acceptance file.
        File.WriteAllBytes(ObtenirCheminFichierConditions(), donneesProtegees)
    End Sub

    ''' <summary>
    ''' Never throws: a missing file, a decryption or Base64 error, a missing key, an unknown
    ''' version or bad ticks all return a non-accepted state with a message.
    ''' </summary>
    Public Function ObtenirEtatAcceptationConditions() As EtatAcceptationConditions
        Try
            Dim cheminFichier = ObtenirCheminFichierConditions()
            If Not File.Exists(cheminFichier) Then
                Return New EtatAcceptationConditions With {
                    .Acceptee = False,
                    .Message = "Aucune acceptation enregistrée."
                }
            End If

            Dim donneesProtegees = File.ReadAllBytes(cheminFichier)
            Dim donneesClaires = ProtectedData.Unprotect(
                donneesProtegees,
                EntropieConditions,
                DataProtectionScope.CurrentUser
            )

            Dim valeurs = LirePairesCleValeur(Encoding.UTF8.GetString(donneesClaires))
            ' All five keys are checked before any is read, so the dictionary lookups below cannot
            ' fail on a missing key.
            For Each champ In {"version_fichier", "acceptee", "version_cgu", "version_confidentialite", "date_acceptation_utc"}
                VerifierChamp(valeurs, champ)
            Next

            If valeurs("version_fichier") <> VersionFichierConditions Then
                Return New EtatAcceptationConditions With {
                    .Acceptee = False,
                    .Message = "Version du fichier d'acceptation inconnue."
                }
            End If

            Dim dateAcceptationTicks As Long
            If Not Long.TryParse(valeurs("date_acceptation_utc"), NumberStyles.Integer, CultureInfo.InvariantCulture, dateAcceptationTicks) Then
                Return New EtatAcceptationConditions With {
                    .Acceptee = False,
                    .Message = "Date d'acceptation invalide."
                }
            End If

            ' Ticks outside DateTime's range throw here and end in the catch block.
            Dim dateAcceptation = New DateTime(dateAcceptationTicks, DateTimeKind.Utc)
            Return New EtatAcceptationConditions With {
                .Acceptee = valeurs("acceptee") = "1",
                .VersionCgu = DecoderChamp(valeurs("version_cgu")),
                .VersionConfidentialite = DecoderChamp(valeurs("version_confidentialite")),
                .DateAcceptationUtc = dateAcceptation,
                .Message = "Acceptation locale chargée."
            }
        Catch ex As Exception
            Return New EtatAcceptationConditions With {
                .Acceptee = False,
                .Message = "Impossible de lire l'acceptation locale : " & ex.Message
            }
        End Try
    End Function

    Public Function SiretEstEnregistre() As Boolean
        ' The value read back is validated again, so a stored but malformed SIRET counts as not
        ' registered.
        Return EstSiretValide(ObtenirSiret())
    End Function

    Public Sub EnregistrerSiret(siret As String)
        ' Null becomes empty and outer spaces are trimmed before validation; for example "
        ' 12345678901234 " is stored as 12345678901234, while 13 digits throws and writes nothing.
        Dim siretNormalise = (If(siret, "")).Trim()

        If Not EstSiretValide(siretNormalise) Then
            Throw New ArgumentException("Le SIRET doit contenir exactement 14 chiffres.", "siret")
        End If

        Dim contenuBrut = "version=" & VersionFichierSiret & vbLf &
                          "siret=" & EncoderChamp(siretNormalise)

        Dim donneesProtegees = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(contenuBrut),
            EntropieSiret,
            DataProtectionScope.CurrentUser
        )

        File.WriteAllBytes(ObtenirCheminFichierSiret(), donneesProtegees)
    End Sub

    ''' <summary>
    ''' Returns an empty string instead of throwing when the file is absent, unreadable, of another
    ''' version or holds an invalid SIRET.
    ''' </summary>
    Public Function ObtenirSiret() As String
        Try
            Dim cheminFichier = ObtenirCheminFichierSiret()
            If Not File.Exists(cheminFichier) Then Return ""

            Dim donneesProtegees = File.ReadAllBytes(cheminFichier)
            Dim donneesClaires = ProtectedData.Unprotect(
                donneesProtegees,
                EntropieSiret,
                DataProtectionScope.CurrentUser
            )

            Dim valeurs = LirePairesCleValeur(Encoding.UTF8.GetString(donneesClaires))
            VerifierChamp(valeurs, "version")
            VerifierChamp(valeurs, "siret")

            If valeurs("version") <> VersionFichierSiret Then Return ""

            Dim siret = DecoderChamp(valeurs("siret")).Trim()
            If Not EstSiretValide(siret) Then Return ""
            Return siret
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The mere existence of the annual file decides the branch, so once it exists the trial file
    ''' is not consulted, even if the annual file is unreadable or expired.
    ''' </summary>
    Public Function ObtenirEtatLicence() As EtatLicenceLocale
        If File.Exists(ObtenirCheminFichierAnnuel()) Then
            Return ObtenirEtatLicenceAnnuelle()
        End If

        Return ObtenirEtatEssai()
    End Function

    ''' <summary>
    ''' Checks existence only, not readability or expiry.
    ''' </summary>
    Public Function AUneLicenceAnnuelleLocale() As Boolean
        Return File.Exists(ObtenirCheminFichierAnnuel())
    End Function

    ''' <summary>
    ''' Prefers the identifier in a readable annual file, then the trial file's identifier; when no
    ''' trial file exists it creates one, so calling this can start the trial.
    ''' </summary>
    Public Function ObtenirIdentifiantInstallation() As String
        If AUneLicenceAnnuelleLocale() Then
            Try
                Dim etatAnnuel = LireEtatAnnuel(ObtenirCheminFichierAnnuel())
                If etatAnnuel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(etatAnnuel.IdentifiantInstallation) Then
                    Return etatAnnuel.IdentifiantInstallation
                End If
            Catch
            End Try
        End If

        Dim cheminEssai = ObtenirCheminFichierEssai()
        If Not File.Exists(cheminEssai) Then
            Return CreerNouvelEssai(cheminEssai).IdentifiantInstallation
        End If

        Try
            Return LireEtatEssai(cheminEssai).IdentifiantInstallation
        Catch
            ' This random identifier is not saved, so each call with an unreadable trial file
            ' returns a different value.
            Return Guid.NewGuid().ToString("N")
        End Try
    End Function

    ''' <summary>
    ''' Requires a response with Ok set; the expiry, holder and plan are derived from it and the
    ''' whole annual file is rewritten, replacing any earlier key.
    ''' </summary>
    Public Sub EnregistrerLicenceAnnuelle(cleLicence As String, reponse As ReponseLicenceApi)
        If reponse Is Nothing OrElse Not reponse.Ok Then
            Throw New InvalidOperationException("La licence annuelle ne peut pas être enregistrée sans validation du serveur.")
        End If

        Dim identifiantInstallation = ObtenirIdentifiantInstallation()
        ' Throws InvalidDataException before anything is written if the server date is missing or
        ' malformed.
        Dim expirationUtc = ConvertirExpirationServeurVersUtc(reponse.DateExpiry)
        Dim titulaire = ConstruireTitulaire(reponse)
        ' The generic label is used when the server sends no product reference; a missing masked
        ' key is computed locally from the raw key.
        Dim formule = If(String.IsNullOrWhiteSpace(reponse.ProductRef), "Licence annuelle", reponse.ProductRef.Trim())
        Dim cleMasquee = If(String.IsNullOrWhiteSpace(reponse.MaskedKey), MasquerCle(cleLicence), reponse.MaskedKey.Trim())

        ' JoursRestants stays 0 for annual licences; only the trial path computes remaining days.
        Dim etat = New EtatLicenceLocale With {
            .Statut = StatutLicenceLocale.LicenceAnnuelleActive,
            .DateDebutUtc = DateTime.UtcNow,
            .DateExpirationUtc = expirationUtc,
            .DerniereExecutionUtc = DateTime.UtcNow,
            .IdentifiantInstallation = identifiantInstallation,
            .JoursRestants = 0,
            .Message = "Licence annuelle active.",
            .CleLicence = cleLicence.Trim(),
            .CleMasquee = cleMasquee,
            .StatutServeur = If(reponse.LicenseStatus, ""),
            .ProductRef = If(reponse.ProductRef, ""),
            .Formule = formule,
            .Titulaire = titulaire,
            .Siret = If(reponse.Siret, ""),
            .Email = If(reponse.Email, "")
        }

        SauvegarderEtatAnnuel(ObtenirCheminFichierAnnuel(), etat)
    End Sub

    Public Function ObtenirCleLicenceAnnuelle() As String
        If Not AUneLicenceAnnuelleLocale() Then Return ""

        Try
            Return LireEtatAnnuel(ObtenirCheminFichierAnnuel()).CleLicence
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removing this file makes ObtenirEtatLicence fall back to the trial file, which is left
    ''' untouched.
    ''' </summary>
    Public Sub SupprimerLicenceAnnuelle()
        Dim cheminFichier = ObtenirCheminFichierAnnuel()
        If File.Exists(cheminFichier) Then
            File.Delete(cheminFichier)
        End If
    End Sub

    Private Function ObtenirEtatLicenceAnnuelle() As EtatLicenceLocale
        Try
            Dim cheminFichier = ObtenirCheminFichierAnnuel()
            Dim etat = LireEtatAnnuel(cheminFichier)
            Dim maintenant = DateTime.UtcNow

            ' Tolerates a clock up to six hours behind the last run: with a last run at 12:00 UTC,
            ' 07:00 passes and 05:00 is rejected. The rejected state is returned without saving,
            ' so the stored last run is kept.
            If maintenant < etat.DerniereExecutionUtc.AddHours(-6) Then
                etat.Statut = StatutLicenceLocale.DonneesInvalides
                etat.Message = "La date système semble antérieure à la dernière utilisation du logiciel."
                Return etat
            End If

            ' Advancing the last run before saving moves the rollback threshold forward on every
            ' accepted check, expired or not.
            etat.DerniereExecutionUtc = maintenant

            ' Expiry is inclusive: at exactly the stored instant the licence is already expired.
            If maintenant >= etat.DateExpirationUtc Then
                etat.Statut = StatutLicenceLocale.LicenceAnnuelleExpiree
                etat.Message = "La licence annuelle est expirée."
            Else
                etat.Statut = StatutLicenceLocale.LicenceAnnuelleActive
                etat.Message = "Licence annuelle active."
            End If

            ' A write failure here falls into the catch block and reports invalid data even though
            ' the read succeeded.
            SauvegarderEtatAnnuel(cheminFichier, etat)
            Return etat
        Catch ex As Exception
            Return New EtatLicenceLocale With {
                .Statut = StatutLicenceLocale.DonneesInvalides,
                .Message = "Impossible de lire la licence annuelle locale : " & ex.Message
            }
        End Try
    End Function

    Private Sub SauvegarderEtatAnnuel(chemin As String, etat As EtatLicenceLocale)
        ' Text fields are Base64-encoded and dates are stored as ticks; the keys must match those
        ' read by LireEtatAnnuel.
        Dim contenuBrut = "version=" & VersionFichierAnnuel & vbLf &
                          "date_debut=" & etat.DateDebutUtc.Ticks.ToString(CultureInfo.InvariantCulture) & vbLf &
                          "date_expiration=" & etat.DateExpirationUtc.Ticks.ToString(CultureInfo.InvariantCulture) & vbLf &
                          "derniere_execution=" & etat.DerniereExecutionUtc.Ticks.ToString(CultureInfo.InvariantCulture) & vbLf &
                          "installation_id=" & EncoderChamp(etat.IdentifiantInstallation) & vbLf &
                          "cle=" & EncoderChamp(etat.CleLicence) & vbLf &
                          "cle_masquee=" & EncoderChamp(etat.CleMasquee) & vbLf &
                          "statut_serveur=" & EncoderChamp(etat.StatutServeur) & vbLf &
                          "product_ref=" & EncoderChamp(etat.ProductRef) & vbLf &
                          "formule=" & EncoderChamp(etat.Formule) & vbLf &
                          "titulaire=" & EncoderChamp(etat.Titulaire) & vbLf &
                          "siret=" & EncoderChamp(etat.Siret) & vbLf &
                          "email=" & EncoderChamp(etat.Email)

        Dim donneesProtegees = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(contenuBrut),
            EntropieAnnuelle,
            DataProtectionScope.CurrentUser
        )

        File.WriteAllBytes(chemin, donneesProtegees)
    End Sub

    ''' <summary>
    ''' Throws InvalidDataException for an unknown version, a missing required key, non-numeric
    ''' ticks, an expiry not after the start, or a blank identifier or key; DPAPI and Base64 errors
    ''' also propagate to the caller.
    ''' </summary>
    Private Function LireEtatAnnuel(chemin As String) As EtatLicenceLocale
        Dim donneesProtegees = File.ReadAllBytes(chemin)
        Dim donneesClaires = ProtectedData.Unprotect(
            donneesProtegees,
            EntropieAnnuelle,
            DataProtectionScope.CurrentUser
        )

        Dim valeurs = LirePairesCleValeur(Encoding.UTF8.GetString(donneesClaires))
        VerifierChamp(valeurs, "version")

        If valeurs("version") <> VersionFichierAnnuel Then
            Throw New InvalidDataException("Version de fichier de licence annuelle inconnue.")
        End If

        Dim dateDebutTicks = LireLong(valeurs, "date_debut")
        Dim dateExpirationTicks = LireLong(valeurs, "date_expiration")
        Dim derniereExecutionTicks = LireLong(valeurs, "derniere_execution")
        VerifierChamp(valeurs, "installation_id")
        VerifierChamp(valeurs, "cle")

        Dim etat = New EtatLicenceLocale With {
            .DateDebutUtc = New DateTime(dateDebutTicks, DateTimeKind.Utc),
            .DateExpirationUtc = New DateTime(dateExpirationTicks, DateTimeKind.Utc),
            .DerniereExecutionUtc = New DateTime(derniereExecutionTicks, DateTimeKind.Utc),
            .IdentifiantInstallation = DecoderChamp(valeurs("installation_id")),
            .CleLicence = DecoderChamp(valeurs("cle")),
            .CleMasquee = DecoderChampOptionnel(valeurs, "cle_masquee"),
            .StatutServeur = DecoderChampOptionnel(valeurs, "statut_serveur"),
            .ProductRef = DecoderChampOptionnel(valeurs, "product_ref"),
            .Formule = DecoderChampOptionnel(valeurs, "formule"),
            .Titulaire = DecoderChampOptionnel(valeurs, "titulaire"),
            .Siret = DecoderChampOptionnel(valeurs, "siret"),
            .Email = DecoderChampOptionnel(valeurs, "email")
        }

        If etat.DateExpirationUtc <= etat.DateDebutUtc Then
            Throw New InvalidDataException("La date d'expiration de la licence annuelle est invalide.")
        End If

        If String.IsNullOrWhiteSpace(etat.IdentifiantInstallation) OrElse String.IsNullOrWhiteSpace(etat.CleLicence) Then
            Throw New InvalidDataException("La licence annuelle locale est incomplète.")
        End If

        Return etat
    End Function

    ''' <summary>
    ''' Creates the trial on the first call; on later calls it checks for clock rollback and expiry,
    ''' then rewrites the file with the new last-run time.
    ''' </summary>
    Private Function ObtenirEtatEssai() As EtatLicenceLocale
        Try
            Dim cheminFichier = ObtenirCheminFichierEssai()

            If Not File.Exists(cheminFichier) Then
                Return CreerNouvelEssai(cheminFichier)
            End If

            Dim etat = LireEtatEssai(cheminFichier)
            Dim maintenant = DateTime.UtcNow

            ' Same six-hour tolerance as the annual check; the file is not rewritten in this case.
            If maintenant < etat.DerniereExecutionUtc.AddHours(-6) Then
                etat.Statut = StatutLicenceLocale.DonneesInvalides
                etat.JoursRestants = 0
                etat.Message = "La date système semble antérieure à la dernière utilisation du logiciel."
                Return etat
            End If

            ' Expired trials are saved too, so the last-run time keeps advancing after expiry.
            If maintenant >= etat.DateExpirationUtc Then
                etat.Statut = StatutLicenceLocale.EssaiExpire
                etat.JoursRestants = 0
                etat.DerniereExecutionUtc = maintenant
                etat.Message = "La période d'essai de 15 jours est terminée."
                SauvegarderEtatEssai(cheminFichier, etat)
                Return etat
            End If

            etat.Statut = StatutLicenceLocale.EssaiActif
            ' Rounded up and at least 1 while active: 2.1 days left gives 3, and 30 minutes left
            ' gives 1.
            etat.JoursRestants = Math.Max(1, CInt(Math.Ceiling((etat.DateExpirationUtc - maintenant).TotalDays)))
            etat.DerniereExecutionUtc = maintenant
            etat.Message = "Période d'essai active."

            SauvegarderEtatEssai(cheminFichier, etat)
            Return etat

        Catch ex As Exception
            Return New EtatLicenceLocale With {
                .Statut = StatutLicenceLocale.DonneesInvalides,
                .JoursRestants = 0,
                .Message = "Impossible de lire les informations de la période d'essai : " & ex.Message
            }
        End Try
    End Function

    Private Function CreerNouvelEssai(chemin As String) As EtatLicenceLocale
        Dim maintenant = DateTime.UtcNow
        ' Start is now and expiry is 15 days later; the 32-hex-digit identifier created here is
        ' the installation identifier that a later annual licence reuses.
        Dim etat = New EtatLicenceLocale With {
            .Statut = StatutLicenceLocale.EssaiActif,
            .DateDebutUtc = maintenant,
            .DateExpirationUtc = maintenant.AddDays(15),
            .DerniereExecutionUtc = maintenant,
            .IdentifiantInstallation = Guid.NewGuid().ToString("N"),
            .JoursRestants = DureeEssaiJours,
            .Message = "Période d'essai créée."
        }

        SauvegarderEtatEssai(chemin, etat)
        Return etat
    End Function

    Private Sub SauvegarderEtatEssai(chemin As String, etat As EtatLicenceLocale)
        ' The installation identifier is written as plain text rather than Base64, and
        ' LireEtatEssai reads it back raw, so both sides must change together.
        Dim contenuBrut = "version=" & VersionFichierEssai & vbLf &
                          "date_debut=" & etat.DateDebutUtc.Ticks.ToString() & vbLf &
                          "date_expiration=" & etat.DateExpirationUtc.Ticks.ToString() & vbLf &
                          "derniere_execution=" & etat.DerniereExecutionUtc.Ticks.ToString() & vbLf &
                          "installation_id=" & etat.IdentifiantInstallation

        Dim donneesProtegees = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(contenuBrut),
            EntropieEssai,
            DataProtectionScope.CurrentUser
        )

        File.WriteAllBytes(chemin, donneesProtegees)
    End Sub

    Private Function LireEtatEssai(chemin As String) As EtatLicenceLocale
        Dim donneesProtegees = File.ReadAllBytes(chemin)
        Dim donneesClaires = ProtectedData.Unprotect(
            donneesProtegees,
            EntropieEssai,
            DataProtectionScope.CurrentUser
        )

        Dim valeurs = LirePairesCleValeur(Encoding.UTF8.GetString(donneesClaires))

        For Each champ In {"version", "date_debut", "date_expiration", "derniere_execution", "installation_id"}
            VerifierChamp(valeurs, champ)
        Next

        If valeurs("version") <> "1" Then
            Throw New InvalidDataException("Version de fichier de période d'essai inconnue.")
        End If

        Dim dateDebutTicks = LireLong(valeurs, "date_debut")
        Dim dateExpirationTicks = LireLong(valeurs, "date_expiration")
        Dim derniereExecutionTicks = LireLong(valeurs, "derniere_execution")

        Dim dateDebut = New DateTime(dateDebutTicks, DateTimeKind.Utc)
        Dim dateExpiration = New DateTime(dateExpirationTicks, DateTimeKind.Utc)
        Dim derniereExecution = New DateTime(derniereExecutionTicks, DateTimeKind.Utc)

        If dateExpiration <= dateDebut Then
            Throw New InvalidDataException("La période d'essai enregistrée est incohérente.")
        End If

        ' Caps the stored length: with a start at 10:00, an expiry up to 10:01 fifteen days later
        ' is accepted, and anything after that is rejected.
        If dateExpiration > dateDebut.AddDays(15).AddMinutes(1) Then
            Throw New InvalidDataException("La durée de la période d'essai enregistrée est invalide.")
        End If

        Return New EtatLicenceLocale With {
            .DateDebutUtc = dateDebut,
            .DateExpirationUtc = dateExpiration,
            .DerniereExecutionUtc = derniereExecution,
            .IdentifiantInstallation = valeurs("installation_id")
        }
    End Function

    ''' <summary>
    ''' CreateDirectory runs on every call, so each path getter ensures that the folder exists
    ''' before any read or write.
    ''' </summary>
    Private Function ObtenirDossierLicence() As String
        Dim dossier = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            NomDossierEditeur,
            NomDossierProduit
        )

        Directory.CreateDirectory(dossier)
        Return dossier
    End Function

    Private Function ObtenirCheminFichierEssai() As String
        Return Path.Combine(ObtenirDossierLicence(), NomFichierEssai)
    End Function

    Private Function ObtenirCheminFichierAnnuel() As String
        Return Path.Combine(ObtenirDossierLicence(), NomFichierAnnuel)
    End Function

    Private Function ObtenirCheminFichierSiret() As String
        Return Path.Combine(ObtenirDossierLicence(), NomFichierSiret)
    End Function

    Private Function ObtenirCheminFichierConditions() As String
        Return Path.Combine(ObtenirDossierLicence(), NomFichierConditions)
    End Function

    ''' <summary>
    ''' Keys are case-insensitive, and a repeated key keeps its last value; lines that are empty,
    ''' have no '=' or start with '=' are skipped.
    ''' </summary>
    Private Function LirePairesCleValeur(contenu As String) As Dictionary(Of String, String)
        Dim valeurs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each ligne In contenu.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Only the first '=' splits the line, so Base64 values that end with '=' padding stay
            ' intact.
            Dim index = ligne.IndexOf("="c)

            If index > 0 Then
                Dim nom = ligne.Substring(0, index).Trim()
                Dim valeur = ligne.Substring(index + 1).Trim()
                valeurs(nom) = valeur
            End If
        Next

        Return valeurs
    End Function

    ''' <summary>
    ''' Checks presence only; an empty value passes.
    ''' </summary>
    Private Sub VerifierChamp(valeurs As Dictionary(Of String, String), nom As String)
        If Not valeurs.ContainsKey(nom) Then
            Throw New InvalidDataException("Le fichier de licence locale est incomplet.")
        End If
    End Sub

    ''' <summary>
    ''' A missing key or text that is not a whole number throws InvalidDataException; out-of-range
    ''' ticks fail later in the DateTime constructor.
    ''' </summary>
    Private Function LireLong(valeurs As Dictionary(Of String, String), nom As String) As Long
        VerifierChamp(valeurs, nom)
        Dim valeur As Long
        If Not Long.TryParse(valeurs(nom), valeur) Then
            Throw New InvalidDataException("Une date de la licence locale est invalide.")
        End If
        Return valeur
    End Function

    ''' <summary>
    ''' Checks only length and characters: exactly 14 ASCII digits, so 12345678901234 passes and any
    ''' space or letter fails.
    ''' </summary>
    Private Function EstSiretValide(valeur As String) As Boolean
        If String.IsNullOrWhiteSpace(valeur) OrElse valeur.Length <> 14 Then Return False
        For Each c In valeur
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    Private Function EncoderChamp(valeur As String) As String
        ' Null becomes empty, so an absent field round-trips as an empty string.
        If valeur Is Nothing Then valeur = ""
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(valeur))
    End Function

    Private Function DecoderChamp(valeur As String) As String
        ' Text that is not valid Base64 throws FormatException, which the callers' catch blocks
        ' handle.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(valeur))
    End Function

    Private Function DecoderChampOptionnel(valeurs As Dictionary(Of String, String), nom As String) As String
        If Not valeurs.ContainsKey(nom) Then Return ""
        If String.IsNullOrWhiteSpace(valeurs(nom)) Then Return ""
        Return DecoderChamp(valeurs(nom))
    End Function

    ''' <summary>
    ''' Reads the server's yyyy-MM-dd value as a local calendar day, so the licence stays active
    ''' through the whole final day in local time.
    ''' </summary>
    Private Function ConvertirExpirationServeurVersUtc(valeur As String) As DateTime
        Dim dateLocale As DateTime

        If String.IsNullOrWhiteSpace(valeur) OrElse valeur = "0000-00-00" OrElse
           Not DateTime.TryParseExact(valeur, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dateLocale) Then
            Throw New InvalidDataException("La date d'expiration renvoyée par le serveur est absente ou invalide.")
        End If

        ' Adding one day and removing one tick gives 23:59:59.9999999 local time on the expiry
        ' day, which is then converted to UTC.
        Dim expirationLocaleFinJour = DateTime.SpecifyKind(
            dateLocale.Date.AddDays(1).AddTicks(-1),
            DateTimeKind.Local
        )

        Return expirationLocaleFinJour.ToUniversalTime()
    End Function

    ''' <summary>
    ''' The company name wins; otherwise the first and last names are joined, which trims to empty
    ''' when both are missing.
    ''' </summary>
    Private Function ConstruireTitulaire(reponse As ReponseLicenceApi) As String
        If Not String.IsNullOrWhiteSpace(reponse.CompanyName) Then
            Return reponse.CompanyName.Trim()
        End If

        Return (reponse.FirstName & " " & reponse.LastName).Trim()
    End Function

    ''' <summary>
    ''' Keeps the last four characters and replaces the rest with stars: a 10-character key becomes
    ''' six stars and its last four, and a key of four characters or fewer is starred entirely.
    ''' </summary>
    Private Function MasquerCle(cle As String) As String
        If String.IsNullOrEmpty(cle) Then Return ""
        If cle.Length <= 4 Then Return New String("*"c, cle.Length)
        Return New String("*"c, cle.Length - 4) & cle.Substring(cle.Length - 4)
    End Function

End Module
