Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Version fields and document fields/properties: DocumentVersionInfo, UpdateDocFields, ShowDocInfo (up to and
''' with its WinForms DocProperties dialog) and UpdateWordTags.
''' </summary>
Public Class FieldsTests

    <Fact>
    Public Sub DocumentVersionInfo_InsertsTrackReferenceAndVersionFieldsAtTheSelection()
        Dim oDoc As Word.Document = Nothing
        Dim nTrackReference As Integer = StoredLetter(oDoc)
        ' The stored file itself open, as from the case folder.
        Dim oWord As New Word.Application
        oDoc = oWord.Documents.Open(CaseFile.Stored(nTrackReference))
        Dim bDone As Boolean

        ' DocumentVersionInfo(True) writes the track reference and a version part at the
        ' selection, which is the start of the freshly opened document.
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bDone = New IxdeRia.CaseDoc With {.moWordApp = oWord}.DocumentVersionInfo(True))

        Assert.True(bDone, oDialogs.Text)
        ' With track reference 42, the text reads "42.1Dear Sir". After the property becomes 5 and
        ' the fields update, it reads "42.5Dear Sir", so the version part is a field on
        ' EvlavelVersionNumber.
        Assert.StartsWith(nTrackReference & ".1Dear Sir", oDoc.Range.Text)
        oDoc.CustomDocumentProperties("EvlavelVersionNumber").Value = "5"
        oDoc.Range.Fields.Update()
        Assert.StartsWith(nTrackReference & ".5Dear Sir", oDoc.Range.Text)
    End Sub

    <Fact>
    Public Sub DocumentVersionInfo_OutsideTheCaseGivesTrackReference0_OnAnEarlierVersionRefuses()
        TestCase.Ready()
        Dim oWord As New Word.Application
        Dim oDoc = oWord.Documents.Open(NewLetter())
        Dim bDone As Boolean
        ' This new letter was never stored, so with False it gets just "0" and no version part.
        Dialogs.Answer(DialogResult.OK, Sub() bDone = New IxdeRia.CaseDoc With {.moWordApp = oWord}.DocumentVersionInfo(False))
        Assert.True(bDone)
        Assert.StartsWith("0Dear Sir", oDoc.Range.Text)

        ' oDoc now refers to a stored letter in another Word application; the first document is
        ' left as it was.
        Dim nTrackReference As Integer = StoredLetter(oDoc)
        oWord = New Word.Application
        oDoc = oWord.Documents.Open(CaseFile.Stored(nTrackReference))
        ' A version 2 row pointing at the same file makes the opened file an earlier version than
        ' the current one.
        TestCase.Run("INSERT INTO [dbo].[DiaryAttachmentVersioning] ([TrackReference], [Version], [FilePath]) SELECT [TrackReference], 2, [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = " & nTrackReference)
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bDone = New IxdeRia.CaseDoc With {.moWordApp = oWord}.DocumentVersionInfo(True))
        Assert.False(bDone)
        Assert.Contains("only be performed against the current version (2)", oDialogs.Text)
        ' The refusal leaves the document's text unchanged.
        Assert.StartsWith("Dear Sir", oDoc.Range.Text)
    End Sub

    <Fact>
    Public Sub UpdateDocFields_WritesTheNextVersionIntoPropertiesAndFieldsAndSaves()
        Dim oDoc As Word.Document = Nothing
        Dim nTrackReference As Integer = StoredLetter(oDoc)
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moWordApp = oDoc.Application}
        Dim bDone As Boolean

        ' UpdateDocFields(True) raises the version to 2, refreshes the field and saves. BodyText
        ' reads the file on disk, so the save is checked separately from Word's in-memory text.
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bDone = oCaseDoc.UpdateDocFields(True))

        Assert.True(bDone, oDialogs.Text)
        Assert.Equal("2", CaseFile.Prop(oDoc, "EvlavelVersionNumber"))
        Assert.StartsWith("2Dear Sir", oDoc.Range.Text)
        Assert.True(oDoc.Saved)
        Assert.StartsWith("2Dear Sir", BodyText(oDoc.FullName))
    End Sub

    <Fact>
    Public Sub UpdateDocFields_RefusesReadOnly_KeepsPropertiesWithoutRetrieving_FillsWorkbooks()
        TestCase.Ready()
        Dim sReadOnly As String = NewLetter()
        File.SetAttributes(sReadOnly, FileAttributes.ReadOnly)
        ' bDone starts as True, so a False result is the call's own return value.
        Dim bDone As Boolean = True
        Dim oWord As New Word.Application
        oWord.Documents.Open(sReadOnly)
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bDone = New IxdeRia.CaseDoc With {.moWordApp = oWord}.UpdateDocFields(False, False, True))
        Assert.False(bDone)
        Assert.Contains("Your file is Read Only", oDialogs.Text)

        ' Without retrieving, the fields show the properties as they are; the document is saved, then marked unsaved.
        Dim oDoc As Word.Document = Nothing
        StoredLetter(oDoc)
        oDoc.CustomDocumentProperties("EvlavelVersionNumber").Value = "7"
        ' The value 7 set by hand survives the call and reaches the saved file.
        Assert.True(New IxdeRia.CaseDoc With {.moWordApp = oDoc.Application}.UpdateDocFields(True, True, False))
        Assert.Equal("7", CaseFile.Prop(oDoc, "EvlavelVersionNumber"))
        Assert.StartsWith("7Dear Sir", BodyText(oDoc.FullName))
        Assert.False(oDoc.Saved)

        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
        oExcel.ActiveWorkbook.CustomDocumentProperties("EvlavelMatterReference").Value = "OLD/9"
        ' Called with no arguments on an Excel workbook, it puts the matter reference OLD/9 back
        ' to the case's matter, sets the version to 1, and leaves the workbook saved.
        Dialogs.Answer(DialogResult.OK, Sub() oCaseDoc.UpdateDocFields())
        Assert.Equal(TestCase.Matter, CaseFile.Prop(oExcel.ActiveWorkbook, "EvlavelMatterReference"))
        Assert.Equal("1", CaseFile.Prop(oExcel.ActiveWorkbook, "EvlavelVersionNumber"))
        Assert.True(oExcel.ActiveWorkbook.Saved)
    End Sub

    <Fact>
    Public Sub ShowDocInfo_RefreshesPropertiesAndFields_SavesAndShowsTheProperties()
        Dim oDoc As Word.Document = Nothing
        StoredLetter(oDoc)
        ' Version 0 and a wrong matter are set beforehand so the refresh is visible: ShowDocInfo
        ' restores the matter, and the saved file reads version 1.
        oDoc.CustomDocumentProperties("EvlavelVersionNumber").Value = "0"
        oDoc.CustomDocumentProperties("EvlavelMatterReference").Value = "OLD/9"

        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moWordApp = oDoc.Application}
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() oCaseDoc.ShowDocInfo())

        ' Dialogs records each title first, so joined text starting with "Properties" means the
        ' properties dialog was the first one shown.
        Assert.StartsWith("Properties", oDialogs.Text)
        Assert.Equal(TestCase.Matter, CaseFile.Prop(oDoc, "EvlavelMatterReference"))
        Assert.StartsWith("1Dear Sir", BodyText(oDoc.FullName))
    End Sub

    <Fact>
    Public Sub ProcessDocumentField_RecordsAPrefixedFieldAndSkipsAShortNameWithoutOne()
        TestCase.Ready()
        Using oData As New EvlavelData.KHData
            ' "Re" has no colon. "abc:Name" does, and its part up to and including the colon is
            ' what gets recorded as the prefix.
            IxdeRia.CaseDoc.ProcessDocumentField(oData, "SHORTNAME", "Re")
            IxdeRia.CaseDoc.ProcessDocumentField(oData, "SHORTNAME", "abc:Name")
        End Using
        ' The prefixes recorded for SHORTNAME, joined together, must equal "abc:" alone.
        Assert.Equal("abc:", TestCase.Scalar("SELECT GROUP_CONCAT([Prefix]) FROM [dbo].[SUFDocumentXRefs] WHERE [TemplateCode] = 'SHORTNAME'"))
    End Sub

    <Fact>
    Public Sub UpdateWordTags_RetypesEachBracketedTagOfBodyHeaderAndFooterAsOneRun()
        Dim sFile As String = Path.Combine(TestCase.NewFolder(), "Precedent.docx")
        ' Each tag is split across runs, such as "[Cli", "ent" and "Name],", in the body, one
        ' header and one footer.
        Using oPackage = WordprocessingDocument.Create(sFile, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim oMain = oPackage.AddMainDocumentPart()
            Dim oHeader = oMain.AddNewPart(Of HeaderPart)(), oFooter = oMain.AddNewPart(Of FooterPart)()
            oHeader.Header = New W.Header(Para("Ref [Our", "Ref]"))
            oFooter.Footer = New W.Footer(Para("[Pa", "ge] end"))
            oMain.Document = New W.Document(New W.Body(Para("Dear [Cli", "ent", "Name],"), Para("Re [Matter]")))
        End Using
        Dim oDoc = New Word.Application().Documents.Open(sFile)

        IxdeRia.CaseDoc.UpdateWordTags(oDoc)
        oDoc.Save()

        Using oPackage = WordprocessingDocument.Open(sFile, False)
            Dim oMain = oPackage.MainDocumentPart
            ' The Text elements of the body, first header and first footer are gathered. A whole
            ' tag found inside one element means it sits in one run.
            Dim oTexts = oMain.Document.Descendants(Of W.Text).Concat(oMain.HeaderParts.First().Header.Descendants(Of W.Text)).Concat(oMain.FooterParts.First().Footer.Descendants(Of W.Text)).Select(Function(t) t.Text).ToList()
            ' The body's text, with its runs joined, must be unchanged by the retyping.
            Assert.Equal("Dear [ClientName],Re [Matter]", oMain.Document.Body.InnerText)
            Assert.Contains(oTexts, Function(s) s.Contains("[ClientName]"))
            Assert.Contains(oTexts, Function(s) s.Contains("[OurRef]"))
            Assert.Contains(oTexts, Function(s) s.Contains("[Page]"))
        End Using
    End Sub

    Private Shared Function Para(ByVal ParamArray aRuns As String()) As W.Paragraph
        ' Each string becomes its own run with xml:space preserve, so spaces at a run's edges
        ' survive.
        Return New W.Paragraph(aRuns.Select(Function(s) New W.Run(New W.Text(s) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve})))
    End Function

    Private Shared Function NewLetter() As String
        Return TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Sir")
    End Function

    ''' <summary>A Word document stored in the case, open as its work copy, with a version field at its start.</summary>
    Private Shared Function StoredLetter(ByRef oDoc As Word.Document) As Integer
        Dim oWord As New Word.Application
        Dim nTrackReference As Integer = CaseFile.Store(New IxdeRia.CaseDoc With {.moWordApp = oWord}, oWord.Documents.Open(NewLetter()), "Word")
        oDoc = oWord.ActiveDocument
        ' The field goes at the selection, which is the start of the just-opened letter, and the
        ' save writes it to the work copy on disk.
        oWord.Selection.Fields.Add(oWord.Selection.Range, -1, "DOCPROPERTY EvlavelVersionNumber", True)
        oDoc.Save()
        Return nTrackReference
    End Function

    Private Shared Function BodyText(ByVal sFile As String) As String
        Using oPackage = WordprocessingDocument.Open(sFile, False)
            ' Reads the saved file, not Word's open copy.
            Return oPackage.MainDocumentPart.Document.Body.InnerText
        End Using
    End Function

End Class
