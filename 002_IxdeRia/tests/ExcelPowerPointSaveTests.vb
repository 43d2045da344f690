Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Packaging
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Saving an existing case workbook back (CaseDoc.SaveDocument → SaveExcelDocument) where its code differs from
''' the Word save. SavePowerPointDocument names System.Windows.Clipboard (WPF), so it cannot run under Mono.
''' </summary>
Public Class ExcelPowerPointSaveTests

    <Fact>
    Public Sub SaveDocument_Excel_CopiesTheEditedWorkbookOverItsStoredFile()
        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        ' The edit goes to the active workbook, which is the one just stored.
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
        CaseFile.Edit(oExcel.ActiveWorkbook, "overwritten")

        Dim bSaved As Boolean
        ' With an empty comment, the edited workbook is copied over the stored file and no version
        ' is added, so the versioning table keeps a single row for this reference.
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "", False))

        ' oDialogs.Text serves as the failure message, so any message box the save showed appears
        ' in a failed run.
        Assert.True(bSaved, oDialogs.Text)
        Assert.Contains("overwritten", CaseFile.StoredProperties(nTrackReference))
        Assert.Equal(1L, TestCase.Scalar("SELECT COUNT(1) FROM [dbo].[DiaryAttachmentVersioning] WHERE [TrackReference] = " & nTrackReference))
    End Sub

    <Fact>
    Public Sub SaveDocument_Excel_WithAComment_StoresANewVersionWithClientFoldersOrWithout()
        Try
            For Each sClientFolders As String In {"Y", "N"}
                ' Each pass sets UseClientDocumentFolderSecurity before creating its own Excel
                ' application and stored workbook. Finally removes the setting whatever the
                ' outcome.
                TestCase.Run("INSERT OR REPLACE INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('UseClientDocumentFolderSecurity', '" & sClientFolders & "')")
                Dim oExcel As New Excel.Application
                Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
                Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
                ' The work copy's path is taken before the save, so the test can check afterwards
                ' that the same workbook is active.
                Dim sWorkCopy As String = oExcel.ActiveWorkbook.FullName
                CaseFile.Edit(oExcel.ActiveWorkbook, "second " & sClientFolders)

                Dim bSaved As Boolean
                Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "Checked " & sClientFolders, False))

                Assert.True(bSaved, oDialogs.Text)
                ' A non-empty comment adds version 2, whose ShortComments holds the comment. The
                ' pass's letter, Y or N, in the text keeps the two passes apart.
                Assert.Equal("Checked " & sClientFolders, TestCase.Scalar("SELECT [ShortComments] FROM [dbo].[DiaryAttachmentVersioning] WHERE [Version] = 2 AND [TrackReference] = " & nTrackReference))
                Assert.Contains("second " & sClientFolders, CaseFile.StoredProperties(nTrackReference))
                ' Without client folders the text comes from a CSV export: the workbook is closed and opened again.
                Assert.Equal(sWorkCopy, oExcel.ActiveWorkbook.FullName)
                ' The open workbook's EvlavelVersionNumber property moves to 2 as well.
                Assert.Equal("2", CaseFile.Prop(oExcel.ActiveWorkbook, "EvlavelVersionNumber"))
            Next
        Finally
            TestCase.Run("DELETE FROM [dbo].[Settings] WHERE [KeyName] = 'UseClientDocumentFolderSecurity'")
        End Try
    End Sub

    ' Save to case's already-in-case choice 3 (a new version with its comment) for a copy of a case workbook opened from
    ' outside the work area: SaveDocumentToCase moves it into the work area, then saves it back (the dialog is WPF).
    <Fact>
    Public Sub SaveLocalCopy_ThenSaveDocument_StoresACaseWorkbookOpenedFromElsewhereAsANewVersion()
        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
        ' The copy has the stored file's name but sits in a fresh folder, outside the work area.
        Dim sCopy As String = Path.Combine(TestCase.NewFolder(), Path.GetFileName(CaseFile.Stored(nTrackReference)))
        File.Copy(CaseFile.Stored(nTrackReference), sCopy)
        Dim oCopy As Excel.Workbook = oExcel.Workbooks.Open(sCopy)
        CaseFile.Edit(oCopy, "from elsewhere")

        Dim bSaved As Boolean
        ' Both calls run under one Answer, so dialogs from either call are answered with OK.
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub()
                                                           oCaseDoc.SaveLocalCopy(oCopy, False, Path.GetFileName(sCopy))
                                                           bSaved = oCaseDoc.SaveDocument(0, "Sent back", False)
                                                       End Sub)

        Assert.True(bSaved, oDialogs.Text)
        Assert.Equal("Sent back", TestCase.Scalar("SELECT [ShortComments] FROM [dbo].[DiaryAttachmentVersioning] WHERE [Version] = 2 AND [TrackReference] = " & nTrackReference))
        Assert.Contains("from elsewhere", CaseFile.StoredProperties(nTrackReference))
        ' The copy still carries the original's EvlavelTrackReference after the two calls.
        Assert.Equal(nTrackReference.ToString, CaseFile.Prop(oCopy, "EvlavelTrackReference"))
    End Sub

    <Fact>
    Public Sub SaveDocument_Excel_RefusesAWorkbookCheckedOutToAnotherHandlerOrOnAnotherMachine()
        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
        ' The stored bytes are read before either attempt and compared at the end, showing that
        ' neither refused save changed the stored file.
        Dim aStored As Byte() = File.ReadAllBytes(CaseFile.Stored(nTrackReference))
        CaseFile.Edit(oExcel.ActiveWorkbook, "refused")
        ' bSaved starts as True, so a False result can only come from SaveDocument.
        Dim bSaved As Boolean = True

        ' This is a checkout by handler OTH on PC9, and the refusal message names that machine.
        TestCase.Run("INSERT INTO [dbo].[DiaryAttachmentCheckouts] ([TrackReference], [Handler], [LocalHost], [LocalPath], [CheckedOutDate]) VALUES (" & nTrackReference & ", 'OTH', 'PC9', 'x', GETDATE())")
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "", False))
        Assert.False(bSaved)
        Assert.Contains("Checked Out by Other Handler on PC9", oDialogs.Text)

        ' Changing the handler to TST leaves only the machine different, which produces the second
        ' message.
        TestCase.Run("UPDATE [dbo].[DiaryAttachmentCheckouts] SET [Handler] = 'TST' WHERE [TrackReference] = " & nTrackReference)
        oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "", False))
        Assert.False(bSaved)
        Assert.Contains("You Checked Out this spreadsheet on PC9", oDialogs.Text)
        Assert.Equal(aStored, File.ReadAllBytes(CaseFile.Stored(nTrackReference)))
    End Sub

    <Fact>
    Public Sub SaveDocument_Excel_PutsBackTheFolderAccessItGrantedWhenTheSaveIsRefused()
        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        Dim nTrackReference As Integer = CaseFile.Store(oCaseDoc, oExcel.Workbooks.Open(CaseFile.NewExcel()), "Excel")
        Dim sWorkCopy As String = oExcel.ActiveWorkbook.FullName
        ' The work copy is made read-only before the save, and the refused save must leave that
        ' attribute set.
        File.SetAttributes(sWorkCopy, FileAttributes.ReadOnly)
        TestCase.Run("INSERT INTO [dbo].[DiaryAttachmentCheckouts] ([TrackReference], [Handler], [LocalHost], [LocalPath], [CheckedOutDate]) VALUES (" & nTrackReference & ", 'OTH', 'PC9', 'x', GETDATE())")

        Dim bSaved As Boolean = True
        Dim oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "", False))

        Assert.False(bSaved)
        Assert.Contains("Checked Out by Other Handler", oDialogs.Text)
        Assert.True(File.GetAttributes(sWorkCopy).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub SaveDocument_ExcelPrecedent_FailsWhenTheTemplateStoreCannotBeReached()
        ' A precedent (template) workbook opened from the precedents folder, saved with the template store in use.
        TestCase.Ready()
        Dim oExcel As New Excel.Application
        Dim oCaseDoc As New IxdeRia.CaseDoc With {.moExcelApp = oExcel}
        ' The path replaces KHFramework in the app path with AzurePrecedents and adds a subfolder
        ' named by a new GUID, so each run gets its own folder.
        Dim sFile As String = Path.Combine(IxdeRia.CaseDoc.EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), Guid.NewGuid.ToString("N"), "Costs.xlsx")
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Dim oBook As Excel.Workbook = oExcel.Workbooks.Open(CaseFile.NewExcel())
        oBook.SaveAs(sFile)
        ' The two properties give the precedent its code and stored location.
        oBook.CustomDocumentProperties.Add("EvlavelPrecedentCode", False, 4, "XLF")
        oBook.CustomDocumentProperties.Add("EvlavelPrecedentLocation", False, 4, "XLF.xlsx")
        ' The store's environment value is saved here and restored in Finally, where the
        ' UseAzureBlobStorage setting is also removed.
        Dim sStore As String = Environment.GetEnvironmentVariable("EVLAVEL_BLOBSTORE")
        Dim bSaved As Boolean = True
        Dim oDialogs As Dialogs = Nothing
        Try
            TestCase.Run("INSERT OR REPLACE INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('UseAzureBlobStorage', 'Y')")
            ' The template store's folder is a file, as a store that cannot be reached.
            Environment.SetEnvironmentVariable("EVLAVEL_BLOBSTORE", TestCase.NewExcelFile(Path.Combine(TestCase.NewFolder(), "NoStore.xlsx"), ""))
            ' The assertions come after Finally, so the environment value and setting are restored
            ' before they run.
            oDialogs = Dialogs.Answer(DialogResult.OK, Sub() bSaved = oCaseDoc.SaveDocument(0, "", False))
        Finally
            Environment.SetEnvironmentVariable("EVLAVEL_BLOBSTORE", sStore)
            TestCase.Run("DELETE FROM [dbo].[Settings] WHERE [KeyName] = 'UseAzureBlobStorage'")
        End Try

        Assert.False(bSaved)
        Assert.Contains("Document was not saved", oDialogs.Text)
    End Sub

