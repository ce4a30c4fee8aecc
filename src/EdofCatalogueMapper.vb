' Turns one recovered catalogue item (a formation with an optional action and an optional session,
' all JSON objects) into a flat dictionary keyed by spreadsheet column header. Map fills the
' formation columns first, stops there when the action is missing, then fills the action columns,
' and fills session columns only when a session is also present. Private helpers write straight
' into the same dictionary Map owns, so a later write to a header overwrites an earlier one.
' Data-quality problems (truncated lists, several VAT rates, several information dates) are
' reported as French messages appended to the caller's optional warnings list instead of raising
' errors.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Public NotInheritable Class EdofCatalogueMapper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Headers whose values are free text, looked up with ordinal (case-sensitive) comparison. Each
    ''' of the twenty entries matches a key that Map or one of its address helpers can write.
    ''' </summary>
    Public Shared ReadOnly RichHeaders As New HashSet(Of String)(StringComparer.Ordinal) From {
        "intitule_formation",
        "objectif_formation",
        "resultats-attendus_formation",
        "contenu_formation",
        "conditions-specifiques_action",
        "extra-info-accessibilite-bat-adresse_action_lieu_formation",
        "extra-info-accessibilite-bat-adresse_session_inscription",
        "extrao-info-modalite-particulieres_session",
        "restauration_action",
        "hebergement_action",
        "transport_action",
        "acces-handicapes_action",
        "modalites-recrutement_action",
        "modalites-pedagogiques_action",
        "infos-perimetre-recrutement_action",
        "extra-info-modalites-handicap-pedagogie_action",
        "extra-info-admission_action",
        "extra-info-details-frais-anpec_action",
        "extra-info-autres-services_action",
        "extra-info-point-fort_formation"
    }

    ''' <summary>
    ''' Callers may pass Nothing for warnings; every helper checks it before adding a message.
    ''' Headers are written whatever the JSON holds, so a column present for a formation stays
    ''' present even when its source property is absent.
    ''' </summary>
    Public Shared Function Map(item As EdofRecoveryItem, siret As String, warnings As IList(Of String)) As Dictionary(Of String, String)
        Dim formation = item.Formation
        Dim action = item.Action
        Dim session = item.Session
        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)

        values("numero_formation") = EdofJson.Str(formation, "shortId")
        values("datemaj_formation") = DateYmd(formation, "modificationDate")
        values("datecrea_formation") = DateYmd(formation, "creationDate")
        values("intitule_formation") = EdofJson.Str(formation, "title")
        values("objectif_formation") = EdofJson.Str(formation, "goal")
        values("resultats-attendus_formation") = EdofJson.Str(formation, "expectedResults")
        values("contenu_formation") = EdofJson.Str(formation, "content")
        values("parcours_formation") = EdofJson.Str(formation, "courseType")
        values("objectif-general_formation") = EdofJson.Str(formation, "mainGoal")
        values("extra-info-point-fort_formation") = EdofJson.Str(formation, "contentSummary")
        values("extra-info-categorisation-offre_formation") = EdofJson.Str(formation, "categorisationOffre")
        values("extra-info-blocs-modifiables_formation") = EdofJson.Bool01(formation, "blocCompetencesPersonalized")
        values("siret_formation") = siret

        ' Upper-casing makes the match case-insensitive: codeReferentiel "cpf200" still fills
        ' code_CPF_formation. Any other referential, including an empty one, writes none of the
        ' three code columns.
        Dim refCode = EdofJson.Str(formation, "codeReferentiel").ToUpperInvariant()
        Dim reconCode = EdofJson.Str(formation, "codeReconnaissance")
        If refCode = "RS" Then
            values("code_RS_formation") = reconCode
        ElseIf refCode = "RNCP" Then
            values("code_RNCP_formation") = reconCode
        ElseIf refCode = "CPF" OrElse refCode = "CPF200" Then
            values("code_CPF_formation") = reconCode
        End If

        Dim blocs = EdofJson.Arr(formation, "blocsCompetences")
        If blocs IsNot Nothing Then
            ' At most four blocs are kept: with six blocs the loop runs over indexes 0 to 3 and
            ' writes bloc1 to bloc4. An empty array gives "0 To -1", so nothing is written.
            For index = 0 To Math.Min(3, blocs.Count - 1)
                ' An element that is not a JSON object becomes Nothing here and is handed to
                ' EdofJson.Str as such.
                Dim bloc = TryCast(blocs(index), JObject)
                values($"extra-info-code-bloc{index + 1}_formation") = EdofJson.Str(bloc, "code")
            Next
            ' The warning names the formation by the numero_formation value already written above,
            ' so it must stay after that assignment.
            If blocs.Count > 4 AndAlso warnings IsNot Nothing Then
                warnings.Add($"Plus de quatre blocs de compétences pour {values("numero_formation")}.")
            End If
        End If

        ' Without an action, no action or session columns exist in the result at all, not even as
        ' empty strings.
        If action Is Nothing Then
            Return values
        End If

        values("numero_action") = EdofJson.Str(action, "shortId")
        values("datemaj_action") = DateYmd(action, "modificationDate")
        values("datecrea_action") = DateYmd(action, "creationDate")
        values("niveau-entree_action") = EdofJson.Bool01(action, "minLevelMandatory")
        values("modalite-enseignement_action") = EdofJson.Str(action, "teachingMethod")
        values("conditions-specifiques_action") = EdofJson.Str(action, "specificConditionsAndPrerequisites")
        values("modalites-entrees-sorties_action") = EdofJson.Str(action, "inOutModality")
        values("urlweb_action") = EdofJson.Str(action, "urlAction")
        values("restauration_action") = EdofJson.Str(action, "restauration")
        values("hebergement_action") = EdofJson.Str(action, "accommodation")
        values("transport_action") = EdofJson.Str(action, "transport")
        values("acces-handicapes_action") = EdofJson.Str(action, "accessibilityActionForPeopleWithReducedMobility")
        values("langue-formation_action") = EdofJson.Str(action, "language")
        values("modalites-recrutement_action") = EdofJson.Str(action, "recruitmentInformation")
        values("modalites-pedagogiques_action") = EdofJson.Str(action, "teachingModality")
        values("code-perimetre-recrutement_action") = EdofJson.Str(action, "geographicalPerimeter")
        values("infos-perimetre-recrutement_action") = EdofJson.Str(action, "informationRecruitmentPerimeter")
        values("nombre-heures-centre_action") = EdofJson.Str(action, "numberOfHoursInCenter")
        values("nombre-heures-entreprise_action") = EdofJson.Str(action, "numberOfHoursInCompany")
        values("extra-info-modalites-handicap-pedagogie_action") = EdofJson.Str(action, "modalitiesPeopleDisabilities")
        values("extra-info-admission_action") = EdofJson.Str(action, "admissionInformation")
        values("extra-info-codes-gfe_action") = EdofJson.Str(action, "jobGroup")
        values("extra-info-codes-type-horaires_action") = EdofJson.Str(action, "scheduleType")
        values("extra-info-nombre-heures_action") = EdofJson.Str(action, "averageLearningTime")
        values("extra-info-frais-anpec_action") = EdofJson.Str(action, "additionalFees")
        values("extra-info-frais-certif-inclus-anpec_action") = EdofJson.Bool01(action, "certificationFees")
        values("extra-info-details-frais-anpec_action") = EdofJson.Str(action, "additionalFeesDetails")
        ' Written as a constant, whatever the action data says.
        values("extra-info-code-modele-economique_action") = "2"
        values("extra-info-autres-services_action") = EdofJson.Str(action, "other")
        values("extra-existence-prerequis_action") = EdofJson.Bool01(action, "haveSpecificConditionsAndPrerequisites")
        ' The training contact passes Nothing as job header, so it gets no job column; the
        ' information contact below does.
        MapContact(values, action, "trainingContact", "numero-coordonnees_action_lieu_formation", "nom-coordonnees_action_lieu_formation", "prenom-coordonnees_action_lieu_formation", "numtel_action_lieu_formation", "courriel_action_lieu_formation", Nothing)
        MapContact(values, action, "informationContact", "numero-contact-information_action", "nom-contact-information_action", "prenom-contact-information_action", "numtel_contact-information_action", "courriel_contact-information_action", "extra-info-fonction-contact-information_action")
        MapTrainingAddress(values, EdofJson.Obj(action, "trainingAddress"))
        MapInformationAddress(values, EdofJson.Obj(action, "informationAddress"))
        ' Only the first two admission modalities and paces are kept, in columns suffixed 1 and 2;
        ' any extra values trigger a warning.
        MapArray(values, action, "admissionModality", "extra-info-codes-modalites-admission-", 2, warnings)
        MapArray(values, action, "paces", "extra-info-codes-rythme-", 2, warnings)
        MapInformationDate(values, action, warnings)
        MapVat(values, action, warnings)

        If session Is Nothing Then
            Return values
        End If

        values("numero_session") = EdofJson.Str(session, "shortId")
        values("datemaj_session") = DateYmd(session, "modificationDate")
        values("datecrea_session") = DateYmd(session, "creationDate")
        values("datedebut_session") = DateYmd(session, "beginDate")
        values("datefin_session") = DateYmd(session, "endDate")
        values("etat-recrutement_session") = EdofJson.Str(session, "recruitmentStatusCode")
        values("extrao-info-garanti_session") = EdofJson.Bool01(session, "guaranteed")
        values("extrao-info-modalite-particulieres_session") = EdofJson.Str(session, "particularities")
        MapContact(values, session, "subscriptionContact", "numero-coordonnees_session", "nom-coordonnees_session", "prenom-coordonnees_session", "Numtel_session", "courriel_session", Nothing)
        MapSessionAddress(values, EdofJson.Obj(session, "subscriptionAddress"))
        Return values
    End Function

    ''' <summary>
    ''' Returns the date part as yyyyMMdd, or an empty string when the property is blank or does not
    ''' parse. The date is taken in the offset the string carries and is not converted to UTC, so a
    ''' late-evening time with a positive offset keeps that calendar day.
    ''' </summary>
    Private Shared Function DateYmd(o As JObject, name As String) As String
        Dim raw = EdofJson.Str(o, name)
        If String.IsNullOrWhiteSpace(raw) Then Return String.Empty
        Dim value As DateTimeOffset
        If DateTimeOffset.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, value) Then
            Return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the prefix only to a non-blank value: id "42" gives "CONTACT-42", while a blank id
    ''' gives an empty string rather than a bare prefix.
    ''' </summary>
    Private Shared Function Prefix(o As JObject, name As String, prefixValue As String) As String
        Dim value = EdofJson.Str(o, name)
        Return If(String.IsNullOrWhiteSpace(value), String.Empty, prefixValue & value)
    End Function

    ''' <summary>
    ''' Writes the id, last name, first name, phone and email headers on every call, even when the
    ''' contact object is missing. The job header is written only when the caller names one.
    ''' </summary>
    Private Shared Sub MapContact(values As Dictionary(Of String, String), parent As JObject, objectName As String, idHeader As String, lastNameHeader As String, firstNameHeader As String, phoneHeader As String, emailHeader As String, jobHeader As String)
        Dim contact = EdofJson.Obj(parent, objectName)
        values(idHeader) = Prefix(contact, "id", "CONTACT-")
        values(lastNameHeader) = EdofJson.Str(contact, "lastName")
        values(firstNameHeader) = EdofJson.Str(contact, "firstName")
        Dim phone = EdofJson.Str(contact, "homePhoneNumber")
        ' homePhoneNumber wins; phoneNumber is used only when the home number is blank.
        If String.IsNullOrWhiteSpace(phone) Then phone = EdofJson.Str(contact, "phoneNumber")
        values(phoneHeader) = phone
        values(emailHeader) = EdofJson.Str(contact, "email")
        If Not String.IsNullOrWhiteSpace(jobHeader) Then values(jobHeader) = EdofJson.Str(contact, "job")
    End Sub

    ''' <summary>
    ''' Training-place address, including street details and accessibility fields that the
    ''' information address does not carry.
    ''' </summary>
    Private Shared Sub MapTrainingAddress(values As Dictionary(Of String, String), address As JObject)
        values("numero-adresse_action_lieu_formation") = AddressId(address)
        values("ligne-adresse_action_lieu_formation") = EdofJson.Str(address, "corporateName")
        values("codepostal-adresse_action_lieu_formation") = EdofJson.Str(address, "zipCode")
        values("ville-adresse_action_lieu_formation") = EdofJson.Str(address, "city")
        values("extra-info-numero-voie-adresse_action_lieu_formation") = EdofJson.Str(address, "number")
        values("extra-info-indice-repetition-adresse_action_lieu_formation") = EdofJson.Str(address, "repetitionIndex")
        values("extra-info-nature-voie-adresse_action_lieu_formation") = EdofJson.Str(address, "roadType")
        values("extra-info-libelle-voie-adresse_action_lieu_formation") = EdofJson.Str(address, "roadName")
        values("extra-info-accessibilite-bat-adresse_action_lieu_formation") = EdofJson.Str(address, "reducedMobilityAccessModalities")
        values("extra-info-conform-reglement-adresse_action_lieu_formation") = EdofJson.Bool01(address, "reducedMobilityAccessCompliant")
        values("latitude-adresse_action_lieu_formation") = EdofJson.Str(address, "latitude")
        values("longitude-adresse_action_lieu_formation") = EdofJson.Str(address, "longitude")
    End Sub

    Private Shared Sub MapInformationAddress(values As Dictionary(Of String, String), address As JObject)
        values("numero-adresse_action_information") = AddressId(address)
        values("ligne-adresse_action_information") = EdofJson.Str(address, "corporateName")
        values("codepostal-adresse_action_information") = EdofJson.Str(address, "zipCode")
        values("ville-adresse_action_information") = EdofJson.Str(address, "city")
        ' A post box takes precedence; the additional-address line is used only when the post box
        ' is blank.
        Dim complement = EdofJson.Str(address, "postBox")
        If String.IsNullOrWhiteSpace(complement) Then complement = EdofJson.Str(address, "additionalAddress")
        values("extra-info-complement-adresse_action_information") = complement
        values("extra-info-conformite-reglementaire-adresse_action_information") = EdofJson.Bool01(address, "reducedMobilityAccessCompliant")
        values("latitude-adresse_action_information") = EdofJson.Str(address, "latitude")
        values("longitude-adresse_action_information") = EdofJson.Str(address, "longitude")
    End Sub

    Private Shared Sub MapSessionAddress(values As Dictionary(Of String, String), address As JObject)
        values("numero-adresse_session_inscription") = AddressId(address)
        values("ligne-adresse_session_inscription") = EdofJson.Str(address, "corporateName")
        values("codepostal-adresse_session_inscription") = EdofJson.Str(address, "zipCode")
        values("ville-adresse_session_inscription") = EdofJson.Str(address, "city")
        values("extra-info-numero-voie-adresse_session_inscription") = EdofJson.Str(address, "number")
        values("extra-info-indice-repetition-adresse_session_inscription") = EdofJson.Str(address, "repetitionIndex")
        values("extra-info-nature-voie-adresse_session_inscription") = EdofJson.Str(address, "roadType")
        values("extra-info-libelle-voie-adresse_session_inscription") = EdofJson.Str(address, "roadName")
        values("extra-info-accessibilite-bat-adresse_session_inscription") = EdofJson.Str(address, "reducedMobilityAccessModalities")
        values("extra-info-conformite-reglementaire-adresse_session_inscription") = EdofJson.Bool01(address, "reducedMobilityAccessCompliant")
        values("latitude-adresse_session_inscription") = EdofJson.Str(address, "latitude")
        values("longitude-adresse_session_inscription") = EdofJson.Str(address, "longitude")
    End Sub

    ''' <summary>
    ''' Prefers idAddress and falls back to id, then prefixes "ADR-". When both are blank the result
    ''' is empty, with no prefix.
    ''' </summary>
    Private Shared Function AddressId(address As JObject) As String
        Dim value = EdofJson.Str(address, "idAddress")
        If String.IsNullOrWhiteSpace(value) Then value = EdofJson.Str(address, "id")
        Return If(String.IsNullOrWhiteSpace(value), String.Empty, "ADR-" & value)
    End Function

    ''' <summary>
    ''' Keeps the first element that is non-null and parses as a date, formatted yyyyMMdd. When none
    ''' parses, the date-information_action header is not written at all.
    ''' </summary>
    Private Shared Sub MapInformationDate(values As Dictionary(Of String, String), actionDetail As JObject, warnings As IList(Of String))
        Dim dates = EdofJson.Arr(actionDetail, "informationDates")
        ' A missing or empty array returns here, so neither the header nor a warning is produced.
        If dates Is Nothing OrElse dates.Count = 0 Then Return
        For Each element In dates
            Dim value As DateTimeOffset
            If element IsNot Nothing AndAlso element.Type <> JTokenType.Null AndAlso DateTimeOffset.TryParse(element.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, value) Then
                values("date-information_action") = value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Exit For
            End If
        Next
        ' The warning depends only on the array length, so it is raised even when the first
        ' element is the one kept.
        If dates.Count > 1 AndAlso warnings IsNot Nothing Then
            warnings.Add("Plusieurs dates d'information existent pour une action ; seule la première date exploitable a été conservée.")
        End If
    End Sub

    ''' <summary>
    ''' Writes up to maximum values into headers built as prefix + position + "_action". With name
    ''' "paces", maximum 2 and three values, it writes extra-info-codes-rythme-1_action and
    ''' extra-info-codes-rythme-2_action and warns.
    ''' </summary>
    Private Shared Sub MapArray(values As Dictionary(Of String, String), source As JObject, name As String, prefixHeader As String, maximum As Integer, warnings As IList(Of String))
        Dim array = EdofJson.Arr(source, name)
        If array Is Nothing Then Return
        For i = 0 To Math.Min(maximum - 1, array.Count - 1)
            ' ToString on a JToken yields the raw text of a scalar but the JSON text of an object
            ' or array.
            values(prefixHeader & (i + 1).ToString() & "_action") = array(i).ToString()
        Next
        If array.Count > maximum AndAlso warnings IsNot Nothing Then warnings.Add($"Valeurs supplémentaires ignorées pour {name}.")
    End Sub

    ''' <summary>
    ''' The three suffixes pair by index with the rate labels: "0" to "0.0", "5_5" to "5.5", "20" to
    ''' "20.0". A rate counts as active when its tvaHT value parses as a decimal greater than zero.
    ''' </summary>
    Private Shared Sub MapVat(values As Dictionary(Of String, String), actionDetail As JObject, warnings As IList(Of String))
        Dim suffixes = {"0", "5_5", "20"}
        Dim extraRates = {"0.0", "5.5", "20.0"}
        Dim activeIndexes As New List(Of Integer)()
        For i = 0 To suffixes.Length - 1
            Dim value As Decimal
            If Decimal.TryParse(EdofJson.Str(actionDetail, "tvaHT" & suffixes(i)), NumberStyles.Any, CultureInfo.InvariantCulture, value) AndAlso value > 0D Then activeIndexes.Add(i)
        Next
        ' With two or more active rates, none of the three VAT headers is written.
        If activeIndexes.Count > 1 Then
            If warnings IsNot Nothing Then warnings.Add("Plusieurs taux de TVA actifs : cellules TVA laissées vides.")
            Return
        End If
        ' With no active rate, the zero rate is used by default. Example: tvaHT20 "100" and
        ' tvaTTC20 "120" with the others zero gives index 2, rate "20.0", HT "100" and TTC "120".
        Dim index = If(activeIndexes.Count = 0, 0, activeIndexes(0))
        Dim htRaw = EdofJson.Str(actionDetail, "tvaHT" & suffixes(index))
        ' At the zero rate the TTC amount is the HT amount, so no tvaTTC0 property is read.
        Dim ttcRaw = If(index = 0, htRaw, EdofJson.Str(actionDetail, "tvaTTC" & suffixes(index)))
        values("extra-info-taux-tva_action") = extraRates(index)
        ' The raw strings are copied unchanged, not the parsed decimals; a blank amount becomes
        ' "0".
        values("extra-info-frais-ht-pedogogie_action") = If(String.IsNullOrWhiteSpace(htRaw), "0", htRaw)
        values("extra-info-frais-ttc-pedogogie_action") = If(String.IsNullOrWhiteSpace(ttcRaw), "0", ttcRaw)
    End Sub
End Class
