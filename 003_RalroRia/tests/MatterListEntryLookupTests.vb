''' <summary>
''' Tests MatterListEntry's lookups of a matter by its code, each against a fresh TestDatabase whose
''' rows are inserted first. TestDatabase sets the process-wide EVLAVEL_DATABASE variable, so these
''' tests depend on the assembly running tests one at a time.
''' </summary>
Public Class MatterListEntryLookupTests

    <Fact>
    Public Sub MatterUniqueID_LooksUpTheMatterByCode()
        ' The doubled quote is SQL escaping, so the stored code is O'BRIEN/1, the same text as the
        ' Matter set below.
        Using New TestDatabase("INSERT INTO [dbo].[matters] ([uniqueid], [code]) VALUES (41, 'O''BRIEN/1')")
            Assert.Equal(41, New MatterListEntry With {.Matter = "O'BRIEN/1"}.MatterUniqueID)
        End Using
    End Sub

    <Fact>
    Public Sub MatterUniqueID_StaysUnloadedForAnUnknownMatterAndIsRetried()
        Using New TestDatabase()
            Dim oEntry As New MatterListEntry With {.Matter = "NEW/1"}
            ' The lookup gives -1 while no matter has the code; the row inserted afterwards must
            ' still be found, so a miss is not kept.
            Assert.Equal(-1, oEntry.MatterUniqueID)
            Using oData As New EvlavelData.KHData
                oData.ExecuteStatement("INSERT INTO [dbo].[matters] ([uniqueid], [code]) VALUES (7, 'NEW/1')")
            End Using
            Assert.Equal(7, oEntry.MatterUniqueID)
        End Using
    End Sub

    <Fact>
    Public Sub Closed_ReadsTheMattersClosedFlag()
        Using New TestDatabase("INSERT INTO [dbo].[matters] ([uniqueid], [code], [closed]) VALUES (1, 'SHUT/1', 1)",
                               "INSERT INTO [dbo].[matters] ([uniqueid], [code], [closed]) VALUES (2, 'OPEN/1', 0)")
            Assert.True(New MatterListEntry With {.Matter = "SHUT/1"}.Closed)
            Assert.False(New MatterListEntry With {.Matter = "OPEN/1"}.Closed)
            ' A failed lookup counts as open.
            Assert.False(New MatterListEntry With {.Matter = "NONE/1"}.Closed)
        End Using
    End Sub

End Class
