Imports Word = Microsoft.Office.Interop.Word

Public Class SaveToCaseTests

    <Fact>
    Public Sub StoreDocumentInCase_StoresTheDocumentWithANewTrackReferenceAndDiaryEntry()
        TestCase.Ready()
        Dim oWord As New Word.Application
        Dim oDoc As Word.Document = oWord.Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), "Letter.docx"), "Dear Sir"))
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moWordApp = oWord}

        Dim nTrackReference As Integer = oCaseDoc.StoreDocumentInCase(oDoc, "Letter", "Word", ".docx", TestCase.Matter, "", "LETT", "CONV", 0)

        Assert.True(nTrackReference > 0)
        Dim sStored As String = CStr(TestCase.Scalar("SELECT [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = " & nTrackReference))
        Assert.True(File.Exists(sStored))
        Assert.Equal("Letter", TestCase.Scalar("SELECT [TEXT1] FROM [dbo].[diary] JOIN [dbo].[DiaryAttachments] ON [DiaryID] = [ACTIONID] WHERE [TrackReference] = " & nTrackReference))
        Assert.Equal(nTrackReference.ToString, CStr(oDoc.CustomDocumentProperties.Item("EvlavelTrackReference").Value))
    End Sub

End Class
