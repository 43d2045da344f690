Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports KHNetworkSecurity
Imports ComponentLogon

Partial Public Class CaseDoc

    ' The last document-in-case lookup (DocumentVersionData, DocumentVersionInfo) leaves its filled
    ' dialog data here; SaveDocumentToCase shows it when the document to save is already in the case.
    Private moAlreadyInCase As RalroRia.DocAlreadyInCase

    ''' <summary>
    ''' Keeps the data object's error text in sKHDErrorString (unless one is already there) and closes
    ''' its connection. The caller still disposes the object.
    ''' </summary>
    Private Sub KillConnection(ByVal oKHData As EvlavelData.KHData)
        If oKHData Is Nothing Then Exit Sub
        Try
            If oKHData.KHErrorCode > 0 AndAlso String.IsNullOrEmpty(sKHDErrorString) Then
                sKHDErrorString = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError()
            End If
        Catch
        End Try
        Try
            oKHData.CloseConnection()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the document storage settings once per session (again when bRefresh is set) with SQL
    ''' SaveToPath: SaveToPath, the storage root as users see it ("S:\Docs"), and UNCPath, the network
    ''' form of its drive ("\\srv\docs"). Outputs: nError 0 and sError "" when read, else 1 and the
    ''' reason; sWorkNetRoot the root in network form ("\\srv\docs\Docs"); sCaseDocsRoot the root as
    ''' stored; sWorkingNetwork the UNC path of the drive; sWorkingDrive its letter without the colon
    ''' ("S", "" when there is no UNC path). With Azure blob storage all four are "".
    ''' </summary>
    Private Shared Sub GetStorageValues(ByVal oKHData As EvlavelData.KHData, ByRef nError As Integer, ByRef sError As String,
                                        ByRef sWorkNetRoot As String, ByRef sCaseDocsRoot As String,
                                        ByRef sWorkingNetwork As String, ByRef sWorkingDrive As String, ByVal bRefresh As Boolean)
        nError = 0
        sError = String.Empty
        If bRefresh OrElse String.IsNullOrEmpty(msSTORAGEMETHOD) Then
            Dim oDS As DataSet = Nothing
            Try
                msSCWPFolder = ""
                msUNCDrivePath = ""
                If NetworkSecurity.UseAzureBlobStorage Then
                    msSTORAGEMETHOD = "Azure"
                Else
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(New System.Resources.ResourceManager("IxdeRia.SQL", System.Reflection.Assembly.GetExecutingAssembly).GetString("SaveToPath"))
                    With oDS.Tables(0).Rows(0)
                        msSCWPFolder = CStr(.Item("SaveToPath")).TrimEnd("\"c)
                        msUNCDrivePath = .Item("UNCPath").ToString.TrimEnd("\"c)
                    End With
                    msSTORAGEMETHOD = "Network"
                End If
            Catch ex As Exception
                msSTORAGEMETHOD = ""
                nError = 1
                sError = "The document storage settings could not be read: " & ex.Message
            Finally
                If oDS IsNot Nothing Then oDS.Dispose()
            End Try
            msUNCDrive = If(msUNCDrivePath <> "" AndAlso msSCWPFolder.Length > 1 AndAlso msSCWPFolder(1) = ":"c, msSCWPFolder.Substring(0, 1), "")
            If nError <> 0 Then Return
        End If
        sCaseDocsRoot = msSCWPFolder
        sWorkingNetwork = msUNCDrivePath
        sWorkingDrive = msUNCDrive
        sWorkNetRoot = If(msUNCDrive = "", msSCWPFolder, msUNCDrivePath & msSCWPFolder.Substring(2))
    End Sub

    ''' <summary>
    ''' The core of Save to case (SaveToCase, SaveAsVersion): oDoc, the active document, workbook or
    ''' presentation (sFormat "Word", "Excel", "PowerPoint", or "PDF" for a PDF copy of it), goes into
    ''' the case. A document already in the case first gets the already-in-case choice (cancel, a new
    ''' copy, save it back, or save a new version). Otherwise the user picks matter, name, class and
    ''' action; a version (bAsVersion, or the search's SaveAsVersion answer) is added to a document of
    ''' the matter the user picks. Returns 0 when stored (nNewAzureTrackReference is then its track
    ''' reference), 1 when the user cancelled, 2 when it failed (the user has been told).
    ''' </summary>
    Private Function SaveDocumentToCase(ByVal oDoc As Object, ByVal sDocName As String, ByVal sFormat As String,
                                        ByRef nNewAzureTrackReference As Integer, Optional ByVal bAsVersion As Boolean = False) As Integer
        Dim bPDF As Boolean = (sFormat = "PDF")
        Dim nTrackReference As Integer = 0
        Dim sLog As String = Path.Combine(Path.GetTempPath, "SaveDocumentToCase.log")
        DoLog(DoSaveDocumentToCaseLogging, sLog, Now.ToString("s") & " Save to case (" & sFormat & "): " & sDocName & vbCrLf)

        If Not bPDF AndAlso CStr(oDoc.Path) <> "" Then
            Dim sMatterCode As String = "", nActionID As Integer = 0, nVersion As Integer = 0, sError As String = ""
            moAlreadyInCase = Nothing
            DocumentVersionData(sMatterCode, nActionID, nTrackReference, nVersion, sError)
            If nTrackReference <> 0 AndAlso moAlreadyInCase IsNot Nothing Then
                moAlreadyInCase.Version = nVersion
                moAlreadyInCase.Show()
                Select Case moAlreadyInCase.nResult
                    Case 0
                        Return 1
                    Case 2, 3
                        ' 2 saves the document back to the case, 3 as a new version with its comment. Moved into
                        ' the work area first, so that the save-back routines treat it as the case document it is.
                        Try
                            SaveLocalCopy(oDoc, False, Path.GetFileName(CStr(oDoc.FullName)))
                        Catch ex As Exception
                            Return SaveToCaseFailed(ex.Message)
                        End Try
                        If Not SaveDocument(nNewAzureTrackReference, If(moAlreadyInCase.nResult = 3, moAlreadyInCase.VersionComment, ""), False) Then Return 2
                        nNewAzureTrackReference = nTrackReference
                        Return 0
                    Case Else
                        ' 1: a new copy, under the name given in the dialog, stored as a new document.
                        sDocName = moAlreadyInCase.DocumentName
                        bAsVersion = False
                End Select
            End If
            nTrackReference = 0
        End If

        Dim sHandler As String = String.Empty, sTeam As String = String.Empty
        Dim oKHData As EvlavelData.KHData = Nothing
        Try
            If HasFramework Then LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
            oKHData = GetEvlavelDataObject()
            If oKHData.KHErrorCode > 0 Then Throw New Exception(oKHData.KHErrorCode.ToString & " - " & oKHData.KHError())
            sHandler = LogonHandler.sHandler
            sTeam = oKHData.FillDataSetWithoutTransaction("SELECT RTRIM(COALESCE([team], '')) AS [team] FROM [dbo].[handlers] WHERE [code] = @Code",
                                                          New OleDbParameter("Code", sHandler)).Tables(0).Rows(0)("team").ToString
        Catch ex As Exception
            Return SaveToCaseFailed("Login to Evlavel failed: " & ex.Message)
        Finally
            If oKHData IsNot Nothing Then oKHData.Dispose()
        End Try

        Dim sExt As String = If(bPDF, ".pdf", Path.GetExtension(CStr(oDoc.FullName)))
        If sExt = "" Then sExt = If(sFormat = "Excel", ".xlsx", If(sFormat = "PowerPoint", ".pptx", ".docx"))
        Dim sMatter As String = "", sClass As String = "", sAction As String = "", sWorkType As String = "", nFolder As Integer = 0
        Dim oVersionOf As RalroRia.DocumentListItem = Nothing, sComment As String = ""
        If Not SelectCaseLocation(oDoc, sHandler, sTeam, sExt.TrimStart("."c).ToUpperInvariant, bAsVersion, sDocName, sMatter, sClass,
                                  sAction, sWorkType, nFolder, oVersionOf, sComment) Then Return 1

        If oVersionOf IsNot Nothing Then
            nTrackReference = StoreVersionInCase(oDoc, bPDF, oVersionOf.TrackReference, oVersionOf.FilePath, sComment, sExt)
        Else
            nTrackReference = StoreDocumentInCase(oDoc, sDocName, sFormat, sExt, sMatter, sClass, sAction, sWorkType, nFolder)
        End If
        DoLog(DoSaveDocumentToCaseLogging, sLog, Now.ToString("s") & " Track reference " & nTrackReference & vbCrLf)
        If nTrackReference = 0 Then Return 2
        nNewAzureTrackReference = nTrackReference
        Return 0
    End Function

    ''' <summary>
    ''' The matter search of Save to case (RalroRia.MatSearch): the user picks matter, name, class, work
    ''' type, action and document folder; for a version (bAsVersion, or the search's SaveAsVersion
    ''' answer) then the matter's document (of extension sExtension) and a version comment. False when
    ''' cancelled.
    ''' </summary>
    Private Function SelectCaseLocation(ByVal oDoc As Object, ByVal sHandler As String, ByVal sTeam As String, ByVal sExtension As String,
                                        ByVal bAsVersion As Boolean, ByRef sDocName As String, ByRef sMatter As String, ByRef sClass As String,
                                        ByRef sAction As String, ByRef sWorkType As String, ByRef nFolder As Integer,
                                        ByRef oVersionOf As RalroRia.DocumentListItem, ByRef sComment As String) As Boolean
        Dim oSearch As New RalroRia.MatSearch With {.SaveAsVersion = bAsVersion}
        Dim oOwner As Object = Nothing, bCancelled As Boolean = True
        Dim oMatter As RalroRia.MatterListEntry = Nothing, oFolders As Xml.XmlDocument = Nothing
        Try
            oOwner = oDoc.Application.ActiveWindow
        Catch
        End Try
        oSearch.SelectMatterForSaveToCase(oOwner, sHandler, sTeam, bCancelled, sDocName, sClass, sAction, sWorkType, oMatter, oFolders)
        If bCancelled OrElse oMatter Is Nothing Then Return False
        sMatter = oMatter.Matter
        Try
            nFolder = CInt(oFolders.SelectSingleNode("selectedfolders/folder/@id").Value)
        Catch
        End Try
        If bAsVersion OrElse oSearch.SaveAsVersion Then
            Dim sCancelled As String = "True"
            oSearch.SelectMatterForSaveAsVersion(IntPtr.Zero, sHandler, sTeam, sExtension, sCancelled, oMatter, oVersionOf, sComment)
            If sCancelled <> "False" OrElse oVersionOf Is Nothing Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores oDoc in the case as a new document of sMatter: a diary entry (action sAction of work type
    ''' sWorkType) with the document attached under a new track reference (class sClass, folder nFolder,
    ''' version 1) at &lt;storage root&gt;\&lt;matter&gt;\&lt;name&gt;_&lt;track reference&gt;&lt;sExt&gt;. The document is stamped with
    ''' its case properties, saved as that file in the work area and copied to the case ("PDF": a PDF of
    ''' it is stored). Returns the track reference, 0 when it failed (rows made are removed again).
    ''' </summary>
    Friend Function StoreDocumentInCase(ByVal oDoc As Object, ByVal sDocName As String, ByVal sFormat As String, ByVal sExt As String,
                                        ByVal sMatter As String, ByVal sClass As String, ByVal sAction As String,
                                        ByVal sWorkType As String, ByVal nFolder As Integer) As Integer
        Dim bPDF As Boolean = (sFormat = "PDF"), bInserted As Boolean = False
        Dim oKHData As EvlavelData.KHData = Nothing
        Dim pTrackReference As OleDbParameter = Nothing, pActionID As OleDbParameter = Nothing
        Try
            oKHData = GetEvlavelDataObject()
            If oKHData.KHErrorCode > 0 Then Throw New Exception(oKHData.KHErrorCode.ToString & " - " & oKHData.KHError())
            Dim nError As Integer = 0, sError As String = "", sRoot As String = "", sStored As String = "", sUNC As String = "", sDrive As String = ""
            GetStorageValues(oKHData, nError, sError, sRoot, sStored, sUNC, sDrive, False)
            If nError <> 0 Then Throw New Exception(sError)
            If sRoot = "" Then Throw New Exception("No folder for case documents is set (SaveToPath).")
            With oKHData.FillDataSetFromStatementWithoutTransaction("SELECT COALESCE(MAX([ACTIONID]), 0) + 1 AS [ActionID], (SELECT COALESCE(MAX([TrackReference]), 0) + 1 FROM [dbo].[DiaryAttachments]) AS [TrackReference] FROM [dbo].[diary]").Tables(0).Rows(0)
                pActionID = New OleDbParameter("ActionID", CInt(.Item("ActionID")))
                pTrackReference = New OleDbParameter("TrackReference", CInt(.Item("TrackReference")))
            End With
            Dim nTrackReference As Integer = CInt(pTrackReference.Value)
            Dim sLocation As String = Path.Combine(sRoot, MakeFilePathSafe(sMatter), MakeFilePathSafe(sDocName) & "_" & nTrackReference & sExt)
            ' The diary entry (its text the action's description), the document with its first version, and the access log entry.
            oKHData.ExecuteNonQuery("INSERT INTO [dbo].[diary] ([ACTIONID], [CASECODE], [ACTIONCODE], [TEXT1], [DATE], [FNCODE], [ATTACHMENTS])" &
                " SELECT @ActionID, @Matter, @Action, COALESCE(MAX([DESC]), @Name), GETDATE(), @Handler, 'Y' FROM [dbo].[TemplateActions] WHERE [ActionCode] = @Action AND [WorkType] = @WorkType;" &
                " INSERT INTO [dbo].[DiaryAttachments] ([TrackReference], [DiaryID], [CASECODE], [NAME], [FILEPATH], [TYPE], [DOCCLASS], [SOURCE], [DOCUMENTDATE], [ENTEREDBY], [DATEENTERED], [LASTACCESSDATE], [LASTACCESSBY], [DocFolderID])" &
                " VALUES (@TrackReference, @ActionID, @Matter, @Name, @FilePath, @Type, @Class, @Source, GETDATE(), @Handler, GETDATE(), GETDATE(), @Handler, @Folder);" &
                " INSERT INTO [dbo].[DiaryAttachmentVersioning] ([TrackReference], [Version], [FilePath], [ShortComments], [Handler], [SavedDate]) VALUES (@TrackReference, 1, @FilePath, 'Saved to case', @Handler, GETDATE());" &
                " INSERT INTO [dbo].[DiaryAttachmentAccess] ([TrackReference], [Handler], [AccessDate], [Comment]) VALUES (@TrackReference, @Handler, GETDATE(), 'Inserted')",
                New OleDbParameter() {pActionID, pTrackReference, New OleDbParameter("Matter", sMatter), New OleDbParameter("Action", sAction),
                                      New OleDbParameter("WorkType", sWorkType), New OleDbParameter("Name", sDocName), New OleDbParameter("Handler", LogonHandler.sHandler),
                                      New OleDbParameter("FilePath", sLocation), New OleDbParameter("Class", sClass), New OleDbParameter("Source", sFormat),
                                      New OleDbParameter("Type", If(bPDF, "pdf", If(sFormat = "Excel", "spreadsheet", If(sFormat = "PowerPoint", "presentation", "document")))),
                                      New OleDbParameter("Folder", If(nFolder > 0, CObj(nFolder), DBNull.Value))}, False)
            bInserted = True
            If Not bPDF Then DocumentVersionData(nTrackReference)
            NetworkSecurity.FileCopy(SaveLocalCopy(oDoc, bPDF, Path.GetFileName(sLocation)), sLocation, True)
            StoredInCase(oDoc, bPDF, nTrackReference, sLocation)
            Return nTrackReference
        Catch ex As Exception
            If bInserted Then
                Try
                    oKHData.ExecuteNonQuery("DELETE FROM [dbo].[DiaryAttachmentAccess] WHERE [TrackReference] = @TrackReference; DELETE FROM [dbo].[DiaryAttachmentVersioning] WHERE [TrackReference] = @TrackReference;" &
                        " DELETE FROM [dbo].[DiaryAttachments] WHERE [TrackReference] = @TrackReference; DELETE FROM [dbo].[diary] WHERE [ACTIONID] = @ActionID",
                        New OleDbParameter() {pTrackReference, pActionID}, False)
                Catch
                End Try
            End If
            SaveToCaseFailed(ex.Message)
            Return 0
        Finally
            If oKHData IsNot Nothing Then oKHData.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores oDoc (or for bPDF a PDF of it) as a new version of case document nTrackReference, whose
    ''' file is sLocation (its extension made sExt), with the version comment; the document is stamped
    ''' with its case properties before and after. Returns the track reference, 0 when it failed.
    ''' </summary>
    Friend Function StoreVersionInCase(ByVal oDoc As Object, ByVal bPDF As Boolean, ByVal nTrackReference As Integer,
                                       ByVal sLocation As String, ByVal sComment As String, ByVal sExt As String) As Integer
        Try
            sLocation = Path.ChangeExtension(sLocation, sExt)
            If Not bPDF Then DocumentVersionData(nTrackReference)
            Dim bSaved As Boolean = False, oEx As Exception = Nothing
            NetworkSecurity.FileSaveNewVersion(nTrackReference, sLocation, SaveLocalCopy(oDoc, bPDF, Path.GetFileName(sLocation)), True,
                                               LogonHandler.sHandler, sComment, bSaved, oEx)
            If Not bSaved Then Throw If(oEx, New Exception("The new version was not saved."))
            If Not bPDF Then
                DocumentVersionData(nTrackReference)
                oDoc.Save()
            End If
            StoredInCase(oDoc, bPDF, nTrackReference, sLocation)
            Return nTrackReference
        Catch ex As Exception
            SaveToCaseFailed(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Saves oDoc as sFileName in a new folder of its application's work area (as SaveWordDocument
    ''' re-homes an SCWP document), or for bPDF exports a PDF of it to the temp folder; returns the file.
    ''' </summary>
    Friend Function SaveLocalCopy(ByVal oDoc As Object, ByVal bPDF As Boolean, ByVal sFileName As String) As String
        Dim sFile As String = String.Empty
        If bPDF Then
            Dim sTempPath As String = String.Empty
            If GetTempFolder(sTempPath, sFile) = 0 Then sFile = ConvertToPDF(oDoc, sFile, False)
            If String.IsNullOrEmpty(sFile) OrElse Not File.Exists(sFile) Then Throw New Exception("No PDF could be made of the document.")
        Else
            sFile = Path.Combine(EvlavelAppPath.Replace("KHFramework", If(TypeOf oDoc Is Excel.Workbook, "EXCEL", If(TypeOf oDoc Is PowerPoint.Presentation, "POWERPOINT", "WINWORD"))),
                                 "Temp", Guid.NewGuid.ToString.Replace("-", ""), sFileName)
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            oDoc.SaveAs(sFile)
        End If
        Return sFile
    End Function

    ''' <summary>
    ''' After a store: keeps the stored file's write time and version (as an opened document's), its
    ''' text, and tells the host that the open document is now this track reference.
    ''' </summary>
    Private Sub StoredInCase(ByVal oDoc As Object, ByVal bPDF As Boolean, ByVal nTrackReference As Integer, ByVal sLocation As String)
        StoreLastWriteTime(nTrackReference, LastSavedVersion(nTrackReference), NetworkSecurity.FileGetLastWriteTime(nTrackReference, 0, sLocation))
        If bPDF Then Exit Sub
        Try
            SetDocumentText(nTrackReference, Left(NetworkSecurity.FileText(sLocation), 50000))
        Catch
        End Try
        RaiseEvent SetFileAsTrackReference(oDoc, nTrackReference)
    End Sub

    Private Function SaveToCaseFailed(ByVal sReason As String) As Integer
        MsgBox("The document could not be saved to the case." & vbCrLf & vbCrLf & sReason, MsgBoxStyle.Exclamation, "Cannot save document to Evlavel")
        RaiseEvent CheckConnection()
        Return 2
    End Function

End Class
