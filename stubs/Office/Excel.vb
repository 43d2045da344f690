' Stand-in for the Office host's Excel object model (Microsoft.Office.Interop.Excel): workbooks are real
' .xlsx/.xlsm/.xltx/.xltm files opened with DocumentFormat.OpenXml; SaveAs xlCSV writes the first sheet
' as CSV, ExportAsFixedFormat writes the cell text of every sheet as a PDF.

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlCSV = 6
        xlOpenXMLWorkbook = 51
    End Enum

    Public Enum XlSaveAction
        xlDoNotSaveChanges = 2
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlSaveAsAccessMode
        xlExclusive = 3
    End Enum

    Public Enum XlSaveConflictResolution
        xlLocalSessionChanges = 2
    End Enum

    Public Class Application

        Friend ReadOnly moBooks As New List(Of Workbook)
        Public ReadOnly Property Workbooks As New Workbooks(Me)

        ''' <summary>The workbook opened last, Nothing when none is open (as in Excel).</summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return moBooks.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' A fixed value in this stub, where Excel reports the version of the application that is
        ''' running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"

        ''' <summary>
        ''' Each workbook is closed with its changes discarded, and this Application stays usable
        ''' afterwards, where Excel asks about unsaved workbooks (unless alerts are off) and then
        ''' ends.
        ''' </summary>
        Public Sub Quit()
            For Each oBook In moBooks.ToArray()
                oBook.Close(False)
            Next
        End Sub

    End Class

    Public Class Workbooks

        Private ReadOnly moApp As Application

        Friend Sub New(ByVal oApp As Application)
            moApp = oApp
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moApp.moBooks.Count
            End Get
        End Property

        ''' <summary>Opens the file and makes it active. Password is not needed: encrypted files are not supported.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing) As Workbook
            ' UpdateLinks and Format are not read here, where Excel uses them to update links and
            ' to split text files.
            Dim oBook As New Workbook(moApp, Filename, [ReadOnly] IsNot Nothing AndAlso CBool([ReadOnly]))
            moApp.moBooks.Add(oBook)
            Return oBook
        End Function

    End Class

    Public Class Workbook
        Inherits OfficeDocument

        Public ReadOnly Property Application As Application
        Private mbCsv As Boolean

        Friend Sub New(ByVal oApp As Application, ByVal sFileName As String, ByVal bReadOnly As Boolean)
            Application = oApp
            moFile = New OfficeFile(sFileName, bReadOnly, Function(s) SpreadsheetDocument.Open(s, True))
        End Sub

        Public Property Saved As Boolean
            Get
                Return moFile.Saved
            End Get
            Set(ByVal bValue As Boolean)
                moFile.Saved = bValue
            End Set
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return moFile.IsReadOnly
            End Get
        End Property

        Public Sub Save()
            If mbCsv Then SaveAs(FullName, XlFileFormat.xlCSV) Else moFile.Save()
        End Sub

        ''' <summary>xlCSV writes the first sheet as CSV and the workbook then stands for that file; otherwise
        ''' the kind (workbook/template, macro-enabled) follows the extension. AccessMode and ConflictResolution
        ''' make no difference with one session.</summary>
        Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing, Optional ByVal AccessMode As Object = Nothing, Optional ByVal ConflictResolution As Object = Nothing)
            mbCsv = FileFormat IsNot Nothing AndAlso CInt(FileFormat) = XlFileFormat.xlCSV
            If mbCsv Then
                ' Excel writes the active sheet as its cells display, but this writes the first
                ' sheet with the raw stored values (numbers unformatted, dates as serial numbers).
                File.WriteAllLines(Filename, Sheets().FirstOrDefault().Select(
                    Function(oRow) String.Join(",", oRow.Select(Function(s) If(s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & s.Replace("""", """""") & """", s)))))
                moFile.FullName = IO.Path.GetFullPath(Filename)
                moFile.Saved = True
                Return
            End If
            Dim oPackage = DirectCast(moFile.Package, SpreadsheetDocument)
            Dim aTypes = {SpreadsheetDocumentType.Workbook, SpreadsheetDocumentType.MacroEnabledWorkbook, SpreadsheetDocumentType.Template, SpreadsheetDocumentType.MacroEnabledTemplate}
            Dim nType = Array.IndexOf({".xlsx", ".xlsm", ".xltx", ".xltm"}, IO.Path.GetExtension(Filename).ToLowerInvariant())
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = XlFileFormat.xlOpenXMLWorkbook Then nType = 0
            If nType >= 0 AndAlso aTypes(nType) <> oPackage.DocumentType Then oPackage.ChangeDocumentType(aTypes(nType))
            moFile.SaveTo(Filename)
        End Sub

        ''' <summary>SaveChanges True saves changes (as Excel, any non-zero value counts as True); False discards them.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            moFile.Close(SaveChanges)
            Application.moBooks.Remove(Me)
        End Sub

        ''' <summary>Writes each sheet's cell text (tab-separated rows) as a PDF; Quality does not change plain text.</summary>
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing)
            ' Type is not checked, so any value gives a PDF, where Excel writes XPS for xlTypeXPS.
            Dim sFileName As String = If(Filename Is Nothing, IO.Path.ChangeExtension(FullName, ".pdf"), CStr(Filename))
            OfficeFile.WritePdf(sFileName, Sheets().Select(Function(oRows) oRows.Select(Function(oRow) String.Join(vbTab, oRow))))
        End Sub

        ' Every worksheet as rows of cell text, from A1; missing rows and cells are empty.
        Private Function Sheets() As List(Of List(Of List(Of String)))
            Dim oPart = DirectCast(moFile.Package, SpreadsheetDocument).WorkbookPart
            Dim oStrings = oPart.SharedStringTablePart?.SharedStringTable?.Elements(Of S.SharedStringItem)().ToList()
            Dim oSheets As New List(Of List(Of List(Of String)))
            For Each oSheet In oPart.Workbook.Sheets.Elements(Of S.Sheet)()
                Dim oSheetPart = TryCast(oPart.GetPartById(oSheet.Id.Value), WorksheetPart)
                If oSheetPart Is Nothing Then Continue For
                Dim oRows As New List(Of List(Of String))
                For Each oRow In oSheetPart.Worksheet.Descendants(Of S.Row)()
                    Dim oCells As New List(Of String)
                    While oRow.RowIndex IsNot Nothing AndAlso oRows.Count < oRow.RowIndex.Value - 1
                        oRows.Add(New List(Of String))
                    End While
                    For Each oCell In oRow.Elements(Of S.Cell)()
                        Dim sColumn = Regex.Match(If(oCell.CellReference?.Value, ""), "^[A-Z]+").Value
                        Dim nColumn = sColumn.Aggregate(0, Function(n, c) n * 26 + AscW(c) - 64)
                        While oCells.Count < nColumn - 1
                            oCells.Add("")
                        End While
                        oCells.Add(CellText(oCell, oStrings))
                    Next
                    oRows.Add(oCells)
                Next
                oSheets.Add(oRows)
            Next
            Return oSheets
        End Function

        Private Shared Function CellText(ByVal oCell As S.Cell, ByVal oStrings As List(Of S.SharedStringItem)) As String
            Dim sValue As String = If(oCell.CellValue?.Text, "")
            If oCell.DataType Is Nothing Then Return sValue
            If oCell.DataType.Value = S.CellValues.SharedString Then Return oStrings(CInt(sValue)).InnerText
            If oCell.DataType.Value = S.CellValues.InlineString Then Return oCell.InlineString?.InnerText
            If oCell.DataType.Value = S.CellValues.Boolean Then Return If(sValue = "1", "TRUE", "FALSE")
            Return sValue
        End Function

    End Class

End Namespace
