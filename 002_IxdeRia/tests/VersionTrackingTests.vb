Imports IxdeRia

''' <summary>The version and write time a case document was opened with (kept by the add-in for the session) and the
''' case's latest saved version: what the save back to the case checks before it writes.</summary>
Public Class VersionTrackingTests

    <Fact>
    Public Sub StoreLastWriteTime_KeepsTheVersionAndWriteTimeTheDocumentWasOpenedWith()
        Dim dOpened As New Date(2024, 3, 5, 14, 7, 9)

        ' Reference 2000001 is not used by any other test in this class, so the pair read back can
        ' only come from this call.
        CaseDoc.StoreLastWriteTime(2000001, 4, dOpened)

        Assert.Equal(4, CaseDoc.LastOpenedVersion(2000001))
        Assert.Equal(dOpened, CaseDoc.LastOpenedDate(2000001))
    End Sub

    <Fact>
    Public Sub LastSavedVersionAndDate_AreTheLatestVersionAndItsFilesWriteTime()
        TestCase.Ready()
        Dim sFolder As String = TestCase.NewFolder(), dSaved As New Date(2024, 3, 5, 14, 7, 9)
        For nVersion As Integer = 1 To 2
            Dim sFile As String = TestCase.NewWordFile(Path.Combine(sFolder, "Lease_V" & nVersion & ".docx"), "Version " & nVersion)
            ' Version n's file gets the write time dSaved plus n days, so the latest version, 2,
            ' is stamped dSaved plus two days.
            File.SetLastWriteTime(sFile, dSaved.AddDays(nVersion))
            ' The insert names no columns, so the values follow the table's own column order.
            TestCase.Run("INSERT INTO [dbo].[DiaryAttachmentVersioning] VALUES (2000002, " & nVersion & ", '" & sFile & "', 'Draft', 'TST', GETDATE())")
        Next

        ' Version 2 is the highest row for 2000002. Its date comes from its file's write time, not
        ' from the row's GETDATE().
        Assert.Equal(2, CaseDoc.LastSavedVersion(2000002))
        Assert.Equal(dSaved.AddDays(2), CaseDoc.LastSavedDate(2000002))
    End Sub

    <Fact>
    Public Sub Tracking_KeepsTheLastOpenIgnoresNoTrackReferenceAndGivesNothingForAnUnknownDocument()
        TestCase.Ready()
        CaseDoc.StoreLastWriteTime(2000003, 1, #3/5/2024#)
        ' A second open of the same reference replaces the first, so version 2 and its date are
        ' expected.
        CaseDoc.StoreLastWriteTime(2000003, 2, #3/6/2024#)
        ' Reference 0 is the no-track reference. Nothing is kept under it, so reading it back
        ' gives 0 and Date.MinValue.
        CaseDoc.StoreLastWriteTime(0, 5, #3/7/2024#)

        Assert.Equal((2, #3/6/2024#), (CaseDoc.LastOpenedVersion(2000003), CaseDoc.LastOpenedDate(2000003)))
        Assert.Equal((0, Date.MinValue), (CaseDoc.LastOpenedVersion(0), CaseDoc.LastOpenedDate(0)))
        ' 2000004 has no versioning rows, so both lookups give their empty values.
        Assert.Equal((0, Date.MinValue), (CaseDoc.LastSavedVersion(2000004), CaseDoc.LastSavedDate(2000004)))
    End Sub

End Class
