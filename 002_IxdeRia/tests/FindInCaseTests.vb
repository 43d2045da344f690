Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Word = Microsoft.Office.Interop.Word
Imports Codes = IxdeRia.CaseDoc.FindInCaseReturnCodes

''' <summary>
''' Find in case: CaseDoc.FindInCase finds the open document's track reference and asks the host, through the
''' Open...FromTrackReference event that fits the stored file, to show it in the case.
''' </summary>
Public Class FindInCaseTests

    ''' <summary>
    ''' Names of the events raised, as "&lt;kind&gt; &lt;track reference&gt;", in raise order. Find
    ''' appends to it and each test compares the whole list, so one unexpected event fails the
    ''' assertion.
    ''' </summary>
    Private ReadOnly moRaised As New List(Of String)

    <Fact>
    Public Sub FindInCase_CaseDocument_RaisesOpenWordDocumentWithItsTrackReference()
        Dim oWord As New Word.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moWordApp = oWord}
        ' CaseFile.Store returns the track reference the stored document was given. The test then
        ' expects exactly one Word event that carries it.
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oWord.Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Sir")), "Word")

        Assert.Equal(Codes.Success, Find(oCaseDoc))

        Assert.Equal({"Word " & nTrackReference}, moRaised)
    End Sub

    <Fact>
    Public Sub FindInCase_RaisesTheEventOfTheStoredFileTypeElseOfTheApplication()
        TestCase.Ready()
        ' Track references come from NewRow in turn. If the table's highest reference is 7, nPdf
        ' is 8 with a .pdf row, nBook is 9 with a .xlsx row, and nNone is 10 + 1000 = 1010 with no
        ' row at all.
        Dim nPdf As Integer = NewRow(".pdf"), nBook As Integer = NewRow(".xlsx"), nNone As Integer = NewRow(Nothing)
        ' A Word document whose property names a stored PDF.
        Dim oWord As New Word.Application
        ' Here the document property, not the file name, carries the reference. The stored row's
        ' .pdf extension makes it a PDF event although a Word document is open.
        oWord.Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Scan.docx"), "x")).CustomDocumentProperties.Add("EvlavelTrackReference", False, 4, nPdf.ToString)
        Assert.Equal(Codes.Success, Find(New IxdeRia.CaseDoc With {.moWordApp = oWord}))
        ' Workbook and presentation without properties: the number after the last "_" of the name.
        Dim oExcel As New Excel.Application
        oExcel.Workbooks.Open(TestCase.NewExcelFile(Path.Combine(TestCase.NewFolder(), "Costs_" & nBook & ".xlsx"), "x"))
        Assert.Equal(Codes.Success, Find(New IxdeRia.CaseDoc With {.moExcelApp = oExcel}))
        Dim oPowerPoint As New PowerPoint.Application
        ' nNone has no row, so there is no stored file type, and the event follows the application
        ' that holds the presentation.
        oPowerPoint.Presentations.Open(TestCase.NewPowerPointFile(Path.Combine(TestCase.NewFolder(), "Deck_" & nNone & ".pptx")))
        Assert.Equal(Codes.Success, Find(New IxdeRia.CaseDoc With {.moPowerPointApp = oPowerPoint}))

        Assert.Equal({"PDF " & nPdf, "Excel " & nBook, "PowerPoint " & nNone}, moRaised)
    End Sub

    <Fact>
    Public Sub FindInCase_WithoutApplicationDocumentOrTrackReference_RaisesNothing()
        Dim oPowerPoint As New PowerPoint.Application
        oPowerPoint.Presentations.Open(TestCase.NewPowerPointFile(Path.Combine(TestCase.NewFolder(), "Deck.pptx")))

        ' The four cases fail in order of the checks: no application set, then an application with
        ' no open document, then an open presentation that has no property and no "_" number in
        ' its name.
        Assert.Equal(Codes.NoValidApplication, Find(New IxdeRia.CaseDoc))
        Assert.Equal(Codes.NoOpenDocument, Find(New IxdeRia.CaseDoc With {.moWordApp = New Word.Application}))
        Assert.Equal(Codes.NoOpenDocument, Find(New IxdeRia.CaseDoc With {.moExcelApp = New Excel.Application}))
        Assert.Equal(Codes.NotFound, Find(New IxdeRia.CaseDoc With {.moPowerPointApp = oPowerPoint}))
        Assert.Empty(moRaised)
    End Sub

    ''' <summary>FindInCase with the host's handlers on the Shared events, which note what was raised.</summary>
    Private Function Find(ByVal oCaseDoc As IxdeRia.CaseDoc) As Codes
        ' The handlers go on Shared events, so they outlive this CaseDoc. The Finally removes them
        ' so a later test does not record into this instance's list, even when FindInCase throws.
        Dim oWord As IxdeRia.CaseDoc.OpenWordDocumentFromTrackReferenceEventHandler = Sub(n) moRaised.Add("Word " & n)
        Dim oExcel As IxdeRia.CaseDoc.OpenExcelDocumentFromTrackReferenceEventHandler = Sub(n) moRaised.Add("Excel " & n)
        Dim oPowerPoint As IxdeRia.CaseDoc.OpenPowerpointDocumentFromTrackReferenceEventHandler = Sub(n) moRaised.Add("PowerPoint " & n)
        Dim oPdf As IxdeRia.CaseDoc.OpenPDFFromTrackReferenceEventHandler = Sub(n) moRaised.Add("PDF " & n)
        AddHandler IxdeRia.CaseDoc.OpenWordDocumentFromTrackReference, oWord
        AddHandler IxdeRia.CaseDoc.OpenExcelDocumentFromTrackReference, oExcel
        AddHandler IxdeRia.CaseDoc.OpenPowerpointDocumentFromTrackReference, oPowerPoint
        AddHandler IxdeRia.CaseDoc.OpenPDFFromTrackReference, oPdf
        Try
            Return oCaseDoc.FindInCase()
        Finally
            RemoveHandler IxdeRia.CaseDoc.OpenWordDocumentFromTrackReference, oWord
            RemoveHandler IxdeRia.CaseDoc.OpenExcelDocumentFromTrackReference, oExcel
            RemoveHandler IxdeRia.CaseDoc.OpenPowerpointDocumentFromTrackReference, oPowerPoint
            RemoveHandler IxdeRia.CaseDoc.OpenPDFFromTrackReference, oPdf
        End Try
    End Function

    ''' <summary>A new case document row whose file has the extension (Nothing: no row); its track reference.</summary>
    Private Shared Function NewRow(ByVal sExtension As String) As Integer
        ' Takes one past the table's highest TrackReference, or 1 on an empty table because of
        ' COALESCE.
        Dim nTrackReference As Integer = CInt(TestCase.Scalar("SELECT COALESCE(MAX([TrackReference]), 0) + 1 FROM [dbo].[DiaryAttachments]"))
        If sExtension IsNot Nothing Then TestCase.Run("INSERT INTO [dbo].[DiaryAttachments] ([TrackReference], [CASECODE], [FILEPATH]) VALUES (" & nTrackReference & ", '" & TestCase.Matter & "', 'Doc_" & nTrackReference & sExtension & "')")
        ' A reference without a row is pushed 1000 past the next free one. The next NewRow call
        ' gets that same next number again and inserts its row there, not at this one.
        Return If(sExtension Is Nothing, nTrackReference + 1000, nTrackReference)
    End Function

End Class
