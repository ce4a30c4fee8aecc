' Fills the Formation_client sheet of a copy of the Excel template with one row per catalogue
' item, then returns how many data rows were written. Export works on a temporary copy of the
' template and saves the result to a second temporary file. ValidateGeneratedWorkbook checks that
' file, and CopyValidatedWorkbook stages it in the target folder, checks it again and renames it
' into place. Both temporary files are removed in the Finally block, whether the export succeeds
' or fails.
Imports System.IO
Imports System.IO.Compression
Imports ClosedXML.Excel

Public NotInheritable Class EdofWorkbookExporter
    Public Const SheetName As String = "Formation_client"

    Private Sub New()
    End Sub

    Public Shared Function Export(templatePath As String,
                                  outputPath As String,
                                  result As EdofRecoveryResult,
                                  siret As String) As Integer
        If Not File.Exists(templatePath) Then
            Throw New FileNotFoundException("Le modèle Excel RENRODOR est introuvable.", templatePath)
        End If
        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
        If String.IsNullOrWhiteSpace(outputPath) Then Throw New ArgumentException("Le chemin d'enregistrement est vide.", NameOf(outputPath))

        ' Random GUID names keep concurrent exports from colliding, and working on a copy leaves
        ' the template file itself unmodified.
        Dim workingCopy As String = Path.Combine(Path.GetTempPath(), "RENRODOR-EDOF-modele-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim stagedOutput As String = Path.Combine(Path.GetTempPath(), "RENRODOR-EDOF-genere-" & Guid.NewGuid().ToString("N") & ".xlsx")
        File.Copy(templatePath, workingCopy, overwrite:=True)

        Try
            Dim dataRows As Integer
            Using workbook As New XLWorkbook(workingCopy)
                Dim worksheet As IXLWorksheet = Nothing
                If Not workbook.TryGetWorksheet(SheetName, worksheet) Then
                    Throw New InvalidOperationException("La feuille Formation_client est absente du modèle.")
                End If

                Dim lastColumn As IXLColumn = worksheet.LastColumnUsed()
                ' The 114-column check and the distinct-header check protect the mapping, because
                ' row 1 headers are the keys used to look up each mapped value.
                If lastColumn Is Nothing OrElse lastColumn.ColumnNumber() <> 114 Then
                    Throw New InvalidOperationException("Le modèle doit contenir exactement 114 colonnes.")
                End If

                Dim headers As List(Of String) = Enumerable.Range(1, 114).Select(
                    Function(index) worksheet.Cell(1, index).GetString()).ToList()
                If headers.Distinct(StringComparer.Ordinal).Count() <> 114 Then
                    Throw New InvalidOperationException("Les en-têtes du modèle sont invalides ou dupliqués.")
                End If

                Dim lastRow As IXLRow = worksheet.LastRowUsed()
                ' Only contents are cleared from row 2 to the last used row, so the template's
                ' formatting and the header row are kept.
                If lastRow IsNot Nothing AndAlso lastRow.RowNumber() > 1 Then
                    worksheet.Range(2, 1, lastRow.RowNumber(), 114).Clear(XLClearOptions.Contents)
                End If

                Dim targetRow As Integer = 2
                For Each item In result.Items
                    ' Map receives result.Warnings and may add to it while mapping each item.
                    Dim values = EdofCatalogueMapper.Map(item, siret, result.Warnings)
                    Dim formationNumber As String = Nothing
                    ' Example items are skipped before targetRow advances, so they leave no blank
                    ' row behind.
                    If values.TryGetValue("numero_formation", formationNumber) AndAlso formationNumber.StartsWith("EXEMPLE-", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    For columnIndex As Integer = 1 To 114
                        Dim header As String = headers(columnIndex - 1)
                        Dim value As String = Nothing
                        ' A header with no mapped value leaves its cell as cleared above; a
                        ' Nothing value is written as an empty string.
                        If values.TryGetValue(header, value) Then
                            If EdofCatalogueMapper.RichHeaders.Contains(header) Then
                                EdofHtmlToExcelConverter.Write(worksheet.Cell(targetRow, columnIndex), value)
                            Else
                                worksheet.Cell(targetRow, columnIndex).Value = If(value, String.Empty)
                            End If
                        End If
                    Next columnIndex
                    targetRow += 1
                Next

                ' targetRow starts at 2, so writing three items leaves it at 5 and gives 5 - 2 = 3
                ' rows.
                dataRows = targetRow - 2
                workbook.SaveAs(stagedOutput)
            End Using

            ValidateGeneratedWorkbook(stagedOutput)
            CopyValidatedWorkbook(stagedOutput, outputPath)
            Return dataRows
        Finally
            DeleteQuietly(workingCopy)
            DeleteQuietly(stagedOutput)
        End Try
    End Function

    ''' <summary>
    ''' Runs cheap checks first (existence, non-zero length, the two mandatory XLSX zip entries)
    ''' before loading the workbook with ClosedXML. It then confirms the sheet and its 114 columns
    ''' survived the save, and throws InvalidDataException on any failure.
    ''' </summary>
    Private Shared Sub ValidateGeneratedWorkbook(path As String)
        If Not File.Exists(path) Then
            Throw New InvalidDataException("Le classeur Excel généré est introuvable.")
        End If
        Dim generated As New FileInfo(path)
        If generated.Length = 0 Then
            Throw New InvalidDataException("Le classeur Excel généré est vide.")
        End If

        Using archive As ZipArchive = ZipFile.OpenRead(path)
            If archive.GetEntry("[Content_Types].xml") Is Nothing OrElse archive.GetEntry("xl/workbook.xml") Is Nothing Then
                Throw New InvalidDataException("Le fichier généré n'est pas un classeur XLSX valide.")
            End If
        End Using

        Using workbook As New XLWorkbook(path)
            Dim worksheet As IXLWorksheet = Nothing
            If Not workbook.TryGetWorksheet(SheetName, worksheet) Then
                Throw New InvalidDataException("Le classeur généré ne contient pas la feuille Formation_client.")
            End If
            Dim lastColumn As IXLColumn = worksheet.LastColumnUsed()
            If lastColumn Is Nothing OrElse lastColumn.ColumnNumber() <> 114 Then
                Throw New InvalidDataException("Le classeur généré ne contient plus les 114 colonnes attendues.")
            End If
        End Using
    End Sub

    Private Shared Sub CopyValidatedWorkbook(sourcePath As String, outputPath As String)
        ' An existing file at the destination is refused, not overwritten.
        Dim destination As String = Path.GetFullPath(outputPath)
        Dim outputDirectory As String = Path.GetDirectoryName(destination)
        If String.IsNullOrWhiteSpace(outputDirectory) OrElse Not Directory.Exists(outputDirectory) Then
            Throw New DirectoryNotFoundException("Le dossier choisi pour l'enregistrement n'existe pas.")
        End If
        If File.Exists(destination) Then
            Throw New IOException("Un fichier portant déjà ce nom existe dans le dossier choisi.")
        End If
        ' The staged copy sits in the destination folder, so the final File.Move is a rename
        ' within one directory. If a file with the final name appears after the earlier check,
        ' that Move throws instead of replacing it.
        Dim stagedDestination As String = Path.Combine(outputDirectory, ".renrodor-edof-" & Guid.NewGuid().ToString("N") & ".xlsx")

        Try
            File.Copy(sourcePath, stagedDestination, overwrite:=False)
            ValidateGeneratedWorkbook(stagedDestination)
            File.Move(stagedDestination, destination)
        Finally
            ' After a successful Move the staged file no longer exists, so this only cleans up
            ' after a failed copy or validation.
            DeleteQuietly(stagedDestination)
        End Try
    End Sub

    ''' <summary>
    ''' Swallows every exception, so cleanup in Finally blocks never hides the error that caused the
    ''' exit.
    ''' </summary>
    Private Shared Sub DeleteQuietly(path As String)
        If String.IsNullOrWhiteSpace(path) Then Return
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub
End Class
