Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Storing an open Word document in the case, either as a new document or as the next version of a
''' stored one.
''' </summary>
Public Class SaveToCaseTests

    <Fact>
    Public Sub StoreDocumentInCase_StoresTheDocumentWithANewTrackReferenceAndDiaryEntry()
        TestCase.Ready()
        Dim oWord As New Word.Application
        Dim oDoc As Word.Document = oWord.Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Sir"))
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moWordApp = oWord}

        Dim nTrackReference As Integer = oCaseDoc.StoreDocumentInCase(oDoc, "Letter", "Word", ".docx", TestCase.Matter, "", "LETT", "CONV", 0)

        ' A positive reference is returned, and the attachment row points at a file that exists.
        ' Its diary entry's TEXT1 holds the description, and the same reference is written into
        ' the document's EvlavelTrackReference property.
        Assert.True(nTrackReference > 0)
        Dim sStored As String = CStr(TestCase.Scalar("SELECT [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = " & nTrackReference))
        Assert.True(File.Exists(sStored))
        Assert.Equal("Letter", TestCase.Scalar("SELECT [TEXT1] FROM [dbo].[diary] JOIN [dbo].[DiaryAttachments] ON [DiaryID] = [ACTIONID] WHERE [TrackReference] = " & nTrackReference))
        Assert.Equal(nTrackReference.ToString, CStr(oDoc.CustomDocumentProperties.Item("EvlavelTrackReference").Value))
    End Sub

    ' Save as a new version: SaveAsVersion's matter and document choice is a WPF dialog (RalroRia.MatSearch), so the
    ' version is stored as it does once the user has picked the document.
    <Fact>
    Public Sub StoreVersionInCase_StoresTheEditedWordDocumentAsTheCaseDocumentsNextVersion()
        Dim o As New CaseWordDocument
        o.Type("Edited ")
        Dim oSet As New List(Of Integer)
        ' Records each SetFileAsTrackReference raise by the reference it carries.
        Dim oHandler As IxdeRia.CaseDoc.SetFileAsTrackReferenceEventHandler = Sub(oDoc, nTrackReference) oSet.Add(nTrackReference)
        AddHandler IxdeRia.CaseDoc.SetFileAsTrackReference, oHandler
        Try
            Dim nStored As Integer
            ' Dialogs.Answer answers any dialog with OK while the call runs, and an empty Texts
            ' list means no message was shown. The new version keeps the document's track
            ' reference.
            Assert.Empty(Dialogs.Answer(Windows.Forms.DialogResult.OK, Sub() nStored = o.CaseDoc.StoreVersionInCase(o.Doc, False, o.TrackReference, o.Stored, "Second draft", ".docx")).Texts)
            Assert.Equal(o.TrackReference, nStored)
        Finally
            RemoveHandler IxdeRia.CaseDoc.SetFileAsTrackReference, oHandler
        End Try

        ' Version 2 carries the note passed in and the edited text, and version 1 is kept.
        Assert.Equal("1 Saved to case | First draft | 2 Second draft | Edited First draft", o.Versions())
        Assert.Equal({o.TrackReference}, oSet)
        ' The document's version property and the stored last-opened version both move to 2.
        Assert.Equal("2", CStr(o.Doc.CustomDocumentProperties.Item("EvlavelVersionNumber").Value))
        Assert.Equal(2, IxdeRia.CaseDoc.LastOpenedVersion(o.TrackReference))
    End Sub

End Class