End Class

''' <summary>
''' Case documents as the add-in has them, for T2's tests: a new Office file stored in the case by
''' StoreDocumentInCase (rows, stored file, Evlavel* properties) and left open as its work copy.
''' </summary>
Friend Module CaseFile

    Function NewExcel() As String
        ' Each workbook gets a fresh folder, so the fixed name Costs.xlsx does not clash with
        ' another; its content is "Fees to date".
        Return TestCase.NewExcelFile(Path.Combine(TestCase.NewFolder(), "Costs.xlsx"), "Fees to date")
    End Function

    ''' <summary>Stores the open document (the application's active one) in the case; its track reference.</summary>
    Function Store(ByVal oCaseDoc As IxdeRia.CaseDoc, ByVal oDoc As Object, ByVal sFormat As String) As Integer
        TestCase.Ready()
        ' The name is the format plus six hex digits of a new GUID, which keeps stored names
        ' apart. The extension comes from the open document's own path.
        Dim nTrackReference As Integer = oCaseDoc.StoreDocumentInCase(oDoc, sFormat & Guid.NewGuid.ToString("N").Substring(0, 6), sFormat,
                                                                      Path.GetExtension(CStr(oDoc.FullName)), TestCase.Matter, "", "LETT", "CONV", 0)
        ' The test fails unless StoreDocumentInCase returned a positive track reference.
        Assert.True(nTrackReference > 0)
        Return nTrackReference
    End Function

    Function Stored(ByVal nTrackReference As Integer) As String
        Return CStr(TestCase.Scalar("SELECT [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = " & nTrackReference))
    End Function

    Function Prop(ByVal oDoc As Object, ByVal sName As String) As String
        ' oDoc is typed as Object, so the property is read late-bound and works for a Word
        ' document or an Excel workbook alike.
        Return CStr(oDoc.CustomDocumentProperties(sName).Value)
    End Function

    ''' <summary>The user's change to a document: a custom property the tests look for in the stored file.</summary>
    Sub Edit(ByVal oDoc As Object, ByVal sText As String)
        ' Adds a new custom property named Edit that holds the text. StoredProperties later looks
        ' for this text in the stored file's XML.
        oDoc.CustomDocumentProperties.Add("Edit", False, 4, sText)
    End Sub

    ''' <summary>The custom properties of the workbook's stored file, as XML.</summary>
    Function StoredProperties(ByVal nTrackReference As Integer) As String
        ' The package is opened read-only with the Open XML SDK. OuterXml includes the property
        ' values, so a Contains check on it finds an edit's text.
        Using oPackage = SpreadsheetDocument.Open(Stored(nTrackReference), False)
            Return oPackage.CustomFilePropertiesPart.Properties.OuterXml
        End Using
    End Function

End Module
