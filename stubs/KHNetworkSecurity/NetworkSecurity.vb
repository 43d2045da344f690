' Stand-in for the maker's KHNetworkSecurity library: the case document store on this machine's file system,
' kept in step with the case database (EvlavelData.KHData): documents [DiaryAttachments], their versions
' [DiaryAttachmentVersioning], the access log [DiaryAttachmentAccess] and checkouts [DiaryAttachmentCheckouts].
' The site settings are rows of the database's [Settings] table (KeyName, KeyValue; flags Y/N); a missing row
' gives the default named below. Document text is read with the served DocumentFormat.OpenXml package.
Namespace KHNetworkSecurity

    ''' <summary>Who holds a document's checkout, as NetworkSecurity.Checkout answers it.</summary>
    Public Class CheckoutStatus
        Public sCheckedOutToHandler As String = String.Empty
        ''' <summary>The holder's name (the handler code when the handler is unknown).</summary>
        Public sCheckedOutBy As String = String.Empty
        ''' <summary>The machine (DOMAIN-MACHINE, as CaseDoc.CKName) the checkout was taken on.</summary>
        Public sCheckedOutLocalHost As String = String.Empty
    End Class

    Public Class NetworkSecurity

#Region "Settings"
        ' Setting rows (KeyName: default): UseAzureBlobStorage: N (template blobs go to KHAzureFunctions' store),
        ' UseCheckoutFunctionality: Y (a save needs the checkout), UseClientDocumentFolderSecurity: Y (documents in the
        ' client document folders), AlwaysSaveNewVersion: N, IsAzureDatabase: N (dates kept in UTC),
        ' AzureBlobStorageTemplatesFolder: templates, SCWPFolder: <LocalAppData>\Evlavel\SCWP\ (its documents are
        ' re-saved to a work folder first), SiteGuid: made and stored on first use (this site's identity).
        Public Shared ReadOnly Property UseAzureBlobStorage As Boolean
            Get
                Return Flag("UseAzureBlobStorage", False)
            End Get
        End Property
        Public Shared ReadOnly Property UseCheckoutFunctionality As Boolean
            Get
                Return Flag("UseCheckoutFunctionality", True)
            End Get
        End Property
        Public Shared ReadOnly Property UseClientDocumentFolderSecurity As Boolean
            Get
                Return Flag("UseClientDocumentFolderSecurity", True)
            End Get
        End Property
        Public Shared ReadOnly Property AlwaysSaveNewVersion As Boolean
            Get
                Return Flag("AlwaysSaveNewVersion", False)
            End Get
        End Property
        Public Shared ReadOnly Property IsAzureDatabase As Boolean
            Get
                Return Flag("IsAzureDatabase", False)
            End Get
        End Property
        Public Shared ReadOnly Property AzureBlobStorageTemplatesFolder As String
            Get
                Return If(Setting("AzureBlobStorageTemplatesFolder"), "templates")
            End Get
        End Property
        Public Shared ReadOnly Property SCWPFolder As String
            Get
                Return If(Setting("SCWPFolder"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "SCWP") & Path.DirectorySeparatorChar)
            End Get
        End Property
        Public Shared ReadOnly Property SiteGuid As String
            Get
                Dim sGuid As String = Setting("SiteGuid")
                If String.IsNullOrEmpty(sGuid) Then
                    Execute("INSERT OR IGNORE INTO [Settings] ([KeyName], [KeyValue]) VALUES ('SiteGuid', @p0)", Guid.NewGuid().ToString().ToUpperInvariant())
                    sGuid = Setting("SiteGuid")
                End If
                Return sGuid
            End Get
        End Property

        ' The setting's value, Nothing when the row or the database is missing.
        Private Shared Function Setting(sKey As String) As String
            Try
                Dim oRows As DataRowCollection = Query("SELECT [KeyValue] FROM [Settings] WHERE [KeyName] = @p0", sKey).Rows
                If oRows.Count > 0 AndAlso Not IsDBNull(oRows(0)(0)) Then Return CStr(oRows(0)(0))
            Catch
            End Try
            Return Nothing
        End Function

        Private Shared Function Flag(sKey As String, bDefault As Boolean) As Boolean
            Dim sValue As String = Setting(sKey)
            If String.IsNullOrEmpty(sValue) Then Return bDefault
            Return "Y1T".IndexOf(Char.ToUpperInvariant(sValue(0))) > -1
        End Function
#End Region

#Region "Database"
        Private Shared Function Params(oArgs() As Object) As SqliteParameter()
            Return oArgs.Select(Function(o, i) New SqliteParameter("@p" & i, If(o, DBNull.Value))).ToArray()
        End Function

        Private Shared Function OpenData() As KHData
            Dim oData As New KHData
            If oData.KHErrorCode() <> 0 Then
                oData.Dispose()
                Throw New InvalidOperationException("The case database cannot be reached: " & oData.KHError())
            End If
            Return oData
        End Function

        ' SQL with @p0, @p1, ... given in order.
        Private Shared Function Query(sSQL As String, ParamArray oArgs() As Object) As DataTable
            Using oData As KHData = OpenData()
                Return oData.FillDataSetWithoutTransaction(sSQL, Params(oArgs)).Tables(0)
            End Using
        End Function

        Private Shared Sub Execute(sSQL As String, ParamArray oArgs() As Object)
            Using oData As KHData = OpenData()
                oData.ExecuteNonQuery(sSQL, Params(oArgs), False)
            End Using
        End Sub

        ' The stored file of a document's version; version 0 (or one without a row of its own) is the current file.
        Private Shared Function StoredFile(nTrackRef As Integer, nVersion As Integer) As String
            Dim oRows As DataRowCollection = Query("SELECT COALESCE((SELECT [FilePath] FROM [DiaryAttachmentVersioning] WHERE [TrackReference] = @p0 AND [Version] = @p1), [FILEPATH]) " &
                                                   "FROM [DiaryAttachments] WHERE [TrackReference] = @p0", nTrackRef, nVersion).Rows
            If oRows.Count = 0 OrElse IsDBNull(oRows(0)(0)) Then Throw New FileNotFoundException("Track reference " & nTrackRef & " has no stored file.")
            Return CStr(oRows(0)(0))
        End Function

        ' The host name CaseDoc.CKName gives: DOMAIN-MACHINE.
        Private Shared Function LocalHost() As String
            Try
                Return Environment.UserDomainName & "-" & Environment.MachineName
            Catch
                Return Environment.MachineName
            End Try
        End Function
#End Region

#Region "Files and folders"
        Public Shared Function FileExists(sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        ''' <summary>Whether the stored file of a document exists: sPath, or when it is empty, the file the database
        ''' holds for the version (0: the current one).</summary>
        Public Shared Function FileExists(nTrackRef As Integer, nVersion As Integer, sPath As String) As Boolean
            Return File.Exists(If(String.IsNullOrEmpty(sPath), StoredFile(nTrackRef, nVersion), sPath))
        End Function

        ''' <summary>Last write time of a stored file (found as in FileExists), in UTC when bUtc is set (as blob
        ''' storage and an Azure database keep times); Date.MinValue when there is no such file.</summary>
        Public Shared Function FileGetLastWriteTime(nTrackRef As Integer, nVersion As Integer, sPath As String, Optional bUtc As Boolean = False) As Date
            If String.IsNullOrEmpty(sPath) Then sPath = StoredFile(nTrackRef, nVersion)
            If Not File.Exists(sPath) Then Return Date.MinValue
            Return If(bUtc, File.GetLastWriteTimeUtc(sPath), File.GetLastWriteTime(sPath))
        End Function

        ''' <summary>Copies a file, making the target's folder and replacing a read-only target when bOverwrite.</summary>
        Public Shared Sub FileCopy(sSource As String, sTarget As String, Optional bOverwrite As Boolean = True)
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sTarget)))
            If bOverwrite AndAlso File.Exists(sTarget) Then File.SetAttributes(sTarget, FileAttributes.Normal)
            File.Copy(sSource, sTarget, bOverwrite)
        End Sub

        ''' <summary>Overwrites the stored file of a document's version (0: current) with sSource; reports through
        ''' bCopied and oError instead of throwing.</summary>
        Public Shared Sub FileCopy(sSource As String, nTrackRef As Integer, nVersion As Integer, ByRef bCopied As Boolean, ByRef oError As Exception)
            bCopied = False
            oError = Nothing
            Try
                FileCopy(sSource, StoredFile(nTrackRef, nVersion), True)
                bCopied = True
            Catch ex As Exception
                oError = ex
            End Try
        End Sub

        ''' <summary>Copies the stored file of a document's version into sFolder and answers the copy's path.</summary>
        Public Shared Function FileCopyToFolder2(nTrackRef As Integer, nVersion As Integer, strTempFolder As String) As String
            Dim sSource As String = StoredFile(nTrackRef, nVersion)
            Dim sTarget As String = Path.Combine(strTempFolder, Path.GetFileName(sSource))
            FileCopy(sSource, sTarget, True)
            Return sTarget
        End Function

        Public Shared Function GetLength(sPath As String) As Long
            Return New FileInfo(sPath).Length
        End Function

        ''' <summary>SHA-256 of the file's bytes, as hex.</summary>
        Public Shared Function GetHash(sPath As String) As String
            Using oSha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create(), oStream As FileStream = File.OpenRead(sPath)
                Return BitConverter.ToString(oSha.ComputeHash(oStream)).Replace("-", "")
            End Using
        End Function

        ''' <summary>Deletes a file even when it is read-only.</summary>
        Public Shared Sub DeleteFileHard(strFileName As String)
            If Not File.Exists(strFileName) Then Return
            File.SetAttributes(strFileName, FileAttributes.Normal)
            File.Delete(strFileName)
        End Sub

        Public Shared Function DirectoryExists(sPath As String) As Boolean
            Return Directory.Exists(sPath)
        End Function

        Public Shared Sub DirectoryCreate(sPath As String)
            Directory.CreateDirectory(sPath)
        End Sub

        Public Shared Sub DirectoryDelete(sPath As String, bRecursive As Boolean)
            Directory.Delete(sPath, bRecursive)
        End Sub

        ''' <summary>The text of a document: paragraphs of a Word document or a presentation, the cells of a workbook
        ''' (tab between cells, a line per row), any other file read as text.</summary>
        Public Shared Function FileText(sPath As String) As String
            Dim oLines As New List(Of String)
            Select Case Path.GetExtension(sPath).ToLowerInvariant()
                Case ".docx", ".docm", ".dotx", ".dotm"
                    Using oDoc As WordprocessingDocument = WordprocessingDocument.Open(sPath, False)
                        oLines.AddRange(oDoc.MainDocumentPart.Document.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().Select(Function(p) p.InnerText))
                    End Using
                Case ".pptx", ".pptm", ".potx", ".potm"
                    Using oDoc As PresentationDocument = PresentationDocument.Open(sPath, False)
                        For Each oSlide As SlidePart In oDoc.PresentationPart.SlideParts
                            oLines.AddRange(oSlide.Slide.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)().Select(Function(p) p.InnerText))
                        Next
                    End Using
                Case ".xlsx", ".xlsm", ".xltx", ".xltm"
                    Using oDoc As SpreadsheetDocument = SpreadsheetDocument.Open(sPath, False)
                        Dim oStrings = oDoc.WorkbookPart.SharedStringTablePart?.SharedStringTable.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SharedStringItem)().ToList()
                        For Each oSheet As WorksheetPart In oDoc.WorkbookPart.WorksheetParts
                            For Each oRow In oSheet.Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)()
                                oLines.Add(String.Join(vbTab, oRow.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Select(
                                    Function(c) If(c.DataType?.Value = DocumentFormat.OpenXml.Spreadsheet.CellValues.SharedString AndAlso oStrings IsNot Nothing,
                                                   oStrings(CInt(c.CellValue.Text)).InnerText, If(c.InlineString?.InnerText, c.CellValue?.Text)))))
                            Next
                        Next
                    End Using
                Case Else
                    Return File.ReadAllText(sPath)
            End Select
            Return String.Join(vbCrLf, oLines)
        End Function
#End Region

#Region "Folder access"
        ' The paths whose read-only flag a grant lifted, by the file the grant was for.
        Private Shared ReadOnly moGrants As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Opens the file and its folder for writing (a save) by lifting their read-only flags; the flags
        ''' come back with FileRevokeFolderAccess.</summary>
        Public Shared Sub FileGetFolderAccess(sPath As String)
            Dim sFile As String = Path.GetFullPath(sPath)
            SyncLock moGrants
                Dim oLifted As List(Of String) = Nothing
                If Not moGrants.TryGetValue(sFile, oLifted) Then
                    oLifted = New List(Of String)
                    moGrants(sFile) = oLifted
                End If
                For Each sItem As String In {Path.GetDirectoryName(sFile), sFile}
                    If (File.Exists(sItem) OrElse Directory.Exists(sItem)) AndAlso (File.GetAttributes(sItem) And FileAttributes.ReadOnly) <> 0 Then
                        File.SetAttributes(sItem, File.GetAttributes(sItem) And Not FileAttributes.ReadOnly)
                        oLifted.Add(sItem)
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>Puts back the read-only flags FileGetFolderAccess lifted for this file.</summary>
        Public Shared Sub FileRevokeFolderAccess(sPath As String)
            Dim sFile As String = Path.GetFullPath(sPath)
            SyncLock moGrants
                Dim oLifted As List(Of String) = Nothing
                If Not moGrants.TryGetValue(sFile, oLifted) Then Return
                moGrants.Remove(sFile)
                For Each sItem As String In oLifted
                    If File.Exists(sItem) OrElse Directory.Exists(sItem) Then File.SetAttributes(sItem, File.GetAttributes(sItem) Or FileAttributes.ReadOnly)
                Next
            End SyncLock
        End Sub
