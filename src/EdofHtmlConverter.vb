' Reads formatted text cells from an Excel (.xlsx) worksheet and turns each cell's runs into a
' small HTML fragment with line breaks, bulleted lists and bold/italic/underline tags, then checks
' that fragment against a per-column length limit. ReadRichTextRuns opens the package as a zip,
' resolves the named sheet through workbook.xml and its relationships, and maps row-1 headers to
' column letters. It then collects runs only for cells below row 1 whose header is in HtmlColumns.
' It runs ConvertToEdofHtml on every collected cell so that all length errors surface together.
' ConvertToEdofHtml chains BuildEdofHtml and BuildLengthError, and AddCDataPreservingTerminator
' writes finished HTML into XML.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public Module EdofHtmlConverter

    ''' <summary>
    ''' Header names, compared case-insensitively, whose cells ReadRichTextRuns reads as rich text;
    ''' cells under any other header are ignored. Only some of these headers also have an entry in
    ''' HtmlLengthRules.
    ''' </summary>
    Public ReadOnly HtmlColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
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
    ''' Keyed by header text. Each rule gives the name shown in error messages and the maximum
    ''' length, counted on the whole HTML after NormalizeForIso88591. A header without an entry here
    ''' is never length-checked.
    ''' </summary>
    Private ReadOnly HtmlLengthRules As New Dictionary(Of String, HtmlLengthRule)(StringComparer.OrdinalIgnoreCase) From {
        {"intitule_formation", New HtmlLengthRule With {.EdofName = "intitule-formation", .MaxLength = 255}},
        {"objectif_formation", New HtmlLengthRule With {.EdofName = "objectif-formation", .MaxLength = 3000}},
        {"resultats-attendus_formation", New HtmlLengthRule With {.EdofName = "resultats-attendus", .MaxLength = 3000}},
        {"contenu_formation", New HtmlLengthRule With {.EdofName = "contenu-formation", .MaxLength = 3000}},
        {"conditions-specifiques_action", New HtmlLengthRule With {.EdofName = "conditions-specifiques", .MaxLength = 3000}},
        {"restauration_action", New HtmlLengthRule With {.EdofName = "restauration", .MaxLength = 250}},
        {"hebergement_action", New HtmlLengthRule With {.EdofName = "hebergement", .MaxLength = 250}},
        {"transport_action", New HtmlLengthRule With {.EdofName = "transport", .MaxLength = 250}},
        {"acces-handicapes_action", New HtmlLengthRule With {.EdofName = "acces-handicapes", .MaxLength = 250}},
        {"modalites-recrutement_action", New HtmlLengthRule With {.EdofName = "modalites-recrutement", .MaxLength = 3000}},
        {"modalites-pedagogiques_action", New HtmlLengthRule With {.EdofName = "modalites-pedagogiques", .MaxLength = 200}},
        {"infos-perimetre-recrutement_action", New HtmlLengthRule With {.EdofName = "infos-perimetre-recrutement", .MaxLength = 50}}
    }

    ''' <summary>
    ''' A piece of text with uniform formatting, plus the sheet, cell reference and header it came
    ''' from. The source fields feed the error location in BuildLengthError and the merge test in
    ''' AddLineRun.
    ''' </summary>
    Public Class TextRun
        Public Property Text As String
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property Underline As Boolean
        Public Property SourceSheet As String
        Public Property SourceCell As String
        Public Property SourceColumn As String
    End Class

    Private Class HtmlLengthRule
        Public Property EdofName As String
        Public Property MaxLength As Integer
    End Class

    ''' <summary>
    ''' ToString returns only the message, so printing the exception shows the readable error text
    ''' without a stack trace.
    ''' </summary>
    Public Class EdofValidationException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Overrides Function ToString() As String
            Return Message
        End Function
    End Class

    ''' <summary>
    ''' Null input is treated as empty. The runs are materialised into a list because both
    ''' BuildEdofHtml and BuildLengthError enumerate them. Empty input yields "" and no error.
    ''' </summary>
    Public Function ConvertToEdofHtml(runs As IEnumerable(Of TextRun)) As String
        Dim source = If(runs, Enumerable.Empty(Of TextRun)()).ToList()
        Dim html = BuildEdofHtml(source)
        Dim [error] = BuildLengthError(html, source)

        If [error] <> "" Then
            Throw New EdofValidationException([error])
        End If

        Return html
    End Function

    ''' <summary>
    ''' First splits the runs into lines, then renders each line as plain text or as a list item. A
    ''' run that contains a line break contributes text to both lines with the same formatting.
    ''' </summary>
    Private Function BuildEdofHtml(runs As IEnumerable(Of TextRun)) As String
        Dim lines As New List(Of List(Of TextRun)) From {New List(Of TextRun)()}
        For Each run In runs
            ' CRLF is normalised before lone CR so that it counts as one break, not two. For
            ' example, "a\r\nb" becomes "a\nb" and splits into "a" and "b".
            Dim parts = (If(run.Text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)).Split(ChrW(10))
            For index = 0 To parts.Length - 1
                If parts(index).Length > 0 Then
                    AddLineRun(lines.Last(), parts(index), run)
                End If
                ' Every separator starts a new line even when the following part is empty, so
                ' "a\n\nb" produces the lines "a", "" and "b".
                If index < parts.Length - 1 Then
                    lines.Add(New List(Of TextRun)())
                End If
            Next
        Next

        ' Leading and trailing whitespace-only lines are dropped, so the output never begins or
        ' ends with <br>.
        While lines.Count > 0 AndAlso IsEmptyLine(lines(0))
            lines.RemoveAt(0)
        End While
        While lines.Count > 0 AndAlso IsEmptyLine(lines(lines.Count - 1))
            lines.RemoveAt(lines.Count - 1)
        End While

        Dim output As New StringBuilder()
        Dim listOpen = False
        ' previousKind is 0 before any output, 1 after a text line and 2 after a list item.
        ' blankCount holds the number of blank lines seen since the last emitted line.
        Dim previousKind = 0
        Dim blankCount = 0

        For Each line In lines
            ' The bullet is detected on the concatenated text of the whole line, so a marker and
            ' its space may sit in different runs; RemovePrefix then strips that many characters
            ' across runs.
            Dim markerLength = BulletMarkerLength(String.Concat(line.Select(Function(r) r.Text)))
            If markerLength > 0 Then
                Dim itemLine = RemovePrefix(line, markerLength)
                ' A line holding only a marker, such as "- ", emits nothing and leaves the list
                ' state and blankCount unchanged.
                If Not IsEmptyLine(itemLine) Then
                    If Not listOpen Then
                        ' Blank lines before a new list become the same number of <br>. Without
                        ' blank lines no break is added, because <ul> already starts on its own
                        ' line.
                        If output.Length > 0 AndAlso blankCount > 0 Then AppendBreaks(output, blankCount)
                        output.Append("<ul>")
                        listOpen = True
                    End If
                    output.Append("<li>").Append(RenderRuns(itemLine)).Append("</li>")
                    previousKind = 2
                    blankCount = 0
                End If
            ElseIf IsEmptyLine(line) Then
                If listOpen Then
                    output.Append("</ul>")
                    listOpen = False
                End If
                blankCount += 1
            Else
                If listOpen Then
                    output.Append("</ul>")
                    listOpen = False
                End If
                If output.Length > 0 Then
                    ' Between two text lines, one <br> stands for the line break itself and one
                    ' more is added per blank line; "a", "", "b" renders as "a<br><br>b". After a
                    ' list, only blank lines produce breaks.
                    If previousKind = 1 Then
                        AppendBreaks(output, blankCount + 1)
                    ElseIf previousKind = 2 AndAlso blankCount > 0 Then
                        AppendBreaks(output, blankCount)
                    End If
                End If
                output.Append(RenderRuns(line))
                previousKind = 1
                blankCount = 0
            End If
        Next

        ' Closes the list when the last line was an item.
        If listOpen Then output.Append("</ul>")
        Return output.ToString()
    End Function

    Private Sub AppendBreaks(output As StringBuilder, count As Integer)
        For counter = 1 To count
            output.Append("<br>")
        Next
    End Sub

    Private Function IsEmptyLine(line As IEnumerable(Of TextRun)) As Boolean
        Return String.IsNullOrWhiteSpace(String.Concat(line.Select(Function(run) run.Text)))
    End Function

    ''' <summary>
    ''' Appends text to the line, merging it into the previous run when formatting and all source
    ''' fields match. Runs in the line are always ones this method created, so merging never alters
    ''' the caller's input runs.
    ''' </summary>
    Private Sub AddLineRun(line As List(Of TextRun), text As String, source As TextRun)
        If text.Length = 0 Then Exit Sub
        If line.Count > 0 Then
            Dim last = line(line.Count - 1)
            If last.Bold = source.Bold AndAlso
                last.Italic = source.Italic AndAlso
                last.Underline = source.Underline AndAlso
                String.Equals(last.SourceSheet, source.SourceSheet, StringComparison.Ordinal) AndAlso
                String.Equals(last.SourceCell, source.SourceCell, StringComparison.Ordinal) AndAlso
                String.Equals(last.SourceColumn, source.SourceColumn, StringComparison.OrdinalIgnoreCase) Then
                last.Text += text
                Exit Sub
            End If
        End If
        line.Add(New TextRun With {
            .Text = text,
            .Bold = source.Bold,
            .Italic = source.Italic,
            .Underline = source.Underline,
            .SourceSheet = source.SourceSheet,
            .SourceCell = source.SourceCell,
            .SourceColumn = source.SourceColumn
        })
    End Sub

    ''' <summary>
    ''' Returns how many leading characters to strip as a bullet. The symbols •◦▪‣ count with or
    ''' without a following space: "•x" gives 1 and "• x" gives 2. "-" and "*" need a space: "- x"
    ''' gives 2 and "-x" gives 0. Leading whitespace prevents detection, because only value(0) is
    ''' checked.
    ''' </summary>
    Private Function BulletMarkerLength(value As String) As Integer
        If String.IsNullOrEmpty(value) Then Return 0
        If "•◦▪‣".IndexOf(value(0)) >= 0 Then Return If(value.Length > 1 AndAlso value(1) = " "c, 2, 1)
        If value.Length >= 2 Then
            Select Case value(0)
                Case "-"c, "*"c
                    If value(1) = " "c Then Return 2
            End Select
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Skips count characters across the runs and drops any run that is consumed entirely. For
    ''' example, a bold "•" followed by " item" with count 2 leaves the single run "item", which
    ''' keeps its own formatting.
    ''' </summary>
    Private Function RemovePrefix(source As List(Of TextRun), count As Integer) As List(Of TextRun)
        Dim result As New List(Of TextRun)()
        For Each item In source
            If count >= item.Text.Length Then
                count -= item.Text.Length
            Else
                Dim remaining = item.Text.Substring(count)
                count = 0
                If remaining.Length > 0 Then AddLineRun(result, remaining, item)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Tags nest with underline innermost, then em, then strong, so a run with all three formats
    ''' renders as &lt;strong&gt;&lt;em&gt;&lt;u&gt;x&lt;/u&gt;&lt;/em&gt;&lt;/strong&gt;.
    ''' </summary>
    Private Function RenderRuns(runs As IEnumerable(Of TextRun)) As String
        Dim output As New StringBuilder()
        For Each run In runs
            If String.IsNullOrEmpty(run.Text) Then Continue For
            Dim encoded = EncodeHtmlText(run.Text)
            If run.Underline Then encoded = "<u>" & encoded & "</u>"
            If run.Italic Then encoded = "<em>" & encoded & "</em>"
            If run.Bold Then encoded = "<strong>" & encoded & "</strong>"
            output.Append(encoded)
        Next
        Return output.ToString()
    End Function

    ''' <summary>
    ''' "&amp;" is replaced first so that the "&amp;" inside the "&amp;lt;" produced afterwards is
    ''' not escaped again. Only these two characters are changed.
    ''' </summary>
    Private Function EncodeHtmlText(value As String) As String
        Return If(value, "").Replace("&", "&amp;").Replace("<", "&lt;")
    End Function

    ''' <summary>
    ''' The rule is chosen by the first run that has a non-blank SourceColumn. The method returns ""
    ''' when there is no such run, when the column has no rule, or when the length is within the
    ''' limit. The measured length includes the tags.
    ''' </summary>
    Private Function BuildLengthError(html As String, runs As IEnumerable(Of TextRun)) As String
        Dim firstSource = runs.FirstOrDefault(Function(run) Not String.IsNullOrWhiteSpace(run.SourceColumn))
        If firstSource Is Nothing Then Return ""

        Dim rule As HtmlLengthRule = Nothing
        If Not HtmlLengthRules.TryGetValue(firstSource.SourceColumn, rule) Then Return ""

        Dim length = NormalizeForIso88591(html).Length
        If length <= rule.MaxLength Then Return ""

        ' The sheet defaults to "Formation_client" and the cell is appended after "!". This gives
        ' messages such as "Feuil1!C5 — objectif-formation — LONGUEUR EDOF DÉPASSÉE — 3012/3000
        ' (+12)".
        Dim location = If(String.IsNullOrWhiteSpace(firstSource.SourceSheet), "Formation_client", firstSource.SourceSheet)
        If Not String.IsNullOrWhiteSpace(firstSource.SourceCell) Then location &= "!" & firstSource.SourceCell
        Return location & " — " & rule.EdofName & " — LONGUEUR EDOF DÉPASSÉE — " &
               length.ToString() & "/" & rule.MaxLength.ToString() & " (+" &
               (length - rule.MaxLength).ToString() & ")"
    End Function

    ''' <summary>
    ''' Replaces the listed typographic characters with ASCII equivalents and leaves every other
    ''' character unchanged. Some replacements lengthen the text ("…" becomes "...", "€" becomes
    ''' "EUR"), so the normalised length can exceed the raw length.
    ''' </summary>
    Public Function NormalizeForIso88591(value As String) As String
        Return If(value, "").Replace("‘", "'").Replace("’", "'").Replace("“", """").Replace("”", """").Replace("–", "-").Replace("—", "-").Replace("•", "-").Replace("…", "...").Replace(ChrW(160), " ").Replace("Œ", "OE").Replace("œ", "oe").Replace("€", "EUR")
    End Function

    ''' <summary>
    ''' Splits the HTML after each "]]" that starts a "]]&gt;", so no CDATA section contains the
    ''' terminator and the "&gt;" opens the next section. For example, "a]]&gt;b" is added as CDATA
    ''' "a]]" followed by CDATA "&gt;b". Empty HTML adds one empty CDATA section.
    ''' </summary>
    Public Sub AddCDataPreservingTerminator(element As XElement, html As String)
        Dim pos = 0
        While True
            Dim found = html.IndexOf("]]>", pos, StringComparison.Ordinal)
            If found < 0 Then
                element.Add(New XCData(html.Substring(pos)))
                Exit While
            End If
            element.Add(New XCData(html.Substring(pos, found - pos + 2)))
            pos = found + 2
        End While
    End Sub

    ''' <summary>
    ''' Returns runs keyed case-insensitively by cell reference, such as "C5". Enumerable.First
    ''' throws if no sheet has the given name or if its relationship id is absent.
    ''' </summary>
    Public Function ReadRichTextRuns(path As String, sheetName As String) _
        As Dictionary(Of String, List(Of TextRun))

        Dim result As New Dictionary(Of String, List(Of TextRun))(StringComparer.OrdinalIgnoreCase)
        Using archive = ZipFile.OpenRead(path)
            Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Dim rels As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            Dim packageRels As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
            Dim workbook = XDocument.Load(archive.GetEntry("xl/workbook.xml").Open())
            Dim workbookRels = XDocument.Load(archive.GetEntry("xl/_rels/workbook.xml.rels").Open())
            Dim sheet = workbook.Descendants(main + "sheet").First(Function(s) CStr(s.Attribute("name")) = sheetName)
            Dim relationshipId = CStr(sheet.Attribute(rels + "id"))
            Dim target = CStr(workbookRels.Descendants(packageRels + "Relationship").
                First(Function(r) CStr(r.Attribute("Id")) = relationshipId).Attribute("Target"))
            ' Relationship targets are relative to "xl/" unless they start with "/", which means
            ' the package root; "worksheets/sheet1.xml" resolves to "xl/worksheets/sheet1.xml".
            Dim sheetPath = If(target.StartsWith("/"), target.TrimStart("/"c), "xl/" & target)
            Dim sheetEntry = archive.GetEntry(sheetPath)
            If sheetEntry Is Nothing Then
                Throw New InvalidDataException("La feuille Excel '" & sheetName & "' est introuvable dans le classeur.")
            End If

            ' The shared string table is optional; without it, shared-string cells read as empty
            ' and produce no runs.
            Dim sharedStrings As New List(Of XElement)()
            Dim sharedEntry = archive.GetEntry("xl/sharedStrings.xml")
            If sharedEntry IsNot Nothing Then
                sharedStrings = XDocument.Load(sharedEntry.Open()).Descendants(main + "si").ToList()
            End If

            Dim document = XDocument.Load(sheetEntry.Open())
            Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The first pass maps the column letters of row-1 cells to trimmed header text and
            ' skips blank headers. The headers are needed before the second pass can filter cells
            ' by column.
            For Each cell In document.Descendants(main + "c")
                Dim reference = CStr(cell.Attribute("r"))
                If CellRow(reference) <> 1 Then Continue For
                Dim text = GetCellText(cell, main, sharedStrings).Trim()
                If text <> "" Then headers(CellColumn(reference)) = text
            Next

            For Each cell In document.Descendants(main + "c")
                Dim reference = CStr(cell.Attribute("r"))
                ' Skips the header row and any cell whose reference has no parsable row number,
                ' for which CellRow returns 0.
                If CellRow(reference) <= 1 Then Continue For

                Dim column = CellColumn(reference)
                Dim header As String = Nothing
                If headers.TryGetValue(column, header) AndAlso HtmlColumns.Contains(header) Then
                    Dim runs = ReadCellRuns(cell, main, sharedStrings, sheetName, reference, header)
                    ' Cells that yield no runs are left out, so a missing key means the cell was
                    ' empty, not in an HTML column, or absent.
                    If runs.Count > 0 Then result(reference) = runs
                End If
            Next
        End Using

        ' The converted HTML is discarded here. Each cell is converted only to collect its length
        ' error. The errors are deduplicated and joined with CRLF, so the caller sees every
        ' overflow at once instead of only the first.
        Dim validationErrors As New List(Of String)()
        For Each runs In result.Values
            Try
                ConvertToEdofHtml(runs)
            Catch [error] As EdofValidationException
                validationErrors.Add([error].Message)
            End Try
        Next
        If validationErrors.Count > 0 Then
            Throw New EdofValidationException(String.Join(vbCrLf, validationErrors.Distinct()))
        End If

        Return result
    End Function

    ''' <summary>
    ''' A string item, shared or inline, that has &lt;r&gt; elements gives one TextRun per non-empty
    ''' run. Bold, italic and underline are set by the mere presence of b, i or u in rPr, whatever
    ''' their attributes. Items without runs, and all other cell types, give one unformatted run.
    ''' </summary>
    Private Function ReadCellRuns(cell As XElement,
                                  main As XNamespace,
                                  sharedStrings As List(Of XElement),
                                  sheetName As String,
                                  cellReference As String,
                                  header As String) As List(Of TextRun)

        Dim result As New List(Of TextRun)()
        Dim itemElement As XElement = Nothing
        Dim cellType = CStr(cell.Attribute("t"))
        If cellType = "s" Then
            Dim value = cell.Element(main + "v")
            Dim index As Integer
            If value IsNot Nothing AndAlso Integer.TryParse(value.Value, index) AndAlso
                index >= 0 AndAlso index < sharedStrings.Count Then
                itemElement = sharedStrings(index)
            End If
        ElseIf cellType = "inlineStr" Then
            itemElement = cell.Element(main + "is")
        End If

        If itemElement IsNot Nothing Then
            Dim runElements = itemElement.Elements(main + "r").ToList()
            If runElements.Count > 0 Then
                For Each runElement In runElements
                    Dim properties = runElement.Element(main + "rPr")
                    Dim text = String.Concat(runElement.Descendants(main + "t").Select(Function(t) t.Value))
                    If text.Length = 0 Then Continue For
                    result.Add(New TextRun With {
                        .Text = text,
                        .Bold = properties IsNot Nothing AndAlso properties.Element(main + "b") IsNot Nothing,
                        .Italic = properties IsNot Nothing AndAlso properties.Element(main + "i") IsNot Nothing,
                        .Underline = properties IsNot Nothing AndAlso properties.Element(main + "u") IsNot Nothing,
                        .SourceSheet = sheetName,
                        .SourceCell = cellReference,
                        .SourceColumn = header
                    })
                Next
            Else
                Dim text = String.Concat(itemElement.Descendants(main + "t").Select(Function(t) t.Value))
                If text.Length > 0 Then
                    result.Add(New TextRun With {
                        .Text = text,
                        .SourceSheet = sheetName,
                        .SourceCell = cellReference,
                        .SourceColumn = header
                    })
                End If
            End If
        Else
            ' Cells that are not string types yield their raw <v> content, for example a number as
            ' it is stored.
            Dim text = GetCellText(cell, main, sharedStrings)
            If text.Length > 0 Then
                result.Add(New TextRun With {
                    .Text = text,
                    .SourceSheet = sheetName,
                    .SourceCell = cellReference,
                    .SourceColumn = header
                })
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the cell's text without formatting. A missing, unparsable or out-of-range
    ''' shared-string index yields "".
    ''' </summary>
    Private Function GetCellText(cell As XElement,
                                 main As XNamespace,
                                 sharedStrings As List(Of XElement)) As String
        Dim cellType = CStr(cell.Attribute("t"))
        If cellType = "s" Then
            Dim value = cell.Element(main + "v")
            Dim index As Integer
            If value IsNot Nothing AndAlso Integer.TryParse(value.Value, index) AndAlso
                index >= 0 AndAlso index < sharedStrings.Count Then
                Return String.Concat(sharedStrings(index).Descendants(main + "t").
                    Select(Function(text) text.Value))
            End If
            Return ""
        ElseIf cellType = "inlineStr" Then
            Dim inline = cell.Element(main + "is")
            If inline Is Nothing Then Return ""
            Return String.Concat(inline.Descendants(main + "t").Select(Function(text) text.Value))
        End If

        Dim valueElement = cell.Element(main + "v")
        Return If(valueElement Is Nothing, "", valueElement.Value)
    End Function

    ''' <summary>
    ''' Returns the leading letters of a reference, so "AB12" gives "AB". A blank reference gives
    ''' "".
    ''' </summary>
    Private Function CellColumn(reference As String) As String
        If String.IsNullOrWhiteSpace(reference) Then Return ""
        Dim index = 0
        While index < reference.Length AndAlso Char.IsLetter(reference(index))
            index += 1
        End While
        Return reference.Substring(0, index)
    End Function

    ''' <summary>
    ''' Returns the number after the leading letters, so "AB12" gives 12. A blank reference or a
    ''' non-numeric remainder gives 0, which both passes in ReadRichTextRuns skip.
    ''' </summary>
    Private Function CellRow(reference As String) As Integer
        If String.IsNullOrWhiteSpace(reference) Then Return 0
        Dim index = 0
        While index < reference.Length AndAlso Char.IsLetter(reference(index))
            index += 1
        End While
        Dim row As Integer
        If index < reference.Length AndAlso Integer.TryParse(reference.Substring(index), row) Then
            Return row
        End If
        Return 0
    End Function

End Module
