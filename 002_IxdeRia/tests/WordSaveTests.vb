Imports KHNetworkSecurity
Imports Word = Microsoft.Office.Interop.Word

' Saving a case document back from Word (CaseDoc.SaveDocument -> SaveWordDocument, CaseDoc.SaveWordDocument.vb) cannot run under Mono:
' SaveWordDocument names System.Windows.Clipboard (in CaseDoc.SaveWordDocument.vb), so Mono cannot compile the method (PresentationCore
' is not there) and SaveDocument throws FileNotFoundException before any of it runs. The parts of its path that run are
' tested where they belong: VersionTrackingTests (the opened/saved version tracking it checks), CheckoutTests (UndoCheckout),
' SaveToCaseTests (StoreVersionInCase). The case document those tests work on is made here.

''' <summary>
''' A Word document of the case, open as the add-in has it after opening it from the case for editing: the stored file
''' (case folder\SMITH_1\Letter_&lt;track reference&gt;.docx, text "First draft") with its diary entry, document, version 1
''' and 'Inserted' rows; its work copy in Word's work area (WINWORD\Temp\&lt;guid&gt;) open in the Word stand-in with the case
''' properties DocumentVersionData writes; checked out to TST on this machine; the opened version and write time
''' recorded (StoreLastWriteTime). A new track reference each time.
''' </summary>
Friend Class CaseWordDocument
    Public ReadOnly Word As New Word.Application
    Public ReadOnly Doc As Word.Document
    Public ReadOnly CaseDoc As IxdeRia.CaseDoc
    Public ReadOnly TrackReference As Integer
    Public ReadOnly Stored As String

    Public Sub New()
        TestCase.Ready()
        ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
        TrackReference = CInt(TestCase.Scalar("SELECT COALESCE(MAX([TrackReference]), 0) + 1 FROM [dbo].[DiaryAttachments]"))
        Dim nAction As Integer = CInt(TestCase.Scalar("SELECT COALESCE(MAX([ACTIONID]), 0) + 1 FROM [dbo].[diary]"))
        Dim sName As String = "Letter_" & TrackReference & ".docx"
        Dim sWork As String = Path.Combine(IxdeRia.CaseDoc.EvlavelAppPath.Replace("KHFramework", "WINWORD"), "Temp", Guid.NewGuid.ToString("N"), sName)
        Stored = Path.Combine(TestCase.CaseFolder, "SMITH_1", sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sWork))
        Directory.CreateDirectory(Path.GetDirectoryName(Stored))
        Doc = Word.Documents.Open(TestCase.NewWordFile(sWork, "First draft"))
        For Each sProp As String In {"EvlavelVersionNumber=1", "EvlavelTrackReference=" & TrackReference, "EvlavelSiteID=" & NetworkSecurity.SiteGuid,
                                     "EvlavelFileLocation=" & Stored, "EvlavelMatterReference=" & TestCase.Matter}
            Doc.CustomDocumentProperties.Add(sProp.Split("="c)(0), False, 4, sProp.Substring(sProp.IndexOf("="c) + 1))
        Next
        Doc.Save()
        File.Copy(sWork, Stored)
        TestCase.Run("INSERT INTO [dbo].[diary] ([ACTIONID], [CASECODE], [ACTIONCODE], [TEXT1], [DATE], [FNCODE], [ATTACHMENTS]) VALUES (" & nAction & ", '" & TestCase.Matter & "', 'LETT', 'Letter', GETDATE(), 'TST', 'Y')",
            "INSERT INTO [dbo].[DiaryAttachments] ([TrackReference], [DiaryID], [CASECODE], [NAME], [FILEPATH], [TYPE], [SOURCE], [ENTEREDBY], [DATEENTERED]) VALUES (" &
                TrackReference & ", " & nAction & ", '" & TestCase.Matter & "', 'Letter', '" & Stored & "', 'document', 'Word', 'TST', GETDATE())",
            "INSERT INTO [dbo].[DiaryAttachmentVersioning] VALUES (" & TrackReference & ", 1, '" & Stored & "', 'Saved to case', 'TST', GETDATE())",
            "INSERT INTO [dbo].[DiaryAttachmentAccess] VALUES (" & TrackReference & ", 'TST', GETDATE(), 'Inserted')",
            "INSERT INTO [dbo].[DiaryAttachmentCheckouts] VALUES (" & TrackReference & ", 'TST', '" & IxdeRia.CaseDoc.CKName() & "', '" & sWork & "', GETDATE())")
        IxdeRia.CaseDoc.StoreLastWriteTime(TrackReference, 1, File.GetLastWriteTime(Stored))
        CaseDoc = New IxdeRia.CaseDoc With {.moWordApp = Word}
    End Sub

    ''' <summary>Types the text at the start of the document, as the user edits it.</summary>
    Public Sub Type(ByVal sText As String)
        Word.Selection.SetRange(0, 0)
        Word.Selection.TypeText(sText)
    End Sub

    ''' <summary>The first value of the query, {0} standing for the track reference.</summary>
    Public Function Query(ByVal sSQL As String) As Object
        Return TestCase.Scalar(String.Format(sSQL, TrackReference))
    End Function

    ''' <summary>The document's versions in order, "n comment" each, and their files' texts.</summary>
    Public Function Versions() As String
        Return String.Join(" | ", CStr(Query("SELECT group_concat([Version] || ' ' || [ShortComments] || '|' || [FilePath], '|') FROM (SELECT * FROM [dbo].[DiaryAttachmentVersioning] WHERE [TrackReference] = {0} ORDER BY [Version])")) _
            .Split("|"c).Select(Function(s, i) If(i Mod 2 = 0, s, NetworkSecurity.FileText(s))))
    End Function
End Class
