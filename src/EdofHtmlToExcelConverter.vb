' Converts an HTML fragment into formatted text runs and writes them into an Excel cell as rich
' text through ClosedXML. Parse loads the fragment with HtmlAgilityPack, and Walk visits the tree
' recursively, passing bold, italic, underline, list depth and inside-pre state down to child
' nodes. AddRun merges adjacent text of the same style, and NewLine inserts at most one line feed
' per break. A final trim removes trailing line breaks before Write turns each run into a styled
' rich-text segment.
Imports System.Net
Imports HtmlAgilityPack

Public NotInheritable Class EdofHtmlToExcelConverter
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One stretch of text with a single combination of the three styles.
    ''' </summary>
    Public Class Run
        Public Property Text As String
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property Underline As Boolean
    End Class

    Public Shared Function Parse(html As String) As List(Of Run)
        Dim runs As New List(Of Run)()
        If String.IsNullOrEmpty(html) Then Return runs
        Dim document As New HtmlDocument()
        document.LoadHtml(html)
        Walk(document.DocumentNode, runs, False, False, False, 0, False)
        TrimTrailingNewLines(runs)
        Return runs
    End Function

    Private Shared Sub AddRun(runs As List(Of Run), text As String, bold As Boolean, italic As Boolean, underline As Boolean)
        ' Entities are decoded here, so text reaches Excel as characters. Text that is empty after
        ' decoding adds no run.
        text = WebUtility.HtmlDecode(If(text, String.Empty))
        If text.Length = 0 Then Return
        ' Merging with the previous run keeps the run count low. The unformatted line feed from
        ' NewLine merges only into a plain run.
        If runs.Count > 0 AndAlso runs.Last().Bold = bold AndAlso runs.Last().Italic = italic AndAlso runs.Last().Underline = underline Then
            runs.Last().Text &= text
        Else
            runs.Add(New Run() With {.Text = text, .Bold = bold, .Italic = italic, .Underline = underline})
        End If
    End Sub

    Private Shared Sub NewLine(runs As List(Of Run))
        ' Skips a line feed at the very start and directly after another one. "<p>a</p><p>b</p>"
        ' therefore yields "a\nb\n" before trimming, not "a\n\nb\n".
        If runs.Count = 0 OrElse runs.Last().Text.EndsWith(vbLf, StringComparison.Ordinal) Then Return
        AddRun(runs, vbLf, False, False, False)
    End Sub

    ''' <summary>
    ''' Strips trailing LF and CR characters, removing runs that become empty and stepping back to
    ''' the previous run until one keeps some text.
    ''' </summary>
    Private Shared Sub TrimTrailingNewLines(runs As List(Of Run))
        While runs.Count > 0
            Dim current = runs(runs.Count - 1)
            Dim text = current.Text.TrimEnd(ControlChars.Lf, ControlChars.Cr)
            If text.Length = current.Text.Length Then Exit While
            If text.Length = 0 Then runs.RemoveAt(runs.Count - 1) Else current.Text = text : Exit While
        End While
    End Sub

    ''' <summary>
    ''' True for whitespace-only text containing a line break, such as source indentation between
    ''' tags. A text of plain spaces returns false, so a space between two inline tags is kept.
    ''' </summary>
    Private Shared Function IsFormattingWhitespace(node As HtmlNode) As Boolean
        If node Is Nothing OrElse node.NodeType <> HtmlNodeType.Text Then Return False
        Dim text = If(node.InnerText, String.Empty)
        Return text.Length > 0 AndAlso String.IsNullOrWhiteSpace(text) AndAlso (text.IndexOf(ControlChars.Lf) >= 0 OrElse text.IndexOf(ControlChars.Cr) >= 0)
    End Function

    Private Shared Sub Walk(node As HtmlNode, runs As List(Of Run), bold As Boolean, italic As Boolean, underline As Boolean, listDepth As Integer, insidePre As Boolean)
        If node.NodeType = HtmlNodeType.Text Then
            If insidePre OrElse Not IsFormattingWhitespace(node) Then
                AddRun(runs, node.InnerText, bold, italic, underline)
            End If
            Return
        End If
        Dim name = node.Name.ToLowerInvariant()
        ' Script and style elements are skipped along with everything inside them.
        If name = "script" OrElse name = "style" Then Return
        Dim currentBold = bold OrElse name = "b" OrElse name = "strong"
        Dim currentItalic = italic OrElse name = "i" OrElse name = "em"
        Dim currentUnderline = underline OrElse name = "u"
        Dim currentPre = insidePre OrElse name = "pre"
        ' Line-break elements emit a single newline and their children are not visited.
        If name = "br" OrElse name = "wbr" OrElse name = "hr" Then
            NewLine(runs)
            Return
        End If
        If name = "li" Then
            NewLine(runs)
            Dim bullets = {"• ", "◦ ", "▪ ", "‣ "}
            ' Depth 1 gives "• ", depth 2 gives "◦ ", depth 4 and beyond give "‣ ". An li outside
            ' any list (depth 0) also gets "• ".
            Dim bulletIndex = Math.Min(Math.Max(listDepth - 1, 0), bullets.Length - 1)
            AddRun(runs, bullets(bulletIndex), currentBold, currentItalic, currentUnderline)
        End If
        Dim childDepth = listDepth
        If name = "ul" OrElse name = "ol" Then childDepth += 1
        For Each child In node.ChildNodes
            Walk(child, runs, currentBold, currentItalic, currentUnderline, childDepth, currentPre)
        Next
        ' Block elements end with a newline after their content, merged by NewLine with any
        ' newline already there.
        If name = "p" OrElse name = "div" OrElse name = "li" OrElse name = "h1" OrElse name = "h2" OrElse name = "h3" OrElse name = "h4" OrElse name = "h5" OrElse name = "h6" OrElse name = "pre" Then
            NewLine(runs)
        End If
    End Sub

    Public Shared Sub Write(cell As ClosedXML.Excel.IXLCell, html As String)
        ' Only the contents are cleared, so the cell's existing style is kept.
        cell.Clear(ClosedXML.Excel.XLClearOptions.Contents)
        Dim runs = Parse(html)
        If runs.Count = 0 Then
            cell.Value = String.Empty
            Return
        End If
        Dim richText = cell.CreateRichText()
        For Each textRun In runs
            Dim formatted = richText.AddText(textRun.Text)
            formatted.Bold = textRun.Bold
            formatted.Italic = textRun.Italic
            formatted.Underline = If(textRun.Underline, ClosedXML.Excel.XLFontUnderlineValues.Single, ClosedXML.Excel.XLFontUnderlineValues.None)
        Next
        ' Wrapping lets the embedded line feeds show as separate lines. It is set only when some
        ' text was written.
        cell.Style.Alignment.WrapText = True
    End Sub
End Class
