Imports System.Windows.Forms
Imports IxdeRia
Imports Word = Microsoft.Office.Interop.Word

''' <summary>The WinForms dialogs the add-in shows, opened on real case data under Xvfb and closed again.</summary>
Public Class DialogTests

    <Fact>
    Public Sub DocProperties_ShowsTheStoredDocument()
        Dim nTrackReference As Integer = StoreLetter("Lease")
        ' The form is built for version 2 of the stored letter, so the track reference and version
        ' boxes must read back as the reference followed by "/2".
        Using oForm As New DocProperties(TestCase.Matter, 0, nTrackReference, 2)
            oForm.Show()
            Assert.Equal("Lease document", oForm.txtDocName.Text & " " & oForm.txtDocType.Text)
            Assert.Equal(TestCase.Matter, oForm.txtCase.Text)
            Assert.Equal("Smith purchase", oForm.txtCaseDescription.Text)
            Assert.Equal("Test Handler", oForm.txtEnteredBy.Text)
            ' The entered-on date must be today's in "dd MMM yyyy" form, so storing the letter and
            ' this check have to fall on the same day.
            Assert.Equal(Date.Today.ToString("dd MMM yyyy"), oForm.txtEnteredOn.Text)
            Assert.Equal(TestCase.Scalar("SELECT [FILEPATH] FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = " & nTrackReference), oForm.txtDocPath.Text)
            Assert.Equal(nTrackReference & "/2", oForm.txtTrackReference.Text & "/" & oForm.txtVersion.Text)
            ' OK only hides the form; End Using disposes of it afterwards.
            oForm.btnOk.PerformClick()
            Assert.False(oForm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DocProperties_StaysBlankForAnUnknownDocumentOrNoDatabase()
        TestCase.Ready()
        Dim nChecks As Integer = 0
        ' CheckConnection is a shared event of CaseDoc, so the handler is removed in Finally;
        ' otherwise it would keep counting during later tests.
        Dim oCheck As CaseDoc.CheckConnectionEventHandler = Sub() nChecks += 1
        AddHandler CaseDoc.CheckConnection, oCheck
        Try
            Dim oForm As DocProperties = Nothing
            ' The form is assigned inside the action so that its constructor runs under Answer. An
            ' unknown track reference shows no dialog at all and leaves the boxes blank.
            Assert.Empty(Dialogs.Answer(DialogResult.OK, Sub() oForm = New DocProperties(TestCase.Matter, 0, 999999, 1)).Texts)
            Assert.Equal("", oForm.txtDocName.Text & oForm.txtCase.Text & oForm.txtTrackReference.Text)
            oForm.Dispose()
            ' Without a database, the constructor shows a dialog whose text holds ": 1 - " and
            ' raises CheckConnection. nChecks counts across both constructions, so the value 1
            ' also shows the first construction raised none.
            Dim oDialogs As Dialogs = AddinSession.WithoutDatabase(Function() Dialogs.Answer(DialogResult.OK, Sub() oForm = New DocProperties(TestCase.Matter, 0, 1, 1)))
            Assert.Contains(": 1 - ", oDialogs.Text)
            Assert.Equal(1, nChecks)
            Assert.Equal("", oForm.txtDocName.Text & oForm.txtCase.Text & oForm.txtTrackReference.Text)
            oForm.Dispose()
        Finally
            RemoveHandler CaseDoc.CheckConnection, oCheck
        End Try
    End Sub

    <Fact>
    Public Sub AlreadyInCase_ReturnsSaveTheExistingDocument()
        Using oForm As AlreadyInCase = FoundInCase(StoreLetter("Lease renewal"))
            oForm.Show()
            oForm.btnSaveExisting.PerformClick()
            Assert.Equal(2, oForm.nResult)
            Assert.False(oForm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub AlreadyInCase_NewVersionNeedsACommentAndCancelStepsBack()
        Using oForm As AlreadyInCase = FoundInCase(StoreLetter("Lease extension"))
            oForm.Show()
            oForm.btnSaveNewVersion.PerformClick()
            ' A comment made only of spaces is refused, and the dialog stays visible.
            oForm.tbVersionComment.Text = "   "
            oForm.btnNewVersionOK.PerformClick()
            Assert.True(oForm.Visible)
            ' Cancel steps back to the first choice: Save New is enabled again and the comment box
            ' is hidden.
            oForm.btnCancel.PerformClick()
            Assert.True(oForm.Visible AndAlso oForm.btnSaveNew.Enabled AndAlso Not oForm.tbVersionComment.Visible)
            oForm.btnSaveNewVersion.PerformClick()
            oForm.tbVersionComment.Text = " Tenant's changes"
            oForm.btnNewVersionOK.PerformClick()
            Assert.Equal(3, oForm.nResult)
            ' The comment is kept exactly as typed, including the leading space.
            Assert.Equal(" Tenant's changes", oForm.sNewVersionComment)
            Assert.False(oForm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub fSaving_WithNoOfficeApplication_ComesBackWithTheFailureCode()
        For Each bAsVersion As Boolean In {True, False}
            ' Both values of SaveAsVersion are run. Without an Office application, each ends with
            ' nResult 6 and no new track reference.
            Using oForm As New fSaving With {.moCaseDoc = New CaseDoc, .SaveAsVersion = bAsVersion}, oGuard As New Timer With {.Interval = 5000, .Enabled = True}
                ' Mono raises no Activated without a window manager (Xvfb); the dialog gets it as on Windows. The guard
                ' closes a dialog that never closes itself.
                AddHandler oForm.Shown, Sub() GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oForm, {EventArgs.Empty})
                AddHandler oGuard.Tick, Sub() oForm.Close()
                oForm.ShowDialog()
                Assert.Equal(6, oForm.nResult)
                Assert.Equal(0, oForm.nNewAzureTrackReference)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub fAbout_ShowsTheAddinOfficeAndCaseFolder()
        TestCase.Ready()
        Dim oWord As New Word.Application
        ' Given a Word application, the form takes the Office version from it, and the four
        ' server-side labels stay blank.
        Using oForm As New fAbout(oWord, "Save to Case", "2.1")
            oForm.Show()
            Assert.Equal(TestCase.CaseFolder, oForm.lblSaveToPath.Text)
            Assert.Equal(CStr(oWord.Version), oForm.lblOfficeVersion.Text)
            Assert.Equal("Save to Case 2.1", oForm.lblAddin.Text & " " & oForm.lblAddinVersion.Text)
            Assert.Equal("", oForm.lblUNCEquivalent.Text & oForm.lblSAM.Text & oForm.lblServer.Text & oForm.lblDatabase.Text)
            oForm.btnOK.PerformClick()
            Assert.False(oForm.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub fAbout_ShowsTheServerOnlyWithSamIniAndTheUncDrive()
        TestCase.Ready()
        Dim sSam As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sam.ini")
        ' An empty sam.ini beside the test assembly and a UNCPath setting are what this test adds.
        ' Finally removes both, so later fAbout tests see neither.
        File.WriteAllText(sSam, "")
        TestCase.Run("INSERT INTO [dbo].[Settings] ([KeyName], [KeyValue]) VALUES ('UNCPath', '\\files\cases')")
        Try
            ' The form is never shown: its labels are already filled when the constructor returns.
            ' With no Office application, the version label is blank.
            Using oForm As New fAbout(Nothing, "Save to Case", "2.1")
                ' The label's backslashes become forward slashes before the comparison, to match
                ' the path that Path.Combine built.
                Assert.Equal(sSam, oForm.lblSAM.Text.Replace("\", "/"))
                Assert.Equal(Environment.GetEnvironmentVariable("EVLAVEL_DATABASE"), oForm.lblDatabase.Text)
                Assert.NotEqual("", oForm.lblServer.Text)
                ' The first two characters of the case folder form the drive, so a case folder
                ' such as "C:\Cases" expects "C: = \\files\cases".
                Assert.Equal(TestCase.CaseFolder.Substring(0, 2) & " = \\files\cases", oForm.lblUNCEquivalent.Text)
                Assert.Equal("", oForm.lblOfficeVersion.Text)
            End Using
        Finally
            TestCase.Run("DELETE FROM [dbo].[Settings] WHERE [KeyName] = 'UNCPath'")
            File.Delete(sSam)
        End Try
    End Sub

    ''' <summary>A Word letter stored in the case under the name; its track reference.</summary>
    Private Shared Function StoreLetter(ByVal sName As String) As Integer
        TestCase.Ready()
        Dim oWord As New Word.Application
        ' Each letter is a new .docx in a fresh folder, with its name as its only text, opened in
        ' its own Word application.
        Dim oDoc As Word.Document = oWord.Documents.Open(TestCase.NewWordFile(Path.Combine(TestCase.NewFolder(), sName & ".docx"), sName))
        ' Returns the track reference that StoreDocumentInCase gives. The opened document is not
        ' closed here.
        Return New CaseDoc With {.moWordApp = oWord}.StoreDocumentInCase(oDoc, sName, "Word", ".docx", TestCase.Matter, "", "LETT", "CONV", 0)
    End Function

    ''' <summary>The AlreadyInCase dialog filled, as its caller fills it, with the stored document's details.</summary>
    Private Shared Function FoundInCase(ByVal nTrackReference As Integer) As AlreadyInCase
        Dim oRow As DataRow
        Using oData As New EvlavelData.KHData
            ' Rows(0) throws if the join finds no row, that is, if the track reference has no
            ' attachment joined to a diary entry.
            oRow = oData.FillDataSetFromStatementWithoutTransaction("SELECT [DA].[NAME], [DA].[FILEPATH], [DA].[CASECODE], [D].[TEXT1] FROM [dbo].[DiaryAttachments] [DA] " &
                                                                   "JOIN [dbo].[diary] [D] ON [D].[ACTIONID] = [DA].[DiaryID] WHERE [DA].[TrackReference] = " & nTrackReference).Tables(0).Rows(0)
        End Using
        ' oRow outlives the disposed data object. The form is filled the way its caller fills it,
        ' before it is shown.
        Dim oForm As New AlreadyInCase
        oForm.txtDocName.Text = CStr(oRow("NAME"))
        oForm.txtDocPath.Text = CStr(oRow("FILEPATH"))
        oForm.txtTrackRef.Text = nTrackReference.ToString
        oForm.txtCase.Text = CStr(oRow("CASECODE"))
        oForm.txtAction.Text = CStr(oRow("TEXT1"))
        Return oForm
    End Function
End Class