#End Region

#Region "Documents: read-only state, checkout, versions"
        ''' <summary>True when the document may no longer be changed: its action (diary entry) is completed or its
        ''' matter is closed.</summary>
        Public Shared Function FileMustBeReadOnly(nTrackRef As Integer) As Boolean
            Return Query("SELECT 1 FROM [DiaryAttachments] [DA] LEFT JOIN [diary] [D] ON [D].[ACTIONID] = [DA].[DiaryID] " &
                         "LEFT JOIN [matters] [M] ON [M].[code] = [DA].[CASECODE] WHERE [DA].[TrackReference] = @p0 " &
                         "AND ([D].[STATUS] LIKE 'Complete%' OR [M].[closed] <> 0)", nTrackRef).Rows.Count > 0
        End Function

        ''' <summary>Checks the document out to sHandler on this machine (sLocalPath: where it is being edited) unless
        ''' another handler, or sHandler on another machine, holds it; answers who holds it now.</summary>
        Public Shared Function Checkout(nTrackRef As Integer, sLocalPath As String, sHandler As String) As CheckoutStatus
            Dim sHost As String = LocalHost()
            Dim oRows As DataRowCollection = Query("SELECT [C].[Handler], [C].[LocalHost], COALESCE([H].[name], [C].[Handler]) FROM [DiaryAttachmentCheckouts] [C] " &
                                                   "LEFT JOIN [handlers] [H] ON [H].[code] = [C].[Handler] WHERE [C].[TrackReference] = @p0 " &
                                                   "ORDER BY ([C].[Handler] = @p1 AND [C].[LocalHost] = @p2), [C].[CheckedOutDate] DESC", nTrackRef, sHandler, sHost).Rows
            If oRows.Count > 0 AndAlso Not (String.Equals(CStr(oRows(0)(0)), sHandler, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(CStr(oRows(0)(1)), sHost, StringComparison.OrdinalIgnoreCase)) Then
                Return New CheckoutStatus With {.sCheckedOutToHandler = CStr(oRows(0)(0)), .sCheckedOutLocalHost = CStr(oRows(0)(1)), .sCheckedOutBy = CStr(oRows(0)(2))}
            End If
            Execute("DELETE FROM [DiaryAttachmentCheckouts] WHERE [TrackReference] = @p0 AND [Handler] = @p1 AND [LocalHost] = @p2; " &
                    "INSERT INTO [DiaryAttachmentCheckouts] ([TrackReference], [Handler], [LocalHost], [LocalPath], [CheckedOutDate]) VALUES (@p0, @p1, @p2, @p3, GETDATE());" &
                    If(oRows.Count = 0, "INSERT INTO [DiaryAttachmentAccess] ([TrackReference], [Handler], [AccessDate], [Comment]) VALUES (@p0, @p1, GETDATE(), 'Checked Out');", ""),
                    nTrackRef, sHandler, sHost, sLocalPath)
            Dim oName As DataRowCollection = Query("SELECT [name] FROM [handlers] WHERE [code] = @p0", sHandler).Rows
            Return New CheckoutStatus With {.sCheckedOutToHandler = sHandler, .sCheckedOutLocalHost = sHost,
                                            .sCheckedOutBy = If(oName.Count > 0 AndAlso Not IsDBNull(oName(0)(0)), CStr(oName(0)(0)), sHandler)}
        End Function

        ''' <summary>Saves sSourceFile as a new version of the document: it becomes the current file at sLocation (the
        ''' stored location, or a new name for it), the version it replaces keeps a copy named &lt;name&gt;_V&lt;n&gt;,
        ''' and the database gets the version row (sComment), the document's new path and an 'Updated' access entry.
        ''' bSaved tells whether it worked; errors are thrown only when bRaiseErrors is set.</summary>
        Public Shared Sub FileSaveNewVersion(nTrackRef As Integer, sLocation As String, sSourceFile As String, bOverwrite As Boolean,
                                             sHandler As String, sComment As String, bRaiseErrors As Boolean, ByRef bSaved As Boolean)
            Dim oError As Exception = Nothing
            FileSaveNewVersion(nTrackRef, sLocation, sSourceFile, bOverwrite, sHandler, sComment, bSaved, oError)
            If oError IsNot Nothing AndAlso bRaiseErrors Then Throw oError
        End Sub

        ''' <summary>As the other overload, with the failure in oError instead of thrown.</summary>
        Public Shared Sub FileSaveNewVersion(nTrackRef As Integer, sLocation As String, sSourceFile As String, bOverwrite As Boolean,
                                             sHandler As String, sComment As String, ByRef bSaved As Boolean, ByRef oError As Exception)
            bSaved = False
            oError = Nothing
            Try
                If Not File.Exists(sSourceFile) Then Throw New FileNotFoundException("The document to save was not found: " & sSourceFile, sSourceFile)
                Dim oDoc As DataRowCollection = Query("SELECT [FILEPATH], [ENTEREDBY], (SELECT COUNT(1) FROM [DiaryAttachmentVersioning] WHERE [TrackReference] = @p0) " &
                                                      "FROM [DiaryAttachments] WHERE [TrackReference] = @p0", nTrackRef).Rows
                If oDoc.Count = 0 Then Throw New InvalidOperationException("Track reference " & nTrackRef & " is not a document of the case database.")
                Dim sCurrent As String = If(IsDBNull(oDoc(0)(0)), String.Empty, CStr(oDoc(0)(0)))
                If String.IsNullOrEmpty(sLocation) Then sLocation = sCurrent
                If Not bOverwrite AndAlso File.Exists(sLocation) AndAlso Not String.Equals(sLocation, sCurrent, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException("The file " & sLocation & " already exists.")
                End If
                ' A document without versions: its file is recorded as version 1 first, so it is kept below.
                If CInt(oDoc(0)(2)) = 0 AndAlso File.Exists(sCurrent) Then
                    Execute("INSERT INTO [DiaryAttachmentVersioning] ([TrackReference], [Version], [FilePath], [ShortComments], [Handler], [SavedDate]) " &
                            "VALUES (@p0, 1, @p1, 'Original version', @p2, GETDATE())", nTrackRef, sCurrent, oDoc(0)(1))
                End If
                ' A version whose file is about to be overwritten keeps a copy of its own.
                For Each oVersion As DataRow In Query("SELECT [Version], [FilePath] FROM [DiaryAttachmentVersioning] WHERE [TrackReference] = @p0 " &
                                                       "AND [FilePath] COLLATE NOCASE IN (@p1, @p2)", nTrackRef, sCurrent, sLocation).Rows
                    Dim sOld As String = CStr(oVersion(1))
                    If Not File.Exists(sOld) Then Continue For
                    Dim sKept As String = Path.Combine(Path.GetDirectoryName(sOld), Path.GetFileNameWithoutExtension(sOld) & "_V" & CInt(oVersion(0)) & Path.GetExtension(sOld))
                    FileCopy(sOld, sKept, True)
                    Execute("UPDATE [DiaryAttachmentVersioning] SET [FilePath] = @p2 WHERE [TrackReference] = @p0 AND [Version] = @p1", nTrackRef, oVersion(0), sKept)
                Next
                If Not String.Equals(Path.GetFullPath(sSourceFile), Path.GetFullPath(sLocation), StringComparison.OrdinalIgnoreCase) Then FileCopy(sSourceFile, sLocation, True)
                Execute("INSERT INTO [DiaryAttachmentVersioning] ([TrackReference], [Version], [FilePath], [ShortComments], [Handler], [SavedDate]) " &
                        "SELECT @p0, COALESCE(MAX([Version]), 0) + 1, @p1, @p2, @p3, GETDATE() FROM [DiaryAttachmentVersioning] WHERE [TrackReference] = @p0; " &
                        "UPDATE [DiaryAttachments] SET [FILEPATH] = @p1, [LASTACCESSDATE] = GETDATE(), [LASTACCESSBY] = @p3 WHERE [TrackReference] = @p0; " &
                        "INSERT INTO [DiaryAttachmentAccess] ([TrackReference], [Handler], [AccessDate], [Comment]) VALUES (@p0, @p3, GETDATE(), 'Updated (new version)');",
                        nTrackRef, sLocation, sComment, sHandler)
                bSaved = True
            Catch ex As Exception
                oError = ex
            End Try
        End Sub
#End Region

    End Class

End Namespace
