''' <summary>
''' CaseDoc.UndoCheckout deletes rows from DiaryAttachmentCheckouts, and these tests check which
''' rows it deletes. The first test passes the track reference and full path of a CaseWordDocument
''' fixture's open document, then expects no checkout row to remain for that reference. The second
''' test inserts seven checkouts one at a time, each under its own track reference. After each
''' insert it calls UndoCheckout with a path that may differ from the stored one. At the end it
''' compares each row's remaining count with whether that case should have been released.
''' </summary>
Public Class CheckoutTests

    <Fact>
    Public Sub UndoCheckout_ReleasesTheCheckoutOfTheDocumentOpenAtThatPath()
        Dim o As New CaseWordDocument

        IxdeRia.CaseDoc.UndoCheckout(o.TrackReference, o.Doc.FullName)

        Assert.Equal(0L, CLng(o.Query("SELECT COUNT(1) FROM [dbo].[DiaryAttachmentCheckouts] WHERE [TrackReference] = {0}")))
    End Sub

    <Fact>
    Public Sub UndoCheckout_MatchesOnlyThisHandlersCheckoutHereByPathMovedActionCopyOrCaseDocTempName()
        TestCase.Ready()
        ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
        Dim sHere As String = IxdeRia.CaseDoc.CKName(), sApp As String = IxdeRia.CaseDoc.EvlavelAppPath
        Dim sFolder As String = TestCase.NewFolder(), sElsewhere As String = TestCase.NewFolder()
        ' The add-in's own work area: the Office application's folder beside KHFramework.
        Dim sWorkArea As String = Path.Combine(Path.GetDirectoryName(sApp), Process.GetCurrentProcess.ProcessName, "Temp", "A1")
        ' Track reference, checkout (handler, machine, local path), the path given to UndoCheckout, released.
        Dim oCases = {(1000001, "TST", sHere, Path.Combine(sFolder, "Exact.docx"), Path.Combine(sFolder, "Exact.docx"), True),
                      (1000002, "TST", sHere, Path.Combine(sApp, "Temp", "MoveActionTemp", "Moved.docx"), Path.Combine(sWorkArea, "Moved.docx"), True),
                      (1000003, "TST", sHere, Path.Combine(sElsewhere, "Note.docx"), Path.Combine(Path.GetTempPath, "CaseDocTemp", "Note.docx"), True),
                      (1000004, "TST", sHere, Path.Combine(sFolder, "Copy.docx"), Path.Combine(sElsewhere, "Copy.docx"), False),
                      (1000005, "TST", sHere, Path.Combine(sApp, "Temp", "MoveActionTemp", "Other.docx"), Path.Combine(sWorkArea, "Moved.docx"), False),
                      (1000006, "OTH", sHere, Path.Combine(sFolder, "Theirs.docx"), Path.Combine(sFolder, "Theirs.docx"), False),
                      (1000007, "TST", "OFFICE-PC2", Path.Combine(sFolder, "There.docx"), Path.Combine(sFolder, "There.docx"), False)}

        ' Each kept case differs in one respect. 1000004 keeps the file name but not the folder.
        ' 1000005 keeps the work-area folder but not the name. 1000006 belongs to handler OTH, and
        ' 1000007 is on machine OFFICE-PC2.
        For Each c In oCases
            ' The values go in column order: track reference, handler, machine, local path, then
            ' the checkout date.
            TestCase.Run("INSERT INTO [dbo].[DiaryAttachmentCheckouts] VALUES (" & c.Item1 & ", '" & c.Item2 & "', '" & c.Item3 & "', '" & c.Item4 & "', GETDATE())")
            IxdeRia.CaseDoc.UndoCheckout(c.Item1, c.Item5)
        Next

        ' Released cases expect 0 and kept ones expect 1, compared position by position, so the
        ' expected sequence is 0,0,0,1,1,1,1.
        Assert.Equal(oCases.Select(Function(c) If(c.Item6, 0L, 1L)),
                     oCases.Select(Function(c) CLng(TestCase.Scalar("SELECT COUNT(1) FROM [dbo].[DiaryAttachmentCheckouts] WHERE [TrackReference] = " & c.Item1))))
    End Sub

End Class
