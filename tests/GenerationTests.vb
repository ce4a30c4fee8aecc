''' <summary>
''' Génération du XML EDOF par FormGenerateur, à partir d'une copie du modèle Excel fourni dans
''' Ressources/ (lignes d'exemple gardées, formations réelles ajoutées en dessous).
''' </summary>
Public Class GenerationTests
    Implements IDisposable

    ''' <summary>
    ''' Reference SIRET registered in the constructor. Ligne writes it into siret_formation by
    ''' default, so the SIRET check passes unless a test overrides that column, as
    ''' SiretDifferentAlerteLeServeur does with another number.
    ''' </summary>
    Private Const SiretEnregistre As String = "98765432100015"
    ''' <summary>
    ''' Every reflection lookup in this class uses these flags, so only private instance fields and
    ''' methods of FormGenerateur and FileDialog are found; a shared or public member would come
    ''' back as Nothing.
    ''' </summary>
    Private Const Prive As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
    ''' <summary>
    ''' The generated XML is in the LHEO 2.2 namespace, so every element lookup on the parsed file
    ''' must be qualified with it; an unqualified XName would match nothing and the counts would be
    ''' zero.
    ''' </summary>
    Private Shared ReadOnly Lheo As XNamespace = "http://www.lheo.org/2.2"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder. That is
    ''' what lets the refusal test assert that no *.xml file exists in it.
    ''' </summary>
    Private ReadOnly dossier As String = Path.Combine(Path.GetTempPath(), "generation-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly formulaire As FormGenerateur

    Public Sub New()
        ' Le formulaire lit l'adresse du serveur d'alerte SIRET à sa création : serveurs d'abord.
        Serveurs.Demarrer()
        formulaire = New FormGenerateur()
        Directory.CreateDirectory(dossier)
        ' Registered after the form is created. ControlerSiretXml and the alert payload
        ' (siret_reference) compare against this value.
        GestionLicence.EnregistrerSiret(SiretEnregistre)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        formulaire.Dispose()
        ' Recursive delete removes the copied workbook and any XML the test produced, including
        ' files written through the save dialog.
        Directory.Delete(dossier, True)
    End Sub

    ''' <summary>Une ligne de formation réelle : numéros, quelques valeurs, puis des paires colonne, valeur.</summary>
    Private Shared Function Ligne(numero As String, action As String, session As String, ParamArray paires As String()) As Dictionary(Of String, String)
        ' Defaults shared by every row: same SIRET, Lyon address and session dates. Two rows with
        ' the same numero_formation and numero_action become one formation with two sessions, as
        ' the full generation test checks.
        Dim valeurs As New Dictionary(Of String, String) From {
            {"numero_formation", numero}, {"intitule_formation", "Formation " & numero}, {"siret_formation", SiretEnregistre},
            {"extra-info-point-fort_formation", "Résumé de " & numero},
            {"numero_action", action}, {"modalite-enseignement_action", "0"},
            {"numero-adresse_action_lieu_formation", "ADR-" & action}, {"codepostal-adresse_action_lieu_formation", "69001"},
            {"ville-adresse_action_lieu_formation", "Lyon"}, {"latitude-adresse_action_lieu_formation", "45.767"},
            {"numero_session", session}, {"datedebut_session", "20260105"}, {"datefin_session", "20260227"}
        }
        ' Pairs are read two at a time, and a later value replaces a default. For example,
        ' ("datedebut_session", "20260302") overwrites "20260105". An odd number of arguments
        ' makes paires(i + 1) throw IndexOutOfRangeException.
        For i = 0 To paires.Length - 1 Step 2
            valeurs(paires(i)) = paires(i + 1)
        Next
        Return valeurs
    End Function

    ''' <summary>Copie du modèle, lignes ajoutées à partir de la ligne 5, puis retouche éventuelle de la feuille.</summary>
    Private Function Classeur(retouche As Action(Of IXLWorksheet, Dictionary(Of String, Integer)), ParamArray lignes As Dictionary(Of String, String)()) As String
        ' The file name is fixed and the copy overwrites, so a second call within one test
        ' replaces the first workbook.
        Dim chemin = Path.Combine(dossier, "catalogue.xlsx")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "Modele_Catalogue_EDOF_RENRODOR.xlsx"), chemin, True)
        Using classeurExcel As New XLWorkbook(chemin)
            Dim feuille = classeurExcel.Worksheet("Formation_client")
            Dim colonnes = feuille.Row(1).CellsUsed().ToDictionary(Function(c) c.GetString(), Function(c) c.Address.ColumnNumber)
            ' Row i of the arguments goes to sheet row 5 + i; rows above 5 stay as the template
            ' has them. With two rows, the second lands on row 6, which is why the "sans-numero"
            ' case expects "Ligne Excel 6".
            For i = 0 To lignes.Length - 1
                For Each valeur In lignes(i)
                    feuille.Cell(5 + i, colonnes(valeur.Key)).SetValue(valeur.Value)
                Next
            Next
            ' The retouch runs after the data is written and before saving, so it can enrich a
            ' data cell or delete a whole column. Nothing skips it.
            retouche?.Invoke(feuille, colonnes)
            classeurExcel.Save()
        End Using
        Return chemin
    End Function

    ''' <summary>Clique sur Générer XML comme l'utilisateur ; rend le rapport affiché et les messages vus.</summary>
    Private Function Generer(excel As String, ParamArray reponses As Action(Of Form)()) As (Rapport As String, Messages As List(Of String))
        ' The form is shown before the click because WinForms PerformClick raises Click only when
        ' the button can be selected, which requires it to be visible.
        formulaire.Show()
        ' Sets the workbook path directly, bypassing the file picker the user would normally go
        ' through.
        GetType(FormGenerateur).GetField("excelPath", Prive).SetValue(formulaire, excel)
        Using dialogues As New Dialogues(reponses)
            ' The responses handed to Dialogues answer the windows the click opens, so they must
            ' match what the click shows. The save test passes the save answer, then the OK for
            ' the final message box.
            DirectCast(GetType(FormGenerateur).GetField("_btnGenererXML", Prive).GetValue(formulaire), Button).PerformClick()
            ' The report is read as soon as PerformClick returns, so these assertions rely on the
            ' whole generation running synchronously inside the click.
            Dim rapport = DirectCast(GetType(FormGenerateur).GetField("txtErreurs", Prive).GetValue(formulaire), TextBox).Text
            Return (rapport, dialogues.Messages)
        End Using
    End Function

    ''' <summary>Méthode privée de FormGenerateur (règles de la génération).</summary>
    Private Function Appeler(nom As String, ParamArray arguments As Object()) As Object
        ' MethodBase.Invoke wraps any exception thrown by the called method in
        ' TargetInvocationException, hence the InnerException checks below. Values the method
        ' assigns to ByRef parameters are copied back into the arguments array, which the SIRET
        ' and XSD tests read afterwards.
        Return GetType(FormGenerateur).GetMethod(nom, Prive).Invoke(formulaire, arguments)
    End Function

    ''' <summary>Répond au SaveFileDialog de Mono comme l'utilisateur : nom du fichier tapé, puis Enregistrer.</summary>
    Private Shared Function Enregistrer(chemin As String) As Action(Of Form)
        ' Relies on private fields of the Mono dialog (owner, fileNameComboBox, openSaveButton).
        ' If a name does not match, GetField returns Nothing and the next call throws
        ' NullReferenceException instead of saving.
        Return Sub(fenetre)
                   Dim dialogue = fenetre.GetType().GetField("owner", Prive).GetValue(fenetre)
                   DirectCast(GetType(FileDialog).GetField("fileNameComboBox", Prive).GetValue(dialogue), ComboBox).Text = chemin
                   DirectCast(GetType(FileDialog).GetField("openSaveButton", Prive).GetValue(dialogue), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Three rows on sheet rows 5–7. The two F-RNCP-1 rows share action A-1 and give one formation
    ''' with sessions S-1 and S-2. The third row is a CPF200 formation with a three-character
    ''' categorisation-offre.
    ''' </summary>
    <Fact>
    Public Sub GenerationCompleteDepuisLeModele()
        Dim excel = Classeur(
            Sub(feuille, colonnes)
                Dim contenu = feuille.Cell(5, colonnes("contenu_formation")).GetRichText()
                contenu.AddText("Programme").SetBold()
                contenu.AddText(vbLf & "• accueil" & vbLf & "• gestion")
            End Sub,
            Ligne("F-RNCP-1", "A-1", "S-1", "code_RNCP_formation", "RNCP34567", "objectif_formation", "L’objectif du titre",
                  "extra-info-code-bloc1_formation", "RNCP34567BC01", "extra-info-code-bloc2_formation", "RNCP34567BC02",
                  "extra-info-blocs-modifiables_formation", "1"),
            Ligne("F-RNCP-1", "A-1", "S-2", "datedebut_session", "20260302", "datefin_session", "20260424"),
            Ligne("F-CPF-1", "A-2", "S-3", "code_CPF_formation", "CPF200", "extra-info-categorisation-offre_formation", "B12"))
        Dim sortie = Path.Combine(dossier, "catalogue.xml")

        ' Two responses: the first types the output path into the save dialog, the second closes
        ' the success message box.
        Dim resultat = Generer(excel, Enregistrer(sortie), Dialogues.Repondre(DialogResult.OK))

        Assert.Contains("CONTRÔLE SIRET : OK", resultat.Rapport)
        Assert.Contains("VALIDATION XSD : OK", resultat.Rapport)
        Assert.StartsWith("Génération terminée : XML généré avec succès.", resultat.Messages.Single())
        Dim octets = File.ReadAllBytes(sortie)
        ' The first 60 bytes are decoded as ASCII to check the XML declaration. The comparison
        ' ignores case, so the encoding name may be upper or lower case.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""iso-8859-1""?>", Text.Encoding.ASCII.GetString(octets, 0, 60), StringComparison.OrdinalIgnoreCase)
        Dim texte = Text.Encoding.GetEncoding(28591).GetString(octets)
        Assert.Contains("<![CDATA[<strong>Programme</strong><ul><li>accueil</li><li>gestion</li></ul>]]>", texte)
        Assert.Contains("L'objectif du titre", texte)

        Dim formations = XDocument.Parse(texte).Descendants(Lheo + "formation").ToList()
        Assert.Equal({"F-RNCP-1", "F-CPF-1"}, formations.Select(Function(f) f.Attribute("numero").Value))
        Assert.Equal(2, formations(0).Descendants(Lheo + "session").Count())
        Dim extras = formations(0).Element(Lheo + "extras").Elements().ToList()
        ' Expected order of the extras for the RNCP formation: the two block codes are grouped
        ' under blocs-competences, followed by the blocs-modifiables flag.
        Assert.Equal({"resume-contenu", "blocs-competences", "blocs-modifiables"}, extras.Select(Function(e) e.Attribute("info").Value))
        Assert.Equal({"RNCP34567BC01", "RNCP34567BC02"}, extras(1).Elements().Select(Function(e) e.Value))
        Assert.Equal("B12", formations(1).Descendants(Lheo + "extra").Single(Function(e) e.Attribute("info").Value = "categorisation-offre").Value)
    End Sub

    ''' <summary>
    ''' The template row uses a SIRET different from the registered one. Generation still writes the
    ''' file, but the report and the message show an alert, and one alert reaches the replacement
    ''' server.
    ''' </summary>
    <Fact>
    Public Sub SiretDifferentAlerteLeServeur()
        ' Compares against the count before generation rather than an absolute number, so alerts
        ' already held by the server do not affect the check.
        Dim alertes = Serveurs.Remplacants.AlerteSiret.Alertes
        Dim nombreAvant = alertes.Count
        Dim excel = Classeur(Nothing, Ligne("F-1", "A-1", "S-1", "siret_formation", "11122233300044"))
        Dim sortie = Path.Combine(dossier, "catalogue.xml")

        Dim resultat = Generer(excel, Enregistrer(sortie), Dialogues.Repondre(DialogResult.OK))

        Assert.Contains("CONTRÔLE SIRET : ALERTE", resultat.Rapport)
        Assert.Contains("ALERTE SERVEUR RENRODOR : TRANSMISE" & Environment.NewLine & "Alerte SIRET enregistrée par le serveur de remplacement.", resultat.Rapport)
        Assert.StartsWith("Alerte SIRET : Le XML a été généré et il est conforme au XSD EDOF,", resultat.Messages.Single())
        Assert.Contains("Une alerte a été transmise au serveur RENRODOR.", resultat.Messages.Single())
        Assert.Equal(nombreAvant + 1, alertes.Count)
        ' The last alert is the one this generation sent. Its fields carry the installation id,
        ' the registered SIRET, the SIRETs found in the XML, and the bare file name rather than
        ' the full path.
        Dim alerte = alertes.Last()
        Assert.Equal(GestionLicence.ObtenirIdentifiantInstallation(), alerte("installation_id"))
        Assert.Equal(SiretEnregistre, alerte("siret_reference"))
        Assert.Equal("11122233300044", alerte("sirets_xml"))
        Assert.Equal("catalogue.xml", alerte("file_name"))
        Assert.Equal("Essai gratuit actif", alerte("license_type"))
    End Sub

    <Theory>
    <InlineData("sans-numero", "Contrôles EDOF", "Ligne Excel 6 : des données sont présentes, mais 'numero_formation' est vide.")>
    <InlineData("colonne-manquante", "Erreur", "Colonnes manquantes : ville-adresse_action_information")>
    <InlineData("exemples-seuls", "Erreur", "Aucune formation réelle n'est présente")>
    Public Sub GenerationRefuseeSansFichier(cas As String, titre As String, attendu As String)
        Dim excel As String
        Select Case cas
            Case "sans-numero"
                ' The second dictionary fills only intitule_formation, giving sheet row 6 data
                ' without a numero_formation.
                excel = Classeur(Nothing, Ligne("F-1", "A-1", "S-1"), New Dictionary(Of String, String) From {{"intitule_formation", "Sans numéro"}})
            Case "colonne-manquante"
                ' The column is deleted after the rows are written, so the workbook lacks
                ' ville-adresse_action_information altogether.
                excel = Classeur(Sub(feuille, colonnes) feuille.Column(colonnes("ville-adresse_action_information")).Delete(), Ligne("F-1", "A-1", "S-1"))
            Case Else
                ' No rows are added, so only the template's own example rows remain.
                excel = Classeur(Nothing)
        End Select

        Dim resultat = Generer(excel, Dialogues.Repondre(DialogResult.OK))

        Assert.Contains(attendu, resultat.Rapport)
        Assert.StartsWith(titre & " : ", resultat.Messages.Single())
        Assert.Empty(Directory.GetFiles(dossier, "*.xml"))
    End Sub

    ''' <summary>
    ''' Row 1 header cells are overwritten. Column 1 replaces numero_formation. Column 115 is one
    ''' past the template's 114 columns, so it either adds an unknown header or repeats
    ''' numero_formation.
    ''' </summary>
    <Theory>
    <InlineData(1, "datemaj_formation", "Ordre incorrect : colonne 1 : attendu 'numero_formation', trouvé 'datemaj_formation'")>
    <InlineData(115, "en-plus", "Colonnes supplémentaires : en-plus")>
    <InlineData(115, "numero_formation", "En-têtes en doublon : numero_formation")>
    Public Sub StructureDuClasseurComparéeAuModele(colonne As Integer, entete As String, attendu As String)
        Using classeurExcel As New XLWorkbook(Classeur(Sub(feuille, colonnes) feuille.Cell(1, colonne).SetValue(entete)))
            ' Through Appeler the InvalidDataException arrives wrapped, so the test unwraps it
            ' before checking type and message.
            Dim erreur = Assert.Throws(Of Reflection.TargetInvocationException)(
                Sub() Appeler("ValiderStructureClasseur", classeurExcel.Worksheet("Formation_client")))
            Assert.IsType(Of InvalidDataException)(erreur.InnerException)
            Assert.Contains(attendu, erreur.InnerException.Message)
        End Using
    End Sub

    <Fact>
    Public Sub BlocsDeCompetences()
        ' Unqualified XML literal passed straight to the private method. F6 has no matching sheet
        ' row, and F1 already carries extras that must keep their place around the inserted block
        ' entries.
        Dim racine = <lheo><offres>
                         <formation numero="F1"><certification><code-RNCP>rncp1</code-RNCP></certification>
                             <extras info="formation"><extra info="resume-contenu">r</extra><extra info="categorisation-offre">ABC</extra></extras>
                         </formation>
                         <formation numero="F2"><certification><code-RS>RS5</code-RS></certification></formation>
                         <formation numero="F3"><certification><code-RNCP>RNCP3</code-RNCP></certification></formation>
                         <formation numero="F4"><certification><code-RNCP>RNCP4</code-RNCP></certification></formation>
                         <formation numero="F5"><certification><code-RNCP>RNCP5</code-RNCP></certification></formation>
                         <formation numero="F6"/>
                     </offres></lheo>
        Dim erreurs As New List(Of String), avertissements As New List(Of String)
        ' Length 7 + 34 = 41, one more than the 40-character limit reported for F5.
        Dim codeLong = "RNCP5BC" & New String("9"c, 34)
        Using classeurExcel As New XLWorkbook()
            Dim feuille = classeurExcel.AddWorksheet("Formation_client")
            ' Four values per sheet row. Cell i goes to row i \ 4 + 1, column i Mod 4 + 1; for
            ' example, i = 5 ("rncp1bc01; RNCP1BC02") lands on row 2, column 2.
            Dim cellules = {
                "numero_formation", "extra-info-code-bloc1_formation", "extra-info-code-bloc2_formation", "extra-info-blocs-modifiables_formation",
                "F1", "rncp1bc01; RNCP1BC02", "RNCP1BC01", "1",
                "F1", "RNCP1BC03", "", "1",
                "F2", "RS5BC01", "", "",
                "F3", "", "", "1",
                "F4", "RNCP9BC01", "", "2",
                "F5", codeLong, "", ""}
            For i = 0 To cellules.Length - 1
                feuille.Cell(i \ 4 + 1, i Mod 4 + 1).SetValue(cellules(i))
            Next
            Dim entetes = Appeler("ConstruireDictionnaireEntetes", feuille)
            ' Skip(1) drops the header row, so only data rows are matched to formations by number;
            ' errors and warnings are added to the two lists.
            Appeler("MettreAJourBlocsCompetencesV15", racine, feuille.RangeUsed().RowsUsed().Skip(1).ToList(), entetes, erreurs, avertissements)
        End Using

        Assert.Equal({
            "Formation 'F2' : des blocs sont renseignés alors que la certification n'est pas un code RNCP.",
            "Formation 'F3' : blocs-modifiables est renseigné sans code bloc.",
            "Formation 'F4' : le code bloc 'RNCP9BC01' ne correspond pas à la certification 'RNCP4'.",
            "Formation 'F4' : blocs-modifiables doit valoir 0 ou 1.",
            "Formation 'F5' : le code bloc '" & codeLong & "' dépasse 40 caractères.",
            "Formation 'F6' : aucune ligne Excel correspondante."}, erreurs)
        ' F1 spans two rows. Codes are split on ';' and upper-cased, and the three occurrences of
        ' RNCP1BC01 are kept once with a single warning. The result is RNCP1BC01, RNCP1BC02,
        ' RNCP1BC03.
        Assert.Equal("Formation 'F1' : le code bloc 'RNCP1BC01' était présent plusieurs fois ; un seul exemplaire a été conservé.", avertissements.Single())
        Dim extras = racine...<formation>.First().<extras>.Single().Elements().ToList()
        ' The new block entries are inserted after resume-contenu and before the existing
        ' categorisation-offre.
        Assert.Equal({"resume-contenu", "blocs-competences", "blocs-modifiables", "categorisation-offre"}, extras.Select(Function(e) e.@info))
        Assert.Equal({"RNCP1BC01", "RNCP1BC02", "RNCP1BC03"}, extras(1).Elements().Select(Function(e) e.Value))
        ' F2 had no extras element. It now has one holding only blocs-competences, even though an
        ' error was also reported for it.
        Assert.Equal("blocs-competences", racine...<formation>(1).<extras>.Single().Elements().Single().@info)
    End Sub

    <Theory>
    <InlineData("CPF200", " ABC ", "")>
    <InlineData("cpf200", "AB", "' : categorisation-offre doit contenir 3 caractères.")>
    <InlineData("CPF200", Nothing, "' : categorisation-offre est obligatoire pour CPF200.")>
    <InlineData("CPF201", "ABC", "' : categorisation-offre ne peut être utilisée que pour une certification CPF200.")>
    Public Sub CategorisationOffreReserveeAuCpf200(code As String, valeur As String, attendu As String)
        ' When valeur is Nothing the embedded expression adds nothing, leaving extras empty. " ABC
        ' " passes (no error expected), and "cpf200" in lower case is still treated as CPF200, so
        ' only the length of "AB" is reported.
        Dim racine = <lheo><formation numero="F"><certification><code-CPF><%= code %></code-CPF></certification>
                         <extras info="formation"><%= If(valeur Is Nothing, Nothing, <extra info="categorisation-offre"><%= valeur %></extra>) %></extras>
                     </formation></lheo>
        Dim erreurs As New List(Of String)

        Appeler("ValiderCategorisationOffre", racine, erreurs)

        ' The formation number is "F", so each expected message is "Formation 'F" followed by the
        ' case suffix. An empty suffix means no error.
        Assert.Equal(If(attendu = "", {}, {"Formation 'F" & attendu}), erreurs)
    End Sub

    <Fact>
    Public Sub NormalisationIso88591()
        ' <a> mixes Latin-1 letters with typographic signs. <b> is CDATA with curly quotes, a
        ' bullet and a non-breaking space (160). <c> needs nothing. <d> holds a check mark that
        ' normalisation leaves in place.
        Dim racine = <lheo><a>L’été – « oui » … Œuvre 5 €</a><b><%= New XCData(ChrW(&H201C) & "x" & ChrW(&H201D) & " • y" & ChrW(160) & "z") %></b><c>déjà bon</c><d>coché ✓</d></lheo>
        Dim avertissements As New List(Of String), erreurs As New List(Of String)

        ' Normalisation runs first, so validation sees only what normalisation could not replace:
        ' the check mark in <d>.
        Appeler("NormaliserCaracteresPourIso88591", racine, avertissements)
        Appeler("ValiderEncodageIso88591", racine, erreurs)

        Assert.Equal("L'été - « oui » ... OEuvre 5 EUR", racine.<a>.Value)
        Assert.Equal("""x"" - y z", DirectCast(racine.<b>.Nodes().Single(), XCData).Value)
        ' Two texts changed (<a> and <b>); <c> and <d> are untouched, so the count is 2.
        Assert.StartsWith("2 contenu(s) texte ont été normalisés", avertissements.Single())
        Assert.Equal("Un caractère incompatible avec ISO-8859-1 subsiste dans la balise <d>.", erreurs.Single())
    End Sub

    <Theory>
    <InlineData("98765432100015;98765432100015", SiretEnregistre, True, "SIRET XML : 98765432100015")>
    <InlineData("98765432100015;11122233300044", SiretEnregistre, False, "SIRET XML détecté(s) : 98765432100015, 11122233300044" & vbCrLf & "Au moins un SIRET du XML ne correspond pas")>
    <InlineData("", SiretEnregistre, False, "SIRET XML : aucun SIRET détecté.")>
    <InlineData("98765432100015", "", False, "Le SIRET de référence n'est pas disponible")>
    Public Sub ControleSiretDuXmlEcrit(sirets As String, reference As String, attendu As Boolean, rapportAttendu As String)
        Dim chemin = Path.Combine(dossier, "siret.xml")
        ' One formation per non-empty entry; the empty case produces an offres element with no
        ' siret at all.
        Dim racine = <lheo><offres><%= From s In sirets.Split({";"c}, StringSplitOptions.RemoveEmptyEntries) Select <formation><siret><%= s %></siret></formation> %></offres></lheo>
        racine.Save(chemin)
        ' Slots 2 and 3 are ByRef outputs passed in as Nothing. After the call, slot 2 holds the
        ' report text that is checked.
        Dim arguments As Object() = {chemin, reference, Nothing, Nothing}

        Assert.Equal(attendu, Appeler("ControlerSiretXml", arguments))
        ' Duplicate identical SIRETs are reported once and accepted. An empty reference makes the
        ' check fail even when the XML SIRET would match.
        Assert.Contains(rapportAttendu, CStr(arguments(2)))
    End Sub

    <Theory>
    <InlineData("69001", True)>
    <InlineData("6900", False)>
    Public Sub ValidationXsdDuFichierEcrit(codePostal As String, attendu As Boolean)
        Dim chemin = Path.Combine(dossier, "xsd.xml")
        File.WriteAllText(chemin,
            "<lheo xmlns=""http://www.lheo.org/2.2""><offres><formation numero=""F""><intitule-formation>T</intitule-formation>" &
            "<siret>98765432100015</siret><action numero=""A""><lieu-de-formation><adresse numero=""ADR-1"">" &
            "<codepostal>" & codePostal & "</codepostal></adresse></lieu-de-formation></action></formation></offres></lheo>")
        ' Slot 2 receives the validation messages by reference.
        Dim arguments As Object() = {chemin, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "edof_renrodor_v15_strict.xsd"), Nothing}

        Assert.Equal(attendu, Appeler("ValiderXmlAvecXsd", arguments))
        If attendu Then
            Assert.Equal("", arguments(2))
        Else
            Assert.StartsWith("[ERREUR XSD] - Ligne 1", CStr(arguments(2)))
            Assert.Contains("codepostal", CStr(arguments(2)))
        End If
    End Sub

End Class
