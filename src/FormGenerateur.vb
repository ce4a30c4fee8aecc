' Converts a fixed-layout Excel catalogue (sheet Formation_client) into an ISO-8859-1 XML file for
' EDOF. The conversion is driven by an XML template whose element texts and attribute values name
' Excel columns. The generate handler first checks the bundled resources and compares the sheet's
' header row with the bundled Excel model. It then drops the sample rows and expands the template
' per training through GenererElements, before rebuilding skills blocks, checking offer
' categorisation, and normalising and checking characters, with every check appending to shared
' error and warning lists. Any collected error stops generation before a file is written;
' otherwise the user picks a path, the file is saved, and the saved file is reread for a SIRET
' check (with a server alert on mismatch) and an XSD validation whose results fill the report box.
' richTextRuns must be reloaded from the workbook before GenererElements runs, because HTML
' columns look up their formatted segments there by cell address.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports ClosedXML.Excel

''' <summary>
''' The form's state between clicks is the chosen workbook path and the rich-text segments read
''' during the last generation; each click of the generate button rebuilds every other structure
''' from the files.
''' </summary>
Public Class FormGenerateur

    ''' <summary>
    ''' Path of the workbook chosen by the user; stays empty until btnChargerExcel_Click sets it,
    ''' and btnGenererXML_Click refuses to run while it is blank.
    ''' </summary>
    Private excelPath As String = ""

    ''' <summary>
    ''' The template's root holds, as its first child, the model block that is repeated per
    ''' training; the path is built from the application base directory, so the Ressources folder
    ''' must sit next to the executable.
    ''' </summary>
    Private ReadOnly xmlTemplatePath As String =
        Path.Combine(
            AppDomain.CurrentDomain.BaseDirectory,
            "Ressources",
            "structure_code_renrodor-formation.xml")

    ''' <summary>
    ''' The schema is only used after the XML has been saved, to validate the file as it exists on
    ''' disk.
    ''' </summary>
    Private ReadOnly xsdPath As String =
        Path.Combine(
            AppDomain.CurrentDomain.BaseDirectory,
            "Ressources",
            "edof_renrodor_v15_strict.xsd")

    ''' <summary>
    ''' Reference workbook whose Formation_client header row fixes the exact names, order and count
    ''' of columns that every user workbook must match.
    ''' </summary>
    Private ReadOnly excelTemplatePath As String =
        Path.Combine(
            AppDomain.CurrentDomain.BaseDirectory,
            "Ressources",
            "Modele_Catalogue_EDOF_RENRODOR.xlsx")

    ' Clé = référence "ADRESSE" (ex : "H13")
    ' Valeur = liste de segments bruts (déjà prêts pour EdofHtmlConverter.ConvertToEdofHtml).
    Private richTextRuns As Dictionary(Of String, List(Of EdofHtmlConverter.TextRun)) =
        New Dictionary(Of String, List(Of EdofHtmlConverter.TextRun))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Address receiving the form-encoded SIRET alert; it is computed once, when the form instance
    ''' is created.
    ''' </summary>
    Private ReadOnly UrlAlerteSiret As String = InformationsApplication.AdresseServeur("RENRODOR_SERVEUR_ALERTE_SIRET",
        "https://www.editeur-catalogue.example/wp-json/generateur-xml-edof-renrodor/v1/alert-siret")

    ''' <summary>
    ''' Milliseconds applied to both Timeout and ReadWriteTimeout of the alert request.
    ''' </summary>
    Private Const DelaiAlerteSiretMs As Integer = 7000

    ''' <summary>
    ''' Sample rows of the model workbook; they are matched case-sensitively against the trimmed
    ''' numero_formation, so a sample number typed with different casing is treated as real data.
    ''' </summary>
    Private Shared ReadOnly NumerosExemples As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.Ordinal) From {
            "EXEMPLE-RNCP-PRESENTIEL",
            "EXEMPLE-RS-DISTANCE",
            "EXEMPLE-CPF200-MIXTE"
        }

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides the template path controls, then moves the generate button up into the freed slot.
    ''' Example: with btnChargerXMLModele at Top 80 and btnGenererXML at Top 120, spacing is 40, the
    ''' button moves to 80, and the report box moves up 40 and grows 40, so its bottom edge stays
    ''' where it was.
    ''' </summary>
    Private Sub FormGenerateur_Load(sender As Object, e As EventArgs) Handles Me.Load

        txtCheminXMLModele.Text = xmlTemplatePath
        btnChargerXMLModele.Visible = False
        txtCheminXMLModele.Visible = False

        Dim spacing = btnGenererXML.Top - btnChargerXMLModele.Top

        ' A non-positive gap means the designer did not place the generate button below the hidden
        ' button, so the layout is left unchanged.
        If spacing > 0 Then
            btnGenererXML.Top = btnChargerXMLModele.Top
            txtErreurs.Top -= spacing
            txtErreurs.Height += spacing
        End If

    End Sub

    ''' <summary>
    ''' Clearing the report box drops results shown for a previously chosen workbook; richTextRuns
    ''' keeps its old content until the next generation reloads it.
    ''' </summary>
    Private Sub btnChargerExcel_Click(sender As Object, e As EventArgs) Handles btnChargerExcel.Click

        Using ofd As New OpenFileDialog()

            ofd.Filter = "Fichier Excel (*.xlsx)|*.xlsx"
            ofd.Title = "Sélectionner le catalogue Excel"

            If ofd.ShowDialog(Me) = DialogResult.OK Then
                excelPath = ofd.FileName
                txtCheminFichier.Text = excelPath
                txtErreurs.Clear()
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Runs the whole pipeline: resource checks, sheet checks, XML construction, and business
    ''' checks that only add to erreurs. After that it asks for a save path, writes the file,
    ''' reloads it for the SIRET and XSD checks, and builds the report. Anything thrown before the
    ''' save dialog means no file is written.
    ''' </summary>
    Private Sub btnGenererXML_Click(sender As Object, e As EventArgs) Handles btnGenererXML.Click

        Try

            txtErreurs.Clear()

            ' A blank path means no workbook has been picked yet; only a warning dialog is shown
            ' and the report box has just been cleared.
            If String.IsNullOrWhiteSpace(excelPath) Then
                MessageBox.Show(
                    "Veuillez charger le fichier Excel.",
                    "Fichier manquant",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' A workbook deleted after selection is thrown, so the generic Catch puts the full
            ' exception text into the report box.
            If Not File.Exists(excelPath) Then
                Throw New FileNotFoundException("Le fichier Excel est introuvable.", excelPath)
            End If

            ' A missing XML template or XSD is reported in both the report box and a dialog
            ' instead of being thrown, so the user sees the expected path rather than a stack
            ' trace.
            If Not File.Exists(xmlTemplatePath) Then

                txtErreurs.Text =
                "RESSOURCE EDOF MANQUANTE :" & vbCrLf &
                xmlTemplatePath & vbCrLf & vbCrLf &
                "Veuillez réparer ou réinstaller l'application."

                MessageBox.Show(
                "Le modèle XML EDOF nécessaire à cette version du logiciel est introuvable." & vbCrLf & vbCrLf &
                "Fichier attendu :" & vbCrLf &
                xmlTemplatePath & vbCrLf & vbCrLf &
                "Veuillez réparer ou réinstaller l'application.",
                "Ressource EDOF manquante",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

                Exit Sub
            End If

            If Not File.Exists(xsdPath) Then

                txtErreurs.Text =
                "RESSOURCE EDOF MANQUANTE :" & vbCrLf &
                xsdPath & vbCrLf & vbCrLf &
                "Veuillez réparer ou réinstaller l'application."

                MessageBox.Show(
                "Le schéma XSD EDOF nécessaire à cette version du logiciel est introuvable." & vbCrLf & vbCrLf &
                "Fichier attendu :" & vbCrLf &
                xsdPath & vbCrLf & vbCrLf &
                "Veuillez réparer ou réinstaller l'application.",
                "Ressource EDOF manquante",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

                Exit Sub
            End If

            ' Le modèle Excel utilisé comme référence structurelle est versionné avec
            ' l'application et installé dans le dossier Ressources avec le XML et le XSD EDOF.
            If Not File.Exists(excelTemplatePath) Then
                Throw New FileNotFoundException("Le modèle Excel structurel embarqué est introuvable.", excelTemplatePath)
            End If

            ' erreurs and warnings are shared by every validation helper below: any entry in
            ' erreurs cancels the save, while warnings are only listed in the final report.
            Dim warnings As New List(Of String)
            Dim erreurs As New List(Of String)
            Dim nomFichierPropose As String = ""
            Dim reconstructedRoot As XElement

            ' Étape 1 : lire les segments rich text (titre, objectifs, prérequis, etc.)
            ' de la feuille Formation_client avant toute validation.
            richTextRuns = EdofHtmlConverter.ReadRichTextRuns(excelPath, "Formation_client")

            ' ClosedXML opens the workbook again after the rich-text pass; every row and cell
            ' object used below belongs to this instance, so all cell reads, including the
            ' proposed file name, must happen before End Using.
            Using workbook As New XLWorkbook(excelPath)

                ' Les chemins de catalogue suivants travaillent exclusivement sur Formation_client.
                Dim ws = workbook.Worksheet("Formation_client")

                ' Throws InvalidDataException on any layout difference, which lets the header
                ' dictionary below assume the model's column set.
                ValiderStructureClasseur(ws)

                Dim headers = ConstruireDictionnaireEntetes(ws)

                ' RowsUsed returns only rows containing data, and Skip(1) drops the first of them
                ' as the header row.
                Dim used = ws.RangeUsed()

                If used Is Nothing Then
                    Throw New InvalidOperationException("La première feuille Excel est vide.")
                End If

                ' Les trois lignes EXEMPLE-* servent uniquement de modèle humain.
                ' Elles ne sont jamais exportées dans le XML.
                Dim lignes = used.RowsUsed().Skip(1).ToList()

                ' Sample filtering only happens when the column exists; a missing column is later
                ' reported as an error by ValiderLignesAvecDonneesSansFormation.
                If headers.ContainsKey("numero_formation") Then
                    lignes = lignes.Where(Function(r) Not NumerosExemples.Contains(LireValeurCellule(r, headers, "numero_formation"))).ToList()
                End If

                ' Example: a workbook holding only the three EXEMPLE-* rows leaves zero rows here
                ' and aborts with this message.
                If lignes.Count = 0 Then
                    Throw New InvalidOperationException("Aucune formation réelle n'est présente : les trois lignes EXEMPLE-* sont uniquement pédagogiques.")
                End If

                ' Both checks only append to erreurs, so generation continues and every problem is
                ' listed together in one refusal.
                ValiderLignesAvecDonneesSansFormation(lignes, headers, erreurs)
                ValiderResumeContenu(lignes, headers, erreurs)

                Dim templateDoc = XDocument.Load(xmlTemplatePath)
                Dim templateRoot = templateDoc.Root

                If templateRoot Is Nothing Then
                    Throw New InvalidOperationException("Le modèle XML ne possède pas d'élément racine.")
                End If

                ' Only the first child of the template root serves as the repeating model; any
                ' later siblings in the template are not carried into the output.
                Dim modeleBloc = templateRoot.Elements().FirstOrDefault()

                If modeleBloc Is Nothing Then
                    Throw New InvalidOperationException("Le modèle XML ne contient pas le bloc attendu sous l'élément racine.")
                End If

                ' Yields one element per distinct pivot value, filled recursively from the rows of
                ' that value.
                Dim nouvellesBalises = GenererElements(modeleBloc, lignes, headers)

                ' La racine est régénérée : seuls les attributs classiques sont reportés,
                ' les déclarations d'espace de noms sont ignorées.
                reconstructedRoot = New XElement(templateRoot.Name)

                ' Literal attribute values of the template root are kept as they are, while
                ' namespace declarations are skipped; the element names already carry their
                ' namespace.
                For Each attribute In templateRoot.Attributes()
                    If attribute.IsNamespaceDeclaration Then
                        Continue For
                    End If
                    reconstructedRoot.SetAttributeValue(attribute.Name, attribute.Value)
                Next

                For Each balise In nouvellesBalises
                    reconstructedRoot.Add(balise)
                Next

                ' Must run after the tree is assembled, because it locates formation elements and
                ' their certification children produced by GenererElements and inserts skills
                ' blocks into them.
                MettreAJourBlocsCompetencesV15(
                    reconstructedRoot,
                    lignes,
                    headers,
                    erreurs,
                    warnings)

                ' Runs after the skills-block pass and reads the same extras info=formation
                ' element that the previous step may have created.
                ValiderCategorisationOffre(
                    reconstructedRoot,
                    erreurs)

                ' Normalisation comes before the encoding check, so typographic characters that
                ' have a replacement are only warned about instead of becoming errors.
                NormaliserCaracteresPourIso88591(
                    reconstructedRoot,
                    warnings)

                ' Any text still unencodable after normalisation becomes an error here, which
                ' cancels the save before the writer could fail halfway.
                ValiderEncodageIso88591(
                    reconstructedRoot,
                    erreurs)

                ' Computed inside the Using block because it reads a cell from the still-open
                ' workbook.
                nomFichierPropose = ConstruireNomFichierPropose(lignes, headers)

            End Using

            ' Each error is shown as a dash-prefixed line; the save dialog is never reached in
            ' this case.
            If erreurs.Count > 0 Then
                ' REFUS SEC : la régénération n'écrit strictement rien.
                ' Aucun fichier rempli d'erreurs n'est laissé sur le disque,
                ' ce qui évite tout import accidentel.
                txtErreurs.Text =
                "GÉNÉRATION ANNULÉE :" & vbCrLf &
                String.Join(vbCrLf, erreurs.Select(Function(erreur) "- " & erreur))

                MessageBox.Show(
                    "Le XML n'a pas été créé, car des incohérences ont été détectées." & vbCrLf & vbCrLf &
                    "Consultez la zone de rapport du logiciel.",
                    "Contrôles EDOF",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)

                Exit Sub
            End If

            Dim xmlPath As String

            Using saveDialog As New SaveFileDialog()

                saveDialog.Title = "Enregistrer le fichier XML généré"
                saveDialog.Filter = "Fichier XML (*.xml)|*.xml"
                saveDialog.DefaultExt = "xml"
                saveDialog.AddExtension = True
                saveDialog.OverwritePrompt = True

                ' The dialog opens in the workbook's folder with the proposed name; cancelling
                ' exits before anything is written.
                saveDialog.InitialDirectory = Path.GetDirectoryName(excelPath)
                saveDialog.FileName = nomFichierPropose

                If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Exit Sub
                End If

                xmlPath = saveDialog.FileName

            End Using

            ' Encodage imposé : ISO-8859-1 (page de codes 28591).
            Dim encodageIso88591 As Encoding =
                Encoding.GetEncoding(
                    28591,
                    EncoderFallback.ExceptionFallback,
                    DecoderFallback.ExceptionFallback)

            ' Indentation and CRLF line endings are applied with the strict Latin-1 encoding built
            ' above; its ExceptionFallback makes an unencodable character raise
            ' EncoderFallbackException during writing instead of becoming '?', and the first Catch
            ' handles it.
            Dim settings As New XmlWriterSettings With {
                .Indent = True,
                .Encoding = encodageIso88591,
                .NewLineChars = vbCrLf,
                .NewLineHandling = NewLineHandling.Replace,
                .OmitXmlDeclaration = False
            }

            ' La déclaration XML doit annoncer l'encodage réellement utilisé.
            Dim finalDocument As New XDocument(
                New XDeclaration("1.0", "ISO-8859-1", Nothing),
                reconstructedRoot)

            ' XmlWriter.Create overwrites the chosen file; the replacement has already been
            ' confirmed by OverwritePrompt in the dialog.
            Using writer = XmlWriter.Create(xmlPath, settings)
                finalDocument.Save(writer)
            End Using

            ' From here on the file exists on disk: both the SIRET and XSD checks reload it, and
            ' neither deletes it when it fails.
            Dim rapportSiret As String = ""
            Dim siretReference As String = GestionLicence.ObtenirSiret()
            Dim siretsDetectesXml As New List(Of String)
            ' siretsDetectesXml is filled by the check, so the alert can send the exact values
            ' found in the file.
            Dim contrainteSiretOk As Boolean = ControlerSiretXml(xmlPath, siretReference, rapportSiret, siretsDetectesXml)
            Dim alerteSiretEnvoyee As Boolean = False
            Dim rapportAlerteSiret As String = ""

            ' The alert is attempted only when the SIRET check fails; its result changes the
            ' report and dialog text but not the saved file.
            If Not contrainteSiretOk Then
                alerteSiretEnvoyee = EnvoyerAlerteSiretServeur(siretReference, siretsDetectesXml, Path.GetFileName(xmlPath), rapportAlerteSiret)
            End If

            ' Validation XSD finale : la réponse n'est pas un simple message de succès ;
            ' elle prend en compte SIRET et XSD pour produire un statut exploitable dans la zone de rapport.
            Dim rapportValidationXsd As String = ""
            ' Validates the bytes written to disk rather than the in-memory tree, so the check
            ' sees exactly what EDOF will import.
            Dim validationOk As Boolean = ValiderXmlAvecXsd(xmlPath, xsdPath, rapportValidationXsd)

            ' Report order: generation status, SIRET status and detail, alert outcome and server
            ' message, pre-validation warnings, then the XSD outcome with its detailed messages.
            Dim rapportGlobal As New StringBuilder
            rapportGlobal.AppendLine("GÉNÉRATION XML : OK")
            rapportGlobal.AppendLine()
            If contrainteSiretOk Then
                rapportGlobal.AppendLine("CONTRÔLE SIRET : OK")
            Else
                rapportGlobal.AppendLine("CONTRÔLE SIRET : ALERTE")
            End If
            rapportGlobal.AppendLine(rapportSiret)

            If Not contrainteSiretOk Then
                If alerteSiretEnvoyee Then
                    rapportGlobal.AppendLine("ALERTE SERVEUR RENRODOR : TRANSMISE")
                Else
                    rapportGlobal.AppendLine("ALERTE SERVEUR RENRODOR : NON TRANSMISE")
                End If
                If Not String.IsNullOrWhiteSpace(rapportAlerteSiret) Then
                    rapportGlobal.AppendLine(rapportAlerteSiret)
                End If
            End If

            rapportGlobal.AppendLine()

            If warnings.Count > 0 Then
                rapportGlobal.AppendLine("AVERTISSEMENT(S) AVANT VALIDATION :")
                For Each item In warnings
                    rapportGlobal.AppendLine("- " & item)
                Next
                rapportGlobal.AppendLine()
            End If


            If validationOk Then
                rapportGlobal.AppendLine("VALIDATION XSD : OK")
                rapportGlobal.AppendLine("Le fichier XML est conforme au schéma EDOF intégré.")
            Else
                rapportGlobal.AppendLine("VALIDATION XSD : ÉCHEC")
                rapportGlobal.AppendLine()
                rapportGlobal.Append(rapportValidationXsd)
            End If

            txtErreurs.Text = rapportGlobal.ToString()

            ' The four branches cover every combination of XSD and SIRET results; only full
            ' success uses the information icon, the others warn while stating that the file was
            ' kept.
            If validationOk AndAlso contrainteSiretOk Then
                MessageBox.Show(
                "XML généré avec succès." & vbCrLf & vbCrLf &
                "Contrôle SIRET : OK" & vbCrLf &
                "Validation XSD : OK" & vbCrLf & vbCrLf &
                xmlPath,
                "Génération terminée",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            ElseIf validationOk AndAlso Not contrainteSiretOk Then
                ' Le XML EDOF est structurellement valide, mais le contrôle métier SIRET est volontairement séparé.
                ' L'utilisateur peut donc conserver le fichier après une alerte explicite, sans masquer la conformité XSD.
                MessageBox.Show(
                "Le XML a été généré et il est conforme au XSD EDOF," & vbCrLf &
                "mais le contrôle SIRET a détecté une anomalie." & vbCrLf & vbCrLf &
                rapportSiret & vbCrLf & vbCrLf &
                If(alerteSiretEnvoyee, "Une alerte a été transmise au serveur RENRODOR.", "L'alerte n'a pas pu être transmise au serveur RENRODOR.") & vbCrLf & vbCrLf &
                "Vérifiez les données avant l'import EDOF." & vbCrLf & vbCrLf &
                "Le fichier XML a été conservé :" & vbCrLf &
                xmlPath,
                "Alerte SIRET",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            ElseIf Not validationOk AndAlso contrainteSiretOk Then
                MessageBox.Show(
                "Le XML a bien été généré, mais il n'est pas conforme au XSD EDOF." & vbCrLf & vbCrLf &
                "Contrôle SIRET : OK" & vbCrLf & vbCrLf &
                "Consultez la zone de rapport pour le détail des erreurs XSD." & vbCrLf & vbCrLf &
                "Le fichier XML a été conservé :" & vbCrLf &
                xmlPath,
                "Validation XSD en échec",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Else
                MessageBox.Show(
                "Le XML a bien été généré, mais deux contrôles nécessitent votre attention :" & vbCrLf & vbCrLf &
                "- Contrôle SIRET : ALERTE" & vbCrLf &
                "- Validation XSD : ÉCHEC" & vbCrLf & vbCrLf &
                rapportSiret & vbCrLf & vbCrLf &
                If(alerteSiretEnvoyee, "Une alerte a été transmise au serveur RENRODOR.", "L'alerte n'a pas pu être transmise au serveur RENRODOR.") & vbCrLf & vbCrLf &
                "Consultez la zone de rapport pour le détail des erreurs XSD." & vbCrLf & vbCrLf &
                "Le fichier XML a été conservé :" & vbCrLf &
                xmlPath,
                "Contrôles en alerte",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            End If

        Catch ex As System.Text.EncoderFallbackException

            ' The full exception text, stack included, goes to the report box for diagnosis, and
            ' the dialog explains the encoding cause.
            txtErreurs.Text = ex.ToString()

            MessageBox.Show(
                "Le XML contient au moins un caractère incompatible avec ISO-8859-1." & vbCrLf &
                "Le fichier n'a pas été créé.",
                "Erreur d'encodage",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

        Catch ex As Exception

            ' Every other failure ends here, including the FileNotFoundException and
            ' InvalidDataException thrown above for missing files or a wrong sheet layout.
            txtErreurs.Text = ex.ToString()

            MessageBox.Show(
                "Une erreur a empêché la génération du XML." & vbCrLf &
                "Consultez la zone de rapport du logiciel.",
                "Erreur",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Maps each trimmed, non-blank header of row 1 to its 1-based column number, ignoring case.
    ''' Example: 'numero_formation' in column A and 'Numero_Formation' in column C collide and
    ''' throw. An empty sheet yields an empty dictionary, so every later LireValeurCellule call
    ''' returns an empty string.
    ''' </summary>
    Private Function ConstruireDictionnaireEntetes(ws As IXLWorksheet) As Dictionary(Of String, Integer)

        Dim dict As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim lastCol = ws.LastColumnUsed()

        If lastCol Is Nothing Then Return dict

        Dim headerRow = ws.Row(1)

        For col As Integer = 1 To lastCol.ColumnNumber()

            Dim valeur As String = headerRow.Cell(col).GetString().Trim()

            If valeur = "" Then Continue For

            If dict.ContainsKey(valeur) Then
                Throw New IO.InvalidDataException(
                    "L'en-tête Excel '" & valeur &
                    "' est présent plusieurs fois (dont la colonne " & col.ToString() & "). " &
                    "Chaque colonne doit avoir un nom unique.")
            End If

            dict.Add(valeur, col)

        Next

        Return dict

    End Function

    ''' <summary>
    ''' Compares the user sheet's header row with the bundled model, which must itself have exactly
    ''' 114 columns. Missing and extra names are compared ignoring case, but the position check is
    ''' ordinal, so a header differing only by case passes the name checks and is reported as an
    ''' order error. Blank headers are ignored as extras and duplicates but still count toward the
    ''' column total.
    ''' </summary>
    Private Sub ValiderStructureClasseur(ws As IXLWorksheet)

        Dim entetes = LireEntetesOrdonnees(ws)
        Dim entetesReference As List(Of String)

        ' The model workbook is opened and closed on each validation, so a replaced model file
        ' takes effect without restarting.
        Using modele As New XLWorkbook(excelTemplatePath)
            entetesReference = LireEntetesOrdonnees(modele.Worksheet("Formation_client"))
        End Using

        Dim doublons = entetes.
            GroupBy(Function(v) v, StringComparer.OrdinalIgnoreCase).
            Where(Function(g) Not String.IsNullOrWhiteSpace(g.Key) AndAlso g.Count() > 1).
            Select(Function(g) g.Key).
            ToList()
        Dim manquantes = entetesReference.Except(entetes, StringComparer.OrdinalIgnoreCase).ToList()
        Dim supplémentaires = entetes.Except(entetesReference, StringComparer.OrdinalIgnoreCase).Where(Function(v) Not String.IsNullOrWhiteSpace(v)).ToList()
        Dim erreursOrdre As New List(Of String)

        ' Only positions present in both lists are compared; a length difference shows up through
        ' the counts in the first message line.
        For i As Integer = 0 To Math.Min(entetesReference.Count, entetes.Count) - 1
            If Not String.Equals(entetesReference(i), entetes(i), StringComparison.Ordinal) Then
                erreursOrdre.Add("colonne " & (i + 1).ToString() & " : attendu '" & entetesReference(i) & "', trouvé '" & entetes(i) & "'")
            End If
        Next

        ' Any single condition fails the whole check, and the message gathers every category found
        ' so the user can fix everything in one pass.
        If entetesReference.Count <> 114 OrElse entetes.Count <> entetesReference.Count OrElse doublons.Count > 0 OrElse manquantes.Count > 0 OrElse supplémentaires.Count > 0 OrElse erreursOrdre.Count > 0 Then
            Dim messageStructure As New List(Of String)
            messageStructure.Add("Structure Excel non conforme (attendu : " & entetesReference.Count.ToString() & " colonnes, trouvé : " & entetes.Count.ToString() & ").")
            If manquantes.Count > 0 Then messageStructure.Add("Colonnes manquantes : " & String.Join(", ", manquantes))
            If supplémentaires.Count > 0 Then messageStructure.Add("Colonnes supplémentaires : " & String.Join(", ", supplémentaires))
            If doublons.Count > 0 Then messageStructure.Add("En-têtes en doublon : " & String.Join(", ", doublons))
            ' Only the first ten order mismatches are listed; the rest are dropped from the
            ' message.
            If erreursOrdre.Count > 0 Then messageStructure.Add("Ordre incorrect : " & String.Join(" ; ", erreursOrdre.Take(10)))
            Throw New IO.InvalidDataException(String.Join(vbCrLf, messageStructure))
        End If

    End Sub

    ''' <summary>
    ''' Returns every cell of row 1 up to the last used column, with blanks kept as empty strings,
    ''' so gaps keep their positions for the order comparison.
    ''' </summary>
    Private Function LireEntetesOrdonnees(ws As IXLWorksheet) As List(Of String)

        Dim lastCol = ws.LastColumnUsed()

        If lastCol Is Nothing Then Return New List(Of String)

        Return Enumerable.
            Range(1, lastCol.ColumnNumber()).
            Select(Function(i) ws.Cell(1, i).GetString().Trim()).
            ToList()

    End Function

    ''' <summary>
    ''' Reports each remaining row whose numero_formation is empty; RowsUsed has already excluded
    ''' blank rows, so such a row holds other data, and the pivot grouping in GenererElements could
    ''' otherwise leave it out without notice.
    ''' </summary>
    Private Sub ValiderLignesAvecDonneesSansFormation(lignes As List(Of IXLRangeRow), headers As Dictionary(Of String, Integer), erreurs As List(Of String))

        If Not headers.ContainsKey("numero_formation") Then
            erreurs.Add("La colonne Excel 'numero_formation' est absente.")
            Return
        End If

        For Each ligne In lignes

            Dim numeroFormation = LireValeurCellule(ligne, headers, "numero_formation")

            If numeroFormation = "" Then
                ' RangeAddress gives the sheet row number, which is the number the user sees in
                ' Excel.
                Dim numeroLigne As Integer = ligne.RangeAddress.FirstAddress.RowNumber
                erreurs.Add("Ligne Excel " & numeroLigne.ToString() & " : des données sont présentes, mais 'numero_formation' est vide.")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Line breaks are normalised to a single LF before counting, so a CRLF inside the cell counts
    ''' as one character. Example: 249 letters plus one CRLF gives length 250, accepted, while 251
    ''' letters are refused. The check is skipped entirely when the column is absent.
    ''' </summary>
    Private Sub ValiderResumeContenu(lignes As List(Of IXLRangeRow), headers As Dictionary(Of String, Integer), erreurs As List(Of String))

        If headers.ContainsKey("extra-info-point-fort_formation") Then

            For Each ligne In lignes

                Dim [resume] = ligne.Cell(headers("extra-info-point-fort_formation")).GetString().
                    Replace(vbCrLf, vbLf).
                    Replace(vbCr, vbLf).
                    Trim()

                ' EDOF limite strictement le résumé à 250 caractères.
                If [resume].Length > 250 Then
                    erreurs.Add("Ligne Excel " & ligne.RangeAddress.FirstAddress.RowNumber.ToString() &
                                " : resume-contenu dépasse 250 caractères visibles (" & [resume].Length.ToString() & ").")
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Expands one template element for the given rows. If the template's numero attribute names a
    ''' header, that column is the pivot and each distinct non-empty value yields one element;
    ''' otherwise all rows form one group. Leaf children whose text names a column receive that
    ''' cell's value, and children with their own elements recurse with the group's rows.
    ''' </summary>
    Private Function GenererElements(modele As XElement, lignes As List(Of IXLRangeRow), headers As Dictionary(Of String, Integer)) As List(Of XElement)

        Dim resultat As New List(Of XElement)
        Dim clefPivot As String = Nothing

        Dim numeroAttribute = modele.Attribute("numero")

        If numeroAttribute IsNot Nothing Then
            Dim valeurClePivot = numeroAttribute.Value.Trim()

            If headers.ContainsKey(valeurClePivot) Then
                clefPivot = valeurClePivot
            End If
        End If

        Dim groupes As IEnumerable(Of IGrouping(Of String, IXLRangeRow))

        ' Example: with pivot numero_formation and rows F1, F1, F2 and one blank, two groups are
        ' produced (F1 with two rows, F2 with one), and the blank row produces no element.
        If clefPivot IsNot Nothing Then
            ' Les lignes sans valeur pour la clé pivot ne forment aucun groupe.
            groupes = lignes.
                GroupBy(Function(r)
                            Dim valeurCle = LireValeurCellule(r, headers, clefPivot)
                            If valeurCle <> "" Then Return valeurCle
                            Return Nothing
                        End Function).
                Where(Function(g) g.Key IsNot Nothing)
        Else
            ' Without a pivot, every row shares the key "", so one group and one element come from
            ' the first row.
            groupes = lignes.GroupBy(Function(r) "")
        End If

        For Each groupe In groupes

            ' 🔒 UNE formation = une ligne Excel
            Dim ligne = groupe.First()

            ' Only the first row of a group feeds this element's attributes and leaf values; the
            ' other rows of the group matter only to nested template blocks through the recursive
            ' call.
            Dim newElement As New XElement(modele.Name)
            AppliquerAttributs(modele, newElement, ligne, headers)

            For Each enfant In modele.Elements()

                ' A leaf whose text names a column becomes that cell's value; a leaf naming no
                ' column, or whose cell is empty, is omitted instead of being copied.
                If Not enfant.HasElements Then

                    Dim nom = enfant.Value.Trim()

                    If headers.ContainsKey(nom) Then
                        Dim valeur = LireValeurCellule(ligne, headers, nom)
                        If valeur <> "" Then
                            Dim childElement As New XElement(enfant.Name)

                            ' Colonnes HTML : contenu converti en HTML EDOF dans un CDATA.
                            If EdofHtmlConverter.HtmlColumns.Contains(nom) Then
                                ' The cell is read again to get its sheet address, because
                                ' richTextRuns is keyed by the address, for example "H13" for
                                ' column H, row 13.
                                Dim cell = ligne.Cell(headers(nom))
                                Dim runs As List(Of EdofHtmlConverter.TextRun) = Nothing
                                ' Référence unique "<L><n>" : c'est le seul discriminateur fiable,
                                ' l'index de rangée IXLRangeRow étant relatif à la zone utilisée.
                                Dim cellRef = cell.Address.ColumnLetter & cell.Address.RowNumber.ToString()

                                ' Without formatted segments for this address, the trimmed plain
                                ' value becomes a single unformatted run, so the HTML conversion
                                ' still applies.
                                If Not richTextRuns.TryGetValue(cellRef, runs) Then
                                    runs = New List(Of EdofHtmlConverter.TextRun) From {
                                        New EdofHtmlConverter.TextRun With {.Text = valeur}
                                    }
                                End If

                                EdofHtmlConverter.AddCDataPreservingTerminator(
                                    childElement,
                                    EdofHtmlConverter.ConvertToEdofHtml(runs))
                            Else
                                childElement.Add(New XText(valeur))
                            End If

                            ' Attributes are applied after the content, using the same
                            ' column-or-literal rule as for the parent element.
                            AppliquerAttributs(enfant, childElement, ligne, headers)

                            newElement.Add(childElement)
                        End If
                    End If

                Else

                    ' Passes all rows of the current group, so a nested block with its own numero
                    ' pivot can yield one child per distinct value among them; a nested block
                    ' without a pivot again uses only the first row.
                    Dim enfants = GenererElements(enfant, groupe.ToList(), headers)
                    For Each e In enfants
                        newElement.Add(e)
                    Next

                End If

            Next

            ' An element that received no child element is discarded even if attributes were set,
            ' so a record whose mapped cells are all empty disappears from the output.
            If newElement.HasElements Then
                resultat.Add(newElement)
            End If

        Next

        Return resultat

    End Function

    ''' <summary>
    ''' Template attribute values are read as column names. Example: numero="numero_formation"
    ''' copies the trimmed cell and omits the attribute if the cell is blank, whereas a value
    ''' matching no header, such as "1", is copied literally.
    ''' </summary>
    Private Sub AppliquerAttributs(modele As XElement, destination As XElement, ligne As IXLRangeRow, headers As Dictionary(Of String, Integer))
        For Each attribute In modele.Attributes()
            ' Les déclarations d'espace de noms ne sont pas recopiées.
            If attribute.IsNamespaceDeclaration Then
                Continue For
            End If

            Dim nomAttribut = attribute.Value.Trim()
            If headers.ContainsKey(nomAttribut) Then
                Dim valeur = LireValeurCellule(ligne, headers, nomAttribut)
                If valeur <> "" Then
                    destination.SetAttributeValue(attribute.Name, valeur)
                End If
            Else
                destination.SetAttributeValue(attribute.Name, attribute.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' An absent column reads as an empty string, so callers treat a missing column and a blank
    ''' cell the same way.
    ''' </summary>
    Private Function LireValeurCellule(ligne As IXLRangeRow, headers As Dictionary(Of String, Integer), nomColonne As String) As String
        If Not headers.ContainsKey(nomColonne) Then Return ""
        Return ligne.Cell(headers(nomColonne)).GetString().Trim()
    End Function

    ''' <summary>
    ''' For each generated formation, gathers the skills-block codes of its Excel rows, validates
    ''' them against the certification's RNCP code, and rebuilds the blocs-competences extras and
    ''' the blocs-modifiables extra inside extras info=formation. Earlier blocks are removed first,
    ''' so running it twice on the same tree gives the same result.
    ''' </summary>
    Private Sub MettreAJourBlocsCompetencesV15(root As XElement,
                                      lignes As List(Of IXLRangeRow),
                                      headers As Dictionary(Of String, Integer),
                                      erreurs As List(Of String),
                                      avertissements As List(Of String))

        If Not headers.ContainsKey("numero_formation") Then
            erreurs.Add("La colonne Excel 'numero_formation' est absente.")
            Return
        End If

        ' Les colonnes de codes-bloc sont lues dynamiquement, dans l'ordre des colonnes du classeur.
        Dim colonnesBlocs As List(Of String) =
            headers.Keys.
            Where(Function(h) h.StartsWith("extra-info-code-bloc", StringComparison.OrdinalIgnoreCase) AndAlso h.EndsWith("_formation", StringComparison.OrdinalIgnoreCase)).
            OrderBy(Function(h) headers(h)).
            ToList()

        ' Only a warning: without these columns no codes are collected, so each formation's block
        ' extras are simply left out.
        If colonnesBlocs.Count = 0 Then avertissements.Add("Aucune colonne de type extra-info-code-bloc..._formation n'a été trouvée dans Excel.")

        ' Formations are found anywhere in the tree by local name, whatever namespace the template
        ' uses.
        Dim formations =
            root.Descendants().
            Where(Function(e) e.Name.LocalName = "formation").
            ToList()

        ' Les blocs sont regroupés dans un bloc info="blocs-competences"
        ' inséré après l'extra resume-contenu.
        For Each formation In formations

            Dim numeroFormation As String = ""

            If formation.Attribute("numero") IsNot Nothing Then
                numeroFormation = formation.Attribute("numero").Value.Trim()
            End If

            ' Rows are matched back to the generated element through its numero attribute and the
            ' numero_formation cell, ignoring case, so rows differing only by case in that column
            ' share one formation.
            Dim lignesFormation = lignes.
                Where(Function(l) String.Equals(LireValeurCellule(l, headers, "numero_formation"), numeroFormation, StringComparison.OrdinalIgnoreCase)).
                ToList()

            If lignesFormation.Count = 0 Then
                erreurs.Add("Formation '" & numeroFormation & "' : aucune ligne Excel correspondante.")
                Continue For
            End If

            Dim extras = formation.Elements().
                FirstOrDefault(Function(e) e.Name.LocalName = "extras" AndAlso PossedeInfo(e, "formation"))

            ' When the template produced no extras info=formation, one is created in the
            ' formation's namespace so the blocks have a parent.
            If extras Is Nothing Then
                extras = New XElement(formation.Name.Namespace + "extras", New XAttribute("info", "formation"))
                formation.Add(extras)
            End If

            ' Un ancien bloc issu d'une génération précédente n'est jamais conservé :
            ' il est supprimé puis reconstruit depuis l'Excel courant.
            For Each ancien In extras.Elements().
                Where(Function(e) PossedeInfo(e, "blocs-competences")).
                ToList()

                ancien.Remove()
            Next

            ' The blocs-modifiables extra is removed as well, because it is only re-added next to
            ' a freshly built block element.
            For Each ancien In extras.Elements().
                Where(Function(e) e.Name.LocalName = "extra" AndAlso PossedeInfo(e, "blocs-modifiables")).
                ToList()

                ancien.Remove()
            Next

            Dim blocs As New List(Of String)
            Dim blocsVus As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Example: a cell "rncp1bc01 ; RNCP1BC02" followed by a line break and "RNCP1BC01"
            ' splits on ';' and line breaks into RNCP1BC01, RNCP1BC02 and RNCP1BC01; the repeat
            ' triggers one warning and two codes are kept in that order.
            For Each ligne In lignesFormation

                For Each nomColonne In colonnesBlocs

                    Dim champ = LireValeurCellule(ligne, headers, nomColonne)

                    If champ = "" Then
                        Continue For
                    End If

                    ' Plusieurs lignes Excel peuvent décrire la même formation ; elles doivent
                    ' contribuer au même bloc EDOF sans créer deux <extra> identiques.
                    For Each bloc In champ.
                        Replace(vbCrLf, ";").
                        Replace(vbCr, ";").
                        Replace(vbLf, ";").
                        Split(";"c)

                        ' Codes are trimmed and uppercased, so 'rncp1bc01' and 'RNCP1BC01 ' are
                        ' the same code.
                        Dim blocUtilisateur = bloc.Trim().ToUpperInvariant()

                        If blocUtilisateur = "" Then
                            Continue For
                        End If

                        ' HashSet.Add returns False for a repeat, which keeps first-seen order in
                        ' blocs while warning on each repeat.
                        If blocsVus.Add(blocUtilisateur) Then
                            blocs.Add(blocUtilisateur)
                        Else
                            avertissements.Add(
                                "Formation '" & numeroFormation &
                                "' : le code bloc '" & blocUtilisateur &
                                "' était présent plusieurs fois ; un seul exemplaire a été conservé."
                            )
                        End If

                    Next

                Next

            Next

            ' The uppercased code-RNCP text of the certification, or empty when either element is
            ' absent.
            Dim codeRncp = LireCodeCertification(formation, "code-RNCP")

            If blocs.Count > 0 Then

                ' Des codes-bloc ne sont acceptés qu'avec une certification RNCP.
                If codeRncp = "" Then
                    erreurs.Add("Formation '" & numeroFormation & "' : des blocs sont renseignés alors que la certification n'est pas un code RNCP.")
                End If

                For Each bloc In blocs

                    ' The length limit is checked on the uppercased, trimmed code.
                    If bloc.Length > 40 Then
                        erreurs.Add("Formation '" & numeroFormation & "' : le code bloc '" & bloc & "' dépasse 40 caractères.")
                    End If

                    ' Example: with code RNCP123, the code RNCP123BC01 is accepted, while
                    ' RNCP124BC01 and RNCP1234BC01 are refused because neither starts with
                    ' RNCP123BC.
                    If codeRncp <> "" AndAlso Not bloc.StartsWith(codeRncp & "BC", StringComparison.OrdinalIgnoreCase) Then
                        erreurs.Add("Formation '" & numeroFormation & "' : le code bloc '" & bloc & "' ne correspond pas à la certification '" & codeRncp & "'.")
                    End If

                Next

                ' The block is built and inserted even when errors were just recorded; those
                ' errors already prevent the file from being written.
                Dim nvBloc = New XElement(
                    formation.Name.Namespace + "extras",
                    New XAttribute("info", "blocs-competences")
                )

                For Each bloc In blocs
                    nvBloc.Add(
                        New XElement(formation.Name.Namespace + "extra",
                            New XAttribute("info", "code-bloc"),
                            bloc
                        )
                    )
                Next

                ' Looks for the resume-contenu extra among the direct children of extras
                ' info=formation.
                Dim dernierExtra = extras.Elements().
                    FirstOrDefault(Function(element) element.Name.LocalName = "extra" AndAlso PossedeInfo(element, "resume-contenu"))

                ' L'ordre documenté des <extra> impose l'insertion immédiatement après
                ' le résumé, avant les blocs modifiables et les éventuelles extensions.
                If dernierExtra IsNot Nothing Then
                    dernierExtra.AddAfterSelf(nvBloc)
                Else
                    extras.AddFirst(nvBloc)
                End If

                ' Collects distinct non-empty values over all rows of the formation, ignoring
                ' case; two rows with '1' count once, while '0' and '1' count twice and are
                ' refused below.
                Dim valeursBlocsModifiables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                If headers.ContainsKey("extra-info-blocs-modifiables_formation") Then

                    For Each ligne In lignesFormation

                        Dim champ =
                            LireValeurCellule(
                                ligne,
                                headers,
                                "extra-info-blocs-modifiables_formation")

                        If champ <> "" Then
                            valeursBlocsModifiables.Add(champ)
                        End If

                    Next

                End If

                If valeursBlocsModifiables.Count > 1 Then
                    erreurs.Add(
                        "Formation '" & numeroFormation &
                        "' : plusieurs valeurs différentes sont présentes dans " &
                        "'extra-info-blocs-modifiables_formation'."
                    )
                ElseIf valeursBlocsModifiables.Count = 1 Then

                    Dim valeurBlocsModifiables =
                        valeursBlocsModifiables.First().Trim()

                    ' Only '0' or '1' after trimming is accepted, and the extra is placed right
                    ' after the new blocks element.
                    If valeurBlocsModifiables <> "0" AndAlso
                       valeurBlocsModifiables <> "1" Then

                        erreurs.Add(
                            "Formation '" & numeroFormation &
                            "' : blocs-modifiables doit valoir 0 ou 1."
                        )

                    Else

                        nvBloc.AddAfterSelf(
                            New XElement(
                                formation.Name.Namespace + "extra",
                                New XAttribute("info", "blocs-modifiables"),
                                valeurBlocsModifiables
                            )
                        )

                    End If

                End If

            ElseIf headers.ContainsKey("extra-info-blocs-modifiables_formation") Then
                ' With no code collected, any non-empty blocs-modifiables cell among the
                ' formation's rows is an error; FirstOrDefault returns Nothing when every cell is
                ' empty.
                If lignesFormation.Select(Function(l) LireValeurCellule(l, headers, "extra-info-blocs-modifiables_formation")).FirstOrDefault(Function(v) v <> "") IsNot Nothing Then
                    erreurs.Add("Formation '" & numeroFormation & "' : blocs-modifiables est renseigné sans code bloc.")
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Compares the trimmed info attribute with the expected value, ignoring case; an element
    ''' without info never matches.
    ''' </summary>
    Private Function PossedeInfo(element As XElement, valeurAttendue As String) As Boolean
        Dim infoAttribute = element.Attribute("info")
        Return infoAttribute IsNot Nothing AndAlso String.Equals(infoAttribute.Value.Trim(), valeurAttendue, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Looks only at direct children: the first certification element, then its first child whose
    ''' local name matches nomBalise ignoring case, returned trimmed and uppercased.
    ''' </summary>
    Private Function LireCodeCertification(formation As XElement, nomBalise As String) As String
        Dim certification = formation.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "certification")
        If certification Is Nothing Then Return ""
        Dim code = certification.Elements().FirstOrDefault(Function(e) e.Name.LocalName.Equals(nomBalise, StringComparison.OrdinalIgnoreCase))
        If code Is Nothing Then Return ""
        Return code.Value.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Enforces that categorisation-offre is present with exactly three characters when the
    ''' certification's code-CPF is CPF200, and absent otherwise. Only the extras info=formation
    ''' element directly under each formation is searched.
    ''' </summary>
    Private Sub ValiderCategorisationOffre(root As XElement, erreurs As List(Of String))

        Dim formations =
            root.Descendants().
            Where(Function(e) e.Name.LocalName = "formation").
            ToList()

        For Each formation In formations

            Dim numeroFormation As String = ""

            If formation.Attribute("numero") IsNot Nothing Then
                numeroFormation = formation.Attribute("numero").Value.Trim()
            End If

            Dim codeCPF As String = LireCodeCertification(formation, "code-CPF")

            Dim extrasFormation =
                formation.Elements().
                FirstOrDefault(Function(e) e.Name.LocalName = "extras" AndAlso PossedeInfo(e, "formation"))

            Dim categorisationOffre As XElement = Nothing

            If extrasFormation IsNot Nothing Then

                categorisationOffre =
                    extrasFormation.Elements().
                    FirstOrDefault(Function(e) e.Name.LocalName = "extra" AndAlso PossedeInfo(e, "categorisation-offre"))

            End If

            ' LireCodeCertification uppercases, so a code written cpf200 in the sheet also takes
            ' this branch.
            If codeCPF = "CPF200" Then

                If categorisationOffre Is Nothing OrElse
                   String.IsNullOrWhiteSpace(categorisationOffre.Value) Then

                    erreurs.Add(
                        "Formation '" & numeroFormation &
                        "' : categorisation-offre est obligatoire pour CPF200."
                    )

                ElseIf categorisationOffre.Value.Trim().Length <> 3 Then

                    erreurs.Add(
                        "Formation '" & numeroFormation &
                        "' : categorisation-offre doit contenir 3 caractères."
                    )

                End If

            ElseIf categorisationOffre IsNot Nothing Then

                erreurs.Add(
                    "Formation '" & numeroFormation &
                    "' : categorisation-offre ne peut être utilisée que pour une certification CPF200."
                )

            End If

        Next

    End Sub


    ' Les tirets longs et les guillemets typographiques restent des caractères Word, pas EDOF.
    ' La normalisation est donc volontairement contrôlée et signalée dans le rapport.
    Private Sub NormaliserCaracteresPourIso88591(root As XElement, avertissements As List(Of String))
        ' Counts changed text nodes, not replaced characters. Example: "l’été – 5 €" becomes
        ' "l'été - 5 EUR" and counts as one node. CDATA sections are included, since XCData
        ' derives from XText.
        Dim nbRemplacements = 0
        For Each texte In root.DescendantNodes().OfType(Of XText)()
            Dim original = texte.Value
            Dim reecrit = original

            reecrit = reecrit.Replace(ChrW(&H2018), "'").Replace(ChrW(&H2019), "'")
            reecrit = reecrit.Replace(ChrW(&H201C), """").Replace(ChrW(&H201D), """")
            reecrit = reecrit.Replace(ChrW(&H2013), "-").Replace(ChrW(&H2014), "-")
            reecrit = reecrit.Replace(ChrW(&H2022), "-").Replace(ChrW(&H2026), "...")
            ' U+00A0 is itself encodable in ISO-8859-1 but is still turned into an ordinary space.
            reecrit = reecrit.Replace(ChrW(&HA0), " ")

            ' Œ/œ et € ne sont pas codables en ISO-8859-1 : ils sont remplacés
            ' et le remplacement est signalé dans le rapport.
            reecrit = reecrit.Replace("Œ", "OE").Replace("œ", "oe").Replace("€", "EUR")

            If reecrit <> original Then
                texte.Value = reecrit
                nbRemplacements += 1
            End If
        Next

        If nbRemplacements > 0 Then
            avertissements.Add(nbRemplacements.ToString() & " contenu(s) texte ont été normalisés pour ISO-8859-1 (apostrophes typographiques, tirets, etc.).")
        End If
    End Sub


    ''' <summary>
    ''' Encodes each text node, CDATA included, with the strict Latin-1 encoding and records one
    ''' error per failing node, naming its parent element; GetBytes is used only for its exception.
    ''' </summary>
    Private Sub ValiderEncodageIso88591(root As XElement, erreurs As List(Of String))

        Dim encodageIso88591 As Encoding =
            Encoding.GetEncoding(
                28591,
                EncoderFallback.ExceptionFallback,
                DecoderFallback.ExceptionFallback)

        For Each texte In root.DescendantNodes().OfType(Of XText)()

            Try

                encodageIso88591.GetBytes(texte.Value)

            Catch ex As EncoderFallbackException

                ' A text node without a parent element is reported under the name 'texte'.
                Dim parent = If(texte.Parent?.Name.LocalName, "texte")

                erreurs.Add(
                    "Un caractère incompatible avec ISO-8859-1 subsiste dans la balise <" &
                    parent & ">."
                )

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reloads the saved XML and compares every distinct non-empty leaf whose local name contains
    ''' 'siret' with the licence SIRET. It succeeds only when at least one such value exists and all
    ''' of them equal the reference. siretsDetectes is filled for the alert even when the check
    ''' fails.
    ''' </summary>
    Private Function ControlerSiretXml(cheminXml As String,
                                  siretReference As String,
                                  ByRef rapport As String,
                                  ByRef siretsDetectes As List(Of String)) As Boolean

        ' A null reference becomes empty, and an empty reference fails the check before the file
        ' is opened.
        Dim siretRef = (If(siretReference, "")).Trim()
        siretsDetectes = New List(Of String)

        If siretRef = "" Then
            rapport = "Le SIRET de référence n'est pas disponible dans le logiciel."
            Return False
        End If

        Try

            Dim doc = XDocument.Load(cheminXml)

            ' Parcours récursif : toute balise feuille dont le nom contient "siret" est contrôlée.
            Dim siretsXml As List(Of String) =
                doc.Descendants().
                Where(Function(element) Not element.HasElements AndAlso element.Name.LocalName.IndexOf("siret", StringComparison.OrdinalIgnoreCase) >= 0).
                Select(Function(element) element.Value.Trim()).
                Where(Function(valeur) valeur <> "").
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()

            siretsDetectes = siretsXml.ToList()

            If siretsXml.Count = 0 Then
                rapport =
                "SIRET établissement : " & siretRef & vbCrLf &
                "SIRET XML : aucun SIRET détecté."
                Return False

            End If

            ' The comparison is ordinal after trimming. Example: with reference S and XML values S
            ' and T, T remains in the list, so the check fails and the report lists both S and T.
            Dim sirets =
                siretsXml.
                Where(Function(siretXml) Not String.Equals(siretXml, siretRef, StringComparison.Ordinal)).
                ToList()

            If sirets.Count > 0 Then
                rapport =
                "SIRET établissement : " & siretRef & vbCrLf &
                "SIRET XML détecté(s) : " & String.Join(", ", siretsXml) & vbCrLf &
                "Au moins un SIRET du XML ne correspond pas au SIRET enregistré."
                Return False
            End If

            rapport =
            "SIRET établissement : " & siretRef & vbCrLf &
            "SIRET XML : " & String.Join(", ", siretsXml)

            Return True

        Catch ex As Exception

            ' Load or parse failures turn into a failed check with the message instead of an
            ' exception for the caller.
            rapport = "Le contrôle SIRET n'a pas pu être effectué : " & ex.Message
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Posts the installation id, reference SIRET, detected SIRETs joined by ';', file name,
    ''' version, licence label and masked key as a form body. The result is the server's ok flag and
    ''' its message in rapport. Every failure is converted into False with a reason, so generation
    ''' continues whatever happens on the network.
    ''' </summary>
    Private Function EnvoyerAlerteSiretServeur(siretReference As String,
                                               siretsXml As List(Of String),
                                               nomFichier As String,
                                               ByRef rapport As String) As Boolean

        Try

            Dim identifiantInstallation As String = GestionLicence.ObtenirIdentifiantInstallation()

            ' Without an installation id nothing is sent and the failure is reported.
            If String.IsNullOrWhiteSpace(identifiantInstallation) Then
                rapport = "Identifiant d'installation indisponible."
                Return False
            End If

            Dim etatLicence As EtatLicenceLocale = GestionLicence.ObtenirEtatLicence()
            Dim typeLicence As String = ConstruireTypeLicencePourAlerte(etatLicence)
            ' A null state or a null masked key both send an empty masked_key.
            Dim cleMasquee As String = If(etatLicence Is Nothing, "", If(etatLicence.CleMasquee, ""))
            Dim siretsTransmis As String = If(siretsXml Is Nothing, "", String.Join(";", siretsXml))
            ' Each value is escaped with Uri.EscapeDataString, so a ';' between SIRETs or an '&'
            ' in a file name cannot break the form fields.
            Dim corps As String =
                "installation_id=" & Uri.EscapeDataString(identifiantInstallation) &
                "&siret_reference=" & Uri.EscapeDataString(If(siretReference, "")) &
                "&sirets_xml=" & Uri.EscapeDataString(siretsTransmis) &
                "&file_name=" & Uri.EscapeDataString(If(nomFichier, "")) &
                "&app_version=" & Uri.EscapeDataString(InformationsApplication.VersionCourante) &
                "&license_type=" & Uri.EscapeDataString(typeLicence) &
                "&masked_key=" & Uri.EscapeDataString(cleMasquee)
            Dim donnees As Byte() = Encoding.UTF8.GetBytes(corps)
            Dim requete = DirectCast(WebRequest.Create(UrlAlerteSiret), HttpWebRequest)

            requete.Method = "POST"
            requete.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
            requete.Accept = "application/json"
            requete.UserAgent = InformationsApplication.UserAgent
            requete.Timeout = DelaiAlerteSiretMs
            requete.ReadWriteTimeout = DelaiAlerteSiretMs
            requete.KeepAlive = False
            ' ContentLength must equal the byte count written below, the UTF-8 length, which
            ' differs from the string length when accented characters are present.
            requete.ContentLength = donnees.Length

            Using flux As Stream = requete.GetRequestStream()
                flux.Write(donnees, 0, donnees.Length)
            End Using

            Using reponseHttp As HttpWebResponse = DirectCast(requete.GetResponse(), HttpWebResponse)
                Using fluxReponse As Stream = reponseHttp.GetResponseStream()
                    Dim reponse = LireReponseAlerteSiret(fluxReponse)

                    If reponse Is Nothing Then
                        rapport = "Réponse vide du serveur d'alerte."
                        Return False
                    End If

                    ' Message is preferred and Code is used when Message is blank; the return
                    ' value is the server's ok flag, so a reachable server can still answer False.
                    rapport = If(String.IsNullOrWhiteSpace(reponse.Message), reponse.Code, reponse.Message)
                    Return reponse.Ok
                End Using
            End Using

        Catch exHttp As WebException
            ' An HTTP error status may still carry a JSON body; it is parsed the same way so the
            ' server's own explanation reaches the report.
            If exHttp.Response IsNot Nothing Then
                Try
                    Using reponseHttp As HttpWebResponse = DirectCast(exHttp.Response, HttpWebResponse)
                        Using fluxReponse As Stream = reponseHttp.GetResponseStream()
                            Dim reponse = LireReponseAlerteSiret(fluxReponse)
                            If reponse IsNot Nothing Then
                                rapport = If(String.IsNullOrWhiteSpace(reponse.Message), reponse.Code, reponse.Message)
                                Return reponse.Ok
                            End If
                        End Using
                    End Using
                Catch
                    ' Garde-fou volontaire : le chemin EDOF continue même si le serveur
                    ' n'est pas interrogeable et ne fournit pas de JSON exploitable.
                End Try
            End If

            ' Reached when there is no response, or when the error body could not be read as the
            ' expected JSON.
            rapport = "Serveur d'alerte RENRODOR injoignable : " & exHttp.Message
            Return False

        Catch ex As Exception
            rapport = "Erreur pendant l'envoi de l'alerte : " & ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing for a null stream; parsing errors from ReadObject are not caught here and go
    ''' to the caller's handlers.
    ''' </summary>
    Private Function LireReponseAlerteSiret(flux As Stream) As ReponseAlerteSiretServeur
        If flux Is Nothing Then Return Nothing

        ' Lecture JSON par DataContractJsonSerializer (.NET Framework).
        Dim serializer As New DataContractJsonSerializer(GetType(ReponseAlerteSiretServeur))
        Return TryCast(serializer.ReadObject(flux), ReponseAlerteSiretServeur)
    End Function

    ''' <summary>
    ''' Turns the local licence status into the French label sent as license_type; a null state
    ''' gives "Inconnue" and any other status gives the undetermined label.
    ''' </summary>
    Private Function ConstruireTypeLicencePourAlerte(etat As EtatLicenceLocale) As String
        If etat Is Nothing Then Return "Inconnue"
        Select Case etat.Statut
            Case StatutLicenceLocale.LicenceAnnuelleActive : Return "Licence annuelle active"
            Case StatutLicenceLocale.LicenceAnnuelleExpiree : Return "Licence annuelle expirée"
            Case StatutLicenceLocale.EssaiActif : Return "Essai gratuit actif"
            Case StatutLicenceLocale.EssaiExpire : Return "Essai gratuit expiré"
            Case Else : Return "État de licence indéterminé"
        End Select
    End Function

    ''' <summary>
    ''' Only the JSON keys ok, code and message are mapped; a missing key leaves False or Nothing.
    ''' </summary>
    <DataContract>
    Private Class ReponseAlerteSiretServeur
        <DataMember(Name:="ok")>
        Public Property Ok As Boolean

        <DataMember(Name:="code")>
        Public Property Code As String

        <DataMember(Name:="message")>
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Validates the saved XML against the XSD and returns True when no error-level event or
    ''' exception occurred. Warnings are listed in rapport without affecting the result, and rapport
    ''' is empty when nothing was reported.
    ''' </summary>
    Private Function ValiderXmlAvecXsd(cheminXml As String,
                              cheminXsd As String,
                              ByRef rapport As String) As Boolean

        Dim erreurs As New List(Of String)
        Dim nbErreursXsd As Integer = 0
        Dim nbAvertissementsXsd As Integer = 0

        ' One handler collects events from schema reading, compilation and document reading; the
        ' counters it captures decide the final result.
        Dim handler As ValidationEventHandler =
            Sub(senderValidation, args)

                Dim niveau As String

                If args.Severity = XmlSeverityType.Error Then
                    niveau = "ERREUR XSD"
                    nbErreursXsd += 1
                Else
                    niveau = "AVERTISSEMENT XSD"
                    nbAvertissementsXsd += 1
                End If

                Dim ligne As Integer = 0
                Dim colonne As Integer = 0

                If args.Exception IsNot Nothing Then
                    ligne = args.Exception.LineNumber
                    colonne = args.Exception.LinePosition
                End If

                Dim positionTexte As String = ""

                If ligne > 0 Then
                    positionTexte = " - Ligne " & ligne.ToString()

                    If colonne > 0 Then
                        positionTexte &= ", position " & colonne.ToString()
                    End If
                End If

                erreurs.Add(
                "[" & niveau & "]" & positionTexte & vbCrLf &
                args.Message
            )

            End Sub

        Try

            ' ============================================================
            ' CHARGEMENT DU SCHÉMA XSD EDOF
            ' ============================================================
            Dim schemaSet As New XmlSchemaSet()

            ' XmlSchema.Read sends schema syntax problems to the handler; a Nothing result ends
            ' validation at once with its own report.
            Using xsdReader As XmlReader = XmlReader.Create(cheminXsd)

                Dim schemaXsd = XmlSchema.Read(
                xsdReader,
                handler
            )

                If schemaXsd Is Nothing Then
                    rapport =
                    "[ERREUR XSD]" & vbCrLf &
                    "Le schéma XSD n'a pas pu être chargé."
                    Return False
                End If

                schemaSet.Add(schemaXsd)

            End Using

            ' ============================================================
            ' Abonnement du XmlSchemaSet avant la compilation afin de
            ' capter les remontées de compilation du schéma.
            ' ============================================================
            AddHandler schemaSet.ValidationEventHandler, handler
            ' Compilation errors reach the handler subscribed just before it, or surface as
            ' XmlSchemaException caught below.
            schemaSet.Compile()

            ' DTDs are refused and no resolver is set, so validation reads no external resource.
            Dim readerSettings As New XmlReaderSettings With {
            .ValidationType = ValidationType.Schema,
            .Schemas = schemaSet,
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing
        }

            ' Warnings are reported to the handler and counted separately, without affecting the
            ' returned value.
            readerSettings.ValidationFlags =
            XmlSchemaValidationFlags.ReportValidationWarnings

            AddHandler readerSettings.ValidationEventHandler,
            handler

            ' ============================================================
            ' LECTURE + VALIDATION DU XML
            ' ============================================================
            Using reader As XmlReader = XmlReader.Create(cheminXml, readerSettings)

                ' Reading to the end is what drives validation; events reach the handler while the
                ' nodes are read.
                Do While reader.Read()
                Loop

            End Using

        Catch ex As XmlSchemaException

            nbErreursXsd += 1

            Dim detail As String = ""

            If ex.LineNumber > 0 Then
                detail = " - Ligne " & ex.LineNumber.ToString()

                If ex.LinePosition > 0 Then
                    detail &= ", position " & ex.LinePosition.ToString()
                End If
            End If

            erreurs.Add(
            "[ERREUR XSD]" & detail & vbCrLf &
            ex.Message
        )

        Catch ex As XmlException

            ' Malformed XML stops reading at the first fault, so only that error is listed after
            ' any schema messages already collected.
            nbErreursXsd += 1

            erreurs.Add(
            "[ERREUR XML]" &
            " - Ligne " & ex.LineNumber.ToString() &
            ", position " & ex.LinePosition.ToString() & vbCrLf &
            ex.Message
        )

        Catch ex As Exception

            nbErreursXsd += 1

            erreurs.Add(
            "[ERREUR DE VALIDATION]" & vbCrLf &
            ex.Message
        )

        End Try

        ' ============================================================
        ' RAPPORT FINAL
        ' ============================================================
        If erreurs.Count > 0 Then

            ' Messages are separated by blank lines, in the order they were raised.
            rapport = String.Join(vbCrLf & vbCrLf, erreurs)

        Else

            rapport = ""

        End If

        ' ============================================================
        ' CRITERE FINAL :
        ' une ERREUR XSD stricte rend le XML invalide.
        ' les avertissements sont affichés, mais ne bloquent pas.
        ' ============================================================
        Return nbErreursXsd = 0

    End Function

    ''' <summary>
    ''' Builds the proposed save name from the first row's siret_formation. Example: with SIRET S,
    ''' the name is S_Catalogue_ followed by a 14-digit local timestamp and .xml. When the column is
    ''' missing or blank, the workbook's base name plus '_' and the timestamp is used instead.
    ''' </summary>
    Private Function ConstruireNomFichierPropose(lignes As List(Of IXLRangeRow), headers As Dictionary(Of String, Integer)) As String

        Dim siretFormation As String = ""

        If headers.ContainsKey("siret_formation") AndAlso lignes.Count > 0 Then
            siretFormation = LireValeurCellule(lignes.First(), headers, "siret_formation")
        End If

        Dim timestamp As String = DateTime.Now.ToString("yyyyMMddHHmmss")

        If siretFormation <> "" Then
            Return siretFormation & "_Catalogue_" & timestamp & ".xml"
        End If

        Return Path.GetFileNameWithoutExtension(excelPath) & "_" & timestamp & ".xml"

    End Function

End Class
