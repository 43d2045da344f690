Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Word = Microsoft.Office.Interop.Word

''' <summary>PDF conversion: CaseDoc.ConvertToPDF of an open document and of a file on disk.</summary>
Public Class PdfTests

    <Fact>
    Public Sub ConvertToPDF_OpenDocument_WritesItsTextAsNameDotPdfInTheTempFolder()
        Dim oDoc As Word.Document = New Word.Application().Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Sir"))
        Dim sTemp As String = TestCase.NewFolder()

        Dim sPdf As String = IxdeRia.CaseDoc.ConvertToPDF(oDoc, sTemp, False)

        ' The PDF is named after the document's full name with .pdf appended, in the given folder,
        ' so Letter.docx becomes Letter.docx.pdf.
        Assert.Equal(Path.Combine(sTemp, "Letter.docx.pdf"), sPdf)
        Assert.Contains("Dear Sir", PdfText(sPdf))
    End Sub

    <Fact>
    Public Sub ConvertToPDF_OpenDocument_ConvertsWorkbooksAndPresentationsAndNothingElse()
        Dim sFolder As String = TestCase.NewFolder(), sTemp As String = TestCase.NewFolder()
        Dim oBook = New Excel.Application().Workbooks.Open(TestCase.NewExcelFile(Path.Combine(sFolder, "Costs.xlsx"), "Fees to date"))
        Dim oPres = New PowerPoint.Application().Presentations.Open(TestCase.NewPowerPointFile(Path.Combine(sFolder, "Deck.pptx")))

        Assert.Contains("Fees to date", PdfText(IxdeRia.CaseDoc.ConvertToPDF(oBook, sTemp, False)))
        ' With True the call still yields the path of a file that exists. Only the False call's
        ' name is checked.
        Assert.True(File.Exists(IxdeRia.CaseDoc.ConvertToPDF(oPres, sTemp, True)))
        Assert.Equal(Path.Combine(sTemp, "Deck.pptx.pdf"), IxdeRia.CaseDoc.ConvertToPDF(oPres, sTemp, False))
        ' An object that is not a Word, Excel or PowerPoint document gives an empty string rather
        ' than an exception.
        Assert.Equal("", IxdeRia.CaseDoc.ConvertToPDF(New Object, sTemp, False))
    End Sub

    <Fact>
    Public Sub ConvertToPDF_File_ConvertsACopyInTheTempFolder()
        Dim sFile As String = TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Madam")
        Dim aOriginal As Byte() = File.ReadAllBytes(sFile)
        Dim sTemp As String = TestCase.NewFolder()

        Dim sPdf As String = IxdeRia.CaseDoc.ConvertToPDF(sFile, sTemp, "DOCX", False)

        ' Here the extension is replaced, so Letter.docx comes back as Letter.PDF under the temp
        ' folder. The source bytes are compared afterwards to show that the conversion worked on a
        ' copy.
        Assert.StartsWith(sTemp, sPdf)
        Assert.EndsWith("Letter.PDF", sPdf)
        Assert.Contains("Dear Madam", PdfText(sPdf))
        Assert.Equal(aOriginal, File.ReadAllBytes(sFile))
    End Sub

    <Fact>
    Public Sub ConvertToPDF_File_ConvertsByTheExtensionGivenAndPassesOtherFilesThrough()
        Dim sFolder As String = TestCase.NewFolder(), sTemp As String = TestCase.NewFolder()
        Dim sBook As String = TestCase.NewExcelFile(Path.Combine(sFolder, "Costs.xlsx"), "Fees to date")

        Assert.Contains("Fees to date", PdfText(IxdeRia.CaseDoc.ConvertToPDF(sBook, sTemp, "XLSX", False)))
        Assert.True(File.Exists(IxdeRia.CaseDoc.ConvertToPDF(TestCase.NewPowerPointFile(Path.Combine(sFolder, "Deck.pptx")), sTemp, "PPTX", False)))
        ' The extension is given upper case without a dot; anything else is no conversion: the copy comes back.
        Dim sCopy As String = IxdeRia.CaseDoc.ConvertToPDF(sBook, sTemp, "xlsx", False)
        ' Lower-case "xlsx" matches no format, so the result keeps the source name but sits in the
        ' temp folder.
        Assert.EndsWith("Costs.xlsx", sCopy)
        Assert.StartsWith(sTemp, sCopy)
        Assert.True(File.Exists(sCopy))
    End Sub

    ''' <summary>The text of a PDF the Office stand-in wrote: its glyph codes (Tj) read back through the font's ToUnicode map.</summary>
    Private Shared Function PdfText(ByVal sPdf As String) As String
        ' Code page 28591 maps each byte to one character, so the file's hex strings can be
        ' matched as text.
        Dim sRaw As String = Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(sPdf))
        Dim oMap As New Dictionary(Of String, Char)
        ' Matches only single-code ranges, where the start and end codes are equal (the \1
        ' back-reference). Each maps a four-digit hex glyph code to the Unicode character in the
        ' third field. Only upper-case hex digits match.
        For Each oRange As Match In Regex.Matches(sRaw, "<([0-9A-F]{4})><\1><([0-9A-F]{4})>")
            oMap(oRange.Groups(1).Value) = ChrW(Convert.ToInt32(oRange.Groups(2).Value, 16))
        Next
        ' Each "<hex> Tj" string is cut into four-digit codes that are looked up in the map, so
        ' <00410042> gives the characters mapped to 0041 and 0042. Separate Tj texts are joined by
        ' line feeds, and a code absent from the map throws.
        Return String.Join(vbLf, Regex.Matches(sRaw, "<([0-9A-F]+)> Tj").Cast(Of Match).Select(
            Function(m) String.Concat(Enumerable.Range(0, m.Groups(1).Length \ 4).Select(Function(i) oMap(m.Groups(1).Value.Substring(i * 4, 4))))))
    End Function

End Class
