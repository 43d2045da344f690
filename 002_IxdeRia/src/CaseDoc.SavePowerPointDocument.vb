Imports EvlavelData
Imports KHNetworkSecurity
Imports KHAzureFunctions
Imports ComponentLogon
Imports KHDocManager

Partial Public Class CaseDoc

    ''' <summary>
    ''' Saves the active presentation to Evlavel when it carries this site's properties and a
    ''' nonzero track reference, either as a new version or over the current one. Returns True on
    ''' success. Also returns True when the file has no Evlavel link and only the local save ran.
    ''' Returns False after a refusal or failure, restoring the Saved flag on most of those paths.
    ''' nNewAzureTrackReference is passed to SaveToCase for unsaved presentations. It becomes the
    ''' track reference when bForceSaveToEvlavel is True.
    ''' </summary>
    Private Function SavePowerPointDocument(ByRef nNewAzureTrackReference As Integer,
                                                    ByVal sNewVersionComment As String,
                                                    ByVal bForceSaveToEvlavel As Boolean) As Boolean
        ' The two folder strings end up either naming an existing directory or empty. Each later
        ' step that builds a path from them tests for empty first. A folder that cannot be created
        ' therefore disables only its own copy and does not stop the save.
        Dim sRecoveryFolder As String = String.Empty
        Dim sBackupFolder As String = String.Empty

        ' sAutoSavePath is the full path of the recovery copy and sNamedSavePath the full path of
        ' the timestamped backup. Both stay empty until the presentation's file name is known.
        ' File.Copy throws on an empty target path, and each copy below sits in an empty Catch, so
        ' an empty path quietly skips that copy.
        Dim sAutoSavePath As String = String.Empty
        Dim sNamedSavePath As String = String.Empty

        ' After each successful local save, the file is copied to Recovery under its own name. The
        ' exits that run the File.Copy and File.Delete pair then move that copy to the backup
        ' folder under a timestamped name. Recovery therefore holds a file only while a save is in
        ' progress.
        sRecoveryFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' The three-part Path.Combine builds the folder under local application data. For example,
        ' C:\Data becomes C:\Data\Evlavel\Recovery.
        sRecoveryFolder = System.IO.Path.Combine(sRecoveryFolder, "Evlavel", "Recovery")
        ' This is concatenation, not Path.Combine. A folder ending in \Evlavel\Recovery becomes
        ' \Evlavel\RecoveryBackup, a sibling of Recovery rather than a child of it.
        sBackupFolder = sRecoveryFolder & "Backup"
        ' Errors from checking or creating either folder are absorbed here, so a file system
        ' problem never prevents the PowerPoint save itself.
        Try

            ' Directory.CreateDirectory also creates any missing parent folders, so the Evlavel
            ' folder is made here too when it does not yet exist.
            If System.IO.Directory.Exists(sRecoveryFolder) = False Then
                System.IO.Directory.CreateDirectory(sRecoveryFolder)
            End If
            ' Checked again after creating it. An empty folder string turns off the matching copy,
            ' because sAutoSavePath or sNamedSavePath then stays empty.
            If System.IO.Directory.Exists(sRecoveryFolder) = False Then
                sRecoveryFolder = String.Empty
            End If

            ' The backup folder is checked separately from Recovery. One of them can be usable
            ' while the other is not.
            If System.IO.Directory.Exists(sBackupFolder) = False Then
                System.IO.Directory.CreateDirectory(sBackupFolder)
            End If
            If System.IO.Directory.Exists(sBackupFolder) = False Then
                ' With the backup folder empty, sNamedSavePath is never built, and each backup
                ' move below needs a non-empty sNamedSavePath. A recovery copy written during the
                ' save then stays in Recovery instead of being moved.
                sBackupFolder = String.Empty
            End If
        Catch
        End Try

        ' oPresentation stays bound to the active presentation for the rest of the method. Every
        ' Saved, Save and SaveAs call below goes through this one reference, including after
        ' SaveAs has changed the file it points at.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim sFileName As String = String.Empty
        Dim sDirName As String = String.Empty
        Dim sText As String = String.Empty
        ' sExistingDocFileName and sTempFileName are declared at method level because the
        ' properties block fills them and the overwrite branches compare them much later.
        ' sTempFileName holds the unversioned name of the current stored document.
        ' sExistingDocFileName holds the stored or local name that is compared with it.
        Dim sExistingDocFileName As String = String.Empty
        Dim sTempFileName As String = String.Empty
        ' SCWPFolder is read once here. It is compared below as a case-insensitive prefix of the
        ' file name to decide whether the presentation is first moved to a private temp copy.
        Dim sSCWPFolder As String = NetworkSecurity.SCWPFolder
        Dim bFileIsInSCWPFolder As Boolean = False

        ' bSavedStateRecorded guards every restore of oSaveState. It stays False until a Saved
        ' value has been captured. Exits taken before that point therefore leave the
        ' presentation's Saved flag as it is.
        Dim bSavedStateRecorded As Boolean = False
        ' Until a value is captured, oSaveState holds msoFalse. It is applied only when
        ' bSavedStateRecorded is True, so this default is never restored by itself.
        Dim oSaveState As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse
        Try
            ' With no presentation open there is nothing to save. A COM failure while reading the
            ' count is treated the same way.
            If moPowerPointApp.Presentations.Count = 0 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Try
            oPresentation = moPowerPointApp.ActivePresentation
        Catch ex As Exception
            ' Reading ActivePresentation is a separate COM call from the count above. A failure
            ' here also returns False, without a message and before any file is touched.
            Return False
        End Try
        Try
            sText = String.Empty
        Catch
            sText = String.Empty
        End Try
        Try
            ' If reading Path throws, sDirName stays empty and the presentation is handled as one
            ' that has never been saved.
            sDirName = oPresentation.Path
        Catch
        End Try
        ' An empty Path means the presentation has never been saved to disk, so it goes through
        ' SaveToCase instead. Only a return of 0 counts as success.
        If String.IsNullOrEmpty(sDirName) = True Then
            If SaveToCase(False, nNewAzureTrackReference) = 0 Then
                Return True
            End If
            ' A nonzero result from SaveToCase returns False, and this method shows no message of
            ' its own. No recovery or backup copy is made on this path.
            Return False
        End If
        Try
            ' FullName is the full path including the file name. For a presentation opened from
            ' the web it is a URL, which is what the http and https prefix test below relies on.
            sFileName = oPresentation.FullName

            If Not String.IsNullOrEmpty(sRecoveryFolder) Then
                Try
                    ' GetFileName keeps the extension, so C:\P\Brief.pptx gets the recovery path
                    ' Recovery\Brief.pptx. Two open presentations with the same file name share
                    ' one recovery path, and the later copy overwrites the earlier one.
                    sAutoSavePath = System.IO.Path.Combine(sRecoveryFolder, System.IO.Path.GetFileName(sFileName))
                Catch
                End Try
            End If
            If Not String.IsNullOrEmpty(sBackupFolder) Then
                Try
                    ' The backup name is the file name, a 14-digit yyyyMMddHHmmss stamp and the
                    ' original extension, e.g. Brief.pptx becomes Brief, then 14 digits, then
                    ' .pptx. Two saves in the same second share a name, and the later copy
                    ' replaces the earlier one.
                    sNamedSavePath = System.IO.Path.Combine(sBackupFolder, System.IO.Path.GetFileNameWithoutExtension(sFileName) & Date.Now.ToString("yyyyMMddHHmmss") & System.IO.Path.GetExtension(sFileName))
                Catch ex As Exception

                End Try
            End If
        Catch
            ' Nothing has been written yet when FullName cannot be read, so there is no Saved flag
            ' to restore.
            MsgBox("The system was unable to establish the document name. Please use the Save To button instead.", MsgBoxStyle.Information, "Cannot save this document")
            RaiseEvent CheckConnection()
            Return False
        End Try

        ' This is a case-insensitive prefix test. The length guard stops Substring throwing when
        ' the file name is shorter than the folder path.
        If sFileName.Length >= sSCWPFolder.Length Then
            ' ToLower is applied to both sides, so C:\SCWP\Brief.pptx matches a folder stored as
            ' c:\scwp.
            If sFileName.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                bFileIsInSCWPFolder = True
            End If
        End If
        ' From here on, for an SCWP file, sFileName names the temp copy. The Evlavel property
        ' reads, the existence and access checks, the uploads and the copies all work on that
        ' copy.
        If bFileIsInSCWPFolder = True Then
            bSavedStateRecorded = True
            ' This is captured before SaveAs, which leaves the presentation marked as saved.
            ' Refusal paths restore this value so unsaved edits are still flagged to the user.
            oSaveState = oPresentation.Saved
            ' A GUID without hyphens gives a 32-character folder name. Each save gets its own
            ' folder, so the unversioned file name cannot collide with an earlier copy.
            Dim sTempFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "POWERPOINT", "Temp", Guid.NewGuid.ToString.Replace("-", ""))
            ' A failure to create the temp folder is absorbed here. The SaveAs below is not inside
            ' any Try in this method, so if it throws, the exception passes straight to the
            ' caller.
            Try
                System.IO.Directory.CreateDirectory(sTempFolder)
            Catch
            End Try

            ' sTempFolder now holds a full file path inside the new folder. For example, when
            ' GetUnversionedFilename returns Brief.pptx, it is the Temp folder, then the
            ' 32-character GUID folder, then Brief.pptx.
            sTempFolder = System.IO.Path.Combine(sTempFolder, GetUnversionedFilename(sFileName))
            ' After SaveAs the open presentation is bound to the temp copy, so every later Save
            ' writes there, not to the SCWP folder. sFileName is switched to match.
            oPresentation.SaveAs(sTempFolder)
            ' No later step in this method refers to the original SCWP path again.
            sFileName = sTempFolder
            Try
                ' The first recovery copy is taken from the temp file just written. The overwrite
                ' flag replaces any earlier recovery file with the same name.
                System.IO.File.Copy(sFileName, sAutoSavePath, True)
            Catch
            End Try
        End If

        Dim bIsNotFromTemporaryFolder As Boolean = False
        ' The flag ends up True only when the path starts with none of the five folders tested
        ' here. IndexOf returning 0 is a prefix test, so a match further into the path does not
        ' count. The product folders come from replacing "KHFramework" in EvlavelAppPath: a path
        ' ending in KHFramework gives a sibling ending in WINWORD, and Temp is appended to that.
        ' When the flag is True, the Evlavel properties below are deleted instead of read. The
        ' track reference then stays 0 and the Evlavel save is skipped unless
        ' bForceSaveToEvlavel supplies one.
        If sFileName.IndexOf(System.IO.Path.Combine(EvlavelAppPath.Replace("KHFramework", "WINWORD"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
            If sFileName.IndexOf(System.IO.Path.Combine(EvlavelAppPath.Replace("KHFramework", "EXCEL"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                If sFileName.IndexOf(System.IO.Path.Combine(EvlavelAppPath.Replace("KHFramework", "POWERPOINT"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                    If sFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        ' Unlike the four tests before it, MoveActionTemp is combined onto
                        ' EvlavelAppPath itself without any replacement, so this folder sits under
                        ' the application folder.
                        If sFileName.IndexOf(System.IO.Path.Combine(EvlavelAppPath, "Temp", "MoveActionTemp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                            ' Example with EvlavelAppPath C:\App\KHFramework. The file
                            ' C:\App\POWERPOINT\Temp\x\Brief.pptx matches the third test and keeps
                            ' the flag False, so its Evlavel properties are read. The file
                            ' C:\Docs\Brief.pptx matches none of the five, sets the flag True and
                            ' has its Evlavel properties deleted.
                            bIsNotFromTemporaryFolder = True
                        End If
                    End If
                End If
            End If
        End If
        ' oSaveError collects a failure from the Evlavel steps. It is checked only after the
        ' Finally has revoked folder access. The error message and the final backup move therefore
        ' come last.
        Dim oSaveError As Exception = Nothing
        ' Web-hosted presentations are saved back by PowerPoint itself. None of the Evlavel
        ' checks below apply to them.
        If sFileName.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Or
           sFileName.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
            Try
                ' Setting Saved to msoFalse before Save makes PowerPoint write the file. Setting
                ' msoTrue afterwards stops it prompting about changes on close. The same three
                ' steps recur throughout this method.
                If oPresentation.Saved <> Microsoft.Office.Core.MsoTriState.msoTrue Then
                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                    oPresentation.Save()
                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                End If
            Catch
            End Try
            Try
                ' The backup move needs both a recovery file and a backup name. When
                ' sNamedSavePath is empty, the recovery copy is left where it is.
                If System.IO.File.Exists(sAutoSavePath) = True Then
                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                        ' Copy followed by Delete acts as a move that overwrites any backup with
                        ' the same name. If Copy throws, Delete is skipped and the recovery file
                        ' stays.
                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                        System.IO.File.Delete(sAutoSavePath)
                    End If
                End If
            Catch
            End Try
            ' True is returned even when Save threw, because that exception is absorbed above.
            Return True
        End If
        ' Folder access granted here is revoked in the Finally of the main Try below, also when
        ' that block returns early.
        If NetworkSecurity.FileExists(sFileName) = True Then
            Try
                ' A failure to get folder access does not stop the save. The Save below then
                ' succeeds or fails by itself.
                NetworkSecurity.FileGetFolderAccess(sFileName)
            Catch
            End Try
            ' Everything from here to the Finally runs with folder access granted. Exceptions are
            ' collected into oSaveError. The Return statements inside this Try still pass through
            ' the Finally, so access is revoked on those exits too.
            Try

                ' A forced save always writes. msoFalse becomes the state restored on failure.
                If bForceSaveToEvlavel = True Then
                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                    bSavedStateRecorded = True
                    oSaveState = oPresentation.Saved
                End If

                Dim bIsAutoSave As Boolean = False
                Try
                    ' A window caption containing "(autosaved)" switches the save to SaveAs over
                    ' the same full name instead of Save. Only the active window's caption is
                    ' checked.
                    If oPresentation.Application.ActiveWindow.Caption.IndexOf("(autosaved)", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bIsAutoSave = True
                    End If
                Catch ex As Exception

                End Try
                ' Taken before any save below, so refusal paths can put back the user's original
                ' dirty state.
                If bSavedStateRecorded = False Then
                    bSavedStateRecorded = True
                    oSaveState = oPresentation.Saved
                End If
                ' At this point sFileName and FullName name the same file, including after the
                ' SCWP SaveAs above has rebound both to the temp copy. Both branches therefore
                ' refresh the recovery copy from the file PowerPoint has just written.
                If bIsAutoSave = True Then
                    ' SaveAs to the presentation's own full name writes the file just as Save
                    ' does. Unlike the other branch, Saved is not set to msoFalse first.
                    oPresentation.SaveAs(oPresentation.FullName)
                    Try
                        ' Refreshes the recovery copy from the file just written. Any copy
                        ' failure, including an empty sAutoSavePath, is absorbed.
                        System.IO.File.Copy(sFileName, sAutoSavePath, True)
                    Catch
                    End Try
                Else
                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                    oPresentation.Save()
                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                    Try
                        System.IO.File.Copy(sFileName, sAutoSavePath, True)
                    Catch
                    End Try
                End If

                ' These five values are filled from custom properties below. A property that is
                ' missing or unreadable leaves its default. The defaults, an empty site ID and
                ' track reference 0, lead past the Evlavel save to the plain local-save result.
                Dim sExistingDocSiteID As String = String.Empty
                Dim nExistingDocTrackRef As Integer = 0
                Dim sExistingDocLocation As String = String.Empty
                Dim sPrecedentCode As String = String.Empty
                Dim sPrecedentLocation As String = String.Empty

                Dim oDocProperties As Microsoft.Office.Core.DocumentProperties = Nothing
                Try
                    ' Looking up a name the collection lacks throws, so each lookup sits in its
                    ' own Try and a missing property leaves oDocProperty as Nothing. Each property
                    ' is released with ReleaseComObject and cleared before the next lookup reuses
                    ' the variable.
                    oDocProperties = oPresentation.CustomDocumentProperties
                Catch
                End Try
                Dim oDocProperty As Microsoft.Office.Core.DocumentProperty = Nothing
                Try
                    oDocProperty = oDocProperties("EvlavelPrecedentCode")
                Catch
                End Try
                ' The flag is False only for paths under one of the five product or temp folders,
                ' so a precedent code can only come from those locations. The AzurePrecedents test
                ' inside narrows it further to precedent files.
                If oDocProperty IsNot Nothing Then
                    If bIsNotFromTemporaryFolder = False Then
                        Try
                            ' The precedent code is kept only for files under the AzurePrecedents
                            ' folder. Elsewhere the property is ignored and the file is treated as
                            ' a case document.
                            If sFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                sPrecedentCode = oDocProperty.Value
                            End If
                        Catch
                        End Try
                    End If
                End If
                ' The second test on the same property handles deletion and release. It runs
                ' whether or not a value was read above.
                If oDocProperty IsNot Nothing Then
                    If bIsNotFromTemporaryFolder = True Then
                        Try
                            ' Deleting detaches the file from its case record. Saved is set to
                            ' msoFalse so the save further down writes the deletion.
                            oDocProperty.Delete()
                            oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                        Catch
                        End Try
                    End If
                    Try
                        ' ReleaseComObject drops the runtime wrapper's reference to the property,
                        ' so the COM object is not kept alive until garbage collection.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                    Catch
                    End Try
                    ' Clearing the variable matters because a failed lookup below leaves
                    ' oDocProperty unchanged. Without this line, the next Nothing test would see
                    ' the previous property.
                    oDocProperty = Nothing
                End If
                Try
                    ' The precedent location later names the blob for DocumentExistsInAzure,
                    ' DeleteAzureDocument and UploadDocumentToAzure, and, with .mirror added, the
                    ' mirror blob.
                    oDocProperty = oDocProperties("EvlavelPrecedentLocation")
                Catch
                End Try
                If oDocProperty IsNot Nothing Then
                    If bIsNotFromTemporaryFolder = False Then
                        Try
                            ' This is the same AzurePrecedents prefix test as for the code. For a
                            ' given file, the code and the location are therefore either both kept
                            ' or both ignored.
                            If sFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                sPrecedentLocation = oDocProperty.Value
                            End If
                        Catch
                        End Try
                    End If
                End If
                If oDocProperty IsNot Nothing Then
                    If bIsNotFromTemporaryFolder = True Then
                        Try
                            oDocProperty.Delete()
                            oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                        Catch
                        End Try
                    End If
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                    Catch
                    End Try
                    oDocProperty = Nothing
                End If
                ' Site, track reference and file location are read only when there is no precedent
                ' code. Precedent files are handled by the blob storage branch further down.
                If String.IsNullOrEmpty(sPrecedentCode) Then
                    Try
                        oDocProperty = oDocProperties("EvlavelSiteID")
                    Catch
                    End Try
                    If oDocProperty IsNot Nothing Then
                        If bIsNotFromTemporaryFolder = False Then
                            Try
                                ' The raw property value is kept as it is. Only a value that
                                ' parses as an integer is replaced.
                                sExistingDocSiteID = oDocProperty.Value
                                Dim nSiteID As Integer = 0
                                ' A site ID that parses as an integer, e.g. "12", is replaced by
                                ' the current SiteGuid and written back into the property. That
                                ' lets the SiteGuid comparison further down accept such documents.
                                If Integer.TryParse(sExistingDocSiteID, nSiteID) = True Then
                                    sExistingDocSiteID = NetworkSecurity.SiteGuid
                                    oDocProperty.Value = sExistingDocSiteID
                                End If
                            Catch
                            End Try
                        Else
                            Try
                                ' This Else is reached only when the flag is True, so files
                                ' outside the five folders lose their site ID.
                                oDocProperty.Delete()
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                            Catch
                            End Try
                        End If
                    End If
                    ' The release runs both after a read and after a delete. oDocProperty is then
                    ' cleared so that a failed lookup of the next name cannot reuse this object.
                    If oDocProperty IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                        Catch
                        End Try
                        oDocProperty = Nothing
                    End If
                    Try
                        oDocProperty = oDocProperties("EvlavelTrackReference")
                    Catch
                    End Try
                    If oDocProperty IsNot Nothing Then
                        If bIsNotFromTemporaryFolder = False Then
                            Try
                                ' A value that does not convert leaves the track reference at 0.
                                ' That skips both the database lookup and the Evlavel save below.
                                nExistingDocTrackRef = CInt(oDocProperty.Value)
                            Catch
                            End Try
                        Else
                            Try
                                oDocProperty.Delete()
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                            Catch
                            End Try
                        End If
                    End If
                    If oDocProperty IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                        Catch
                        End Try
                        oDocProperty = Nothing
                    End If
                    ' Matter reference and version number are never read here. They are only
                    ' deleted, and only when the temporary-folder flag is set.
                    If bIsNotFromTemporaryFolder = True Then
                        Try
                            ' For files inside the five folders this lookup is skipped entirely,
                            ' so their matter reference and version number properties are left
                            ' unchanged.
                            oDocProperty = oDocProperties("EvlavelMatterReference")
                        Catch ex As Exception
                        End Try
                        If oDocProperty IsNot Nothing Then
                            If bIsNotFromTemporaryFolder = True Then
                                Try
                                    oDocProperty.Delete()
                                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                Catch
                                End Try
                            End If
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                            Catch ex As Exception
                            End Try
                        End If
                        ' This is cleared outside the Nothing test, so a failed lookup of the
                        ' version number cannot see the matter-reference object.
                        oDocProperty = Nothing
                        Try
                            oDocProperty = oDocProperties("EvlavelVersionNumber")
                        Catch ex As Exception
                        End Try
                        If oDocProperty IsNot Nothing Then
                            If bIsNotFromTemporaryFolder = True Then
                                Try
                                    oDocProperty.Delete()
                                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                Catch
                                End Try
                            End If
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                            Catch ex As Exception
                            End Try
                        End If
                        oDocProperty = Nothing
                    End If
                    Try
                        ' The file location feeds several later values: sExistingDocFileName,
                        ' sTempFileName, the rebuilt sExistingDocLocation, and the earlier-version
                        ' and extension checks.
                        oDocProperty = oDocProperties("EvlavelFileLocation")
                    Catch
                    End Try
                    If oDocProperty IsNot Nothing Then
                        If bIsNotFromTemporaryFolder = False Then
                            Try
                                ' Example: a location of \\S\Cases\Brief.pptx gives
                                ' sExistingDocFileName Brief.pptx.
                                sExistingDocLocation = oDocProperty.Value
                                Try
                                    ' An empty location leaves sExistingDocFileName empty. That
                                    ' skips the unversioned-name work here and, later, the
                                    ' earlier-version prompt.
                                    If String.IsNullOrEmpty(sExistingDocLocation) = False Then
                                        sExistingDocFileName = System.IO.Path.GetFileName(sExistingDocLocation)
                                    End If
                                    If String.IsNullOrEmpty(sExistingDocFileName) = False Then
                                        ' sTempFileName is taken from the stored location, not
                                        ' from the local file. It is the name the local file is
                                        ' compared against to detect an earlier version or a
                                        ' different extension.
                                        sTempFileName = GetUnversionedFilename(sExistingDocLocation)
                                        ' Without a track reference the stored FILEPATH cannot be
                                        ' looked up, so the name derived from the property is
                                        ' kept.
                                        If nExistingDocTrackRef <> 0 Then
                                            ' The statement comes from the embedded IxdeRia.SQL
                                            ' resources. The track reference is substituted as the
                                            ' integer's digits, e.g. 4521 replaces {pTrackRef}.
                                            Dim rm As New System.Resources.ResourceManager("IxdeRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())
                                            Dim sSQL As String
                                            Dim oDS As DataSet = Nothing
                                            Dim oKHData As KHData = Nothing
                                            ' GetString returns Nothing for a missing resource
                                            ' name. The Replace on the next line would then throw
                                            ' outside the inner Try. The Catch around this block
                                            ' absorbs it, and the location read above is still
                                            ' used further down.
                                            sSQL = rm.GetString("GetExistingCaseDoc")
                                            sSQL = sSQL.Replace("{pTrackRef}", nExistingDocTrackRef.ToString)
                                            Try
                                                ' A new data object is created for this single
                                                ' query. The Finally disposes it whether or not the
                                                ' query worked.
                                                oKHData = GetEvlavelDataObject()
                                                ' Only the first row of the first table is used. Any
                                                ' further rows are ignored.
                                                oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                                                ' The stored FILEPATH wins over the property when
                                                ' their unversioned names differ. With no row,
                                                ' Rows(0) throws and the Catch keeps the name taken
                                                ' from the property.
                                                If sTempFileName <> GetUnversionedFilename(oDS.Tables(0).Rows(0)("FILEPATH")) Then
                                                    sTempFileName = GetUnversionedFilename(oDS.Tables(0).Rows(0)("FILEPATH"))
                                                End If
                                            Catch
                                            Finally
                                                ' The data set and data object are both disposed in
                                                ' the Finally, so a failed query still releases
                                                ' them. Errors during disposal are ignored.
                                                If oDS IsNot Nothing Then
                                                    Try
                                                        oDS.Dispose()
                                                    Catch
                                                    End Try
                                                    oDS = Nothing
                                                End If
                                                If oKHData IsNot Nothing Then
                                                    Try
                                                        oKHData.Dispose()
                                                    Catch
                                                    End Try
                                                    oKHData = Nothing
                                                End If
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                                If String.IsNullOrEmpty(sExistingDocLocation) = False Then
                                    ' The location is rebuilt with the unversioned file name in
                                    ' the same directory. New versions and overwrites then target
                                    ' the current document, not the version the property named.
                                    sExistingDocLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), GetUnversionedFilename(sExistingDocLocation))
                                    If String.IsNullOrEmpty(sFileName) = False Then
                                        ' When the local file is a versioned copy of the current
                                        ' document, its own name is kept in sExistingDocFileName.
                                        ' That later triggers the earlier-version prompt.
                                        If GetUnversionedFilename(sFileName) = sTempFileName Then
                                            ' The second test picks out a local name that differs
                                            ' from the current one while sharing its unversioned
                                            ' form. When the names are equal, sExistingDocFileName
                                            ' keeps the name taken from the property.
                                            If System.IO.Path.GetFileName(sFileName) <> sTempFileName Then
                                                ' Example: a local Brief2.pptx whose unversioned
                                                ' name equals sTempFileName Brief.pptx sets
                                                ' sExistingDocFileName to Brief2.pptx. That name
                                                ' differs from sTempFileName, which later triggers
                                                ' the earlier-version prompt.
                                                sExistingDocFileName = System.IO.Path.GetFileName(sFileName)
                                            End If
                                        Else
                                            ' A different extension, e.g. a local .ppt against a
                                            ' stored .pptx, cannot overwrite the stored document.
                                            ' The user is told to save it as a new document
                                            ' instead.
                                            If System.IO.Path.GetExtension(sFileName).ToLower <> System.IO.Path.GetExtension(sTempFileName).ToLower Then
                                                If bSavedStateRecorded = True Then
                                                    oPresentation.Saved = oSaveState
                                                End If
                                                Try
                                                    If System.IO.File.Exists(sAutoSavePath) = True Then
                                                        If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                            System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                            System.IO.File.Delete(sAutoSavePath)
                                                        End If
                                                    End If
                                                Catch
                                                End Try
                                                ' The extension is shown without its dot, so .pptx
                                                ' is shown as pptx.
                                                MsgBox("The current version of this document has a """ & System.IO.Path.GetExtension(sTempFileName).Replace(".", "") & """ extension" & vbNewLine &
                                                       vbNewLine & "You cannot overwrite the document in Evlavel" & vbNewLine &
                                                       vbNewLine & "You will need to use ""Save to Evlavel"" and pick the ""Save As"" option to save it to Evlavel as a NEW document" & vbNewLine &
                                                       vbNewLine & "Alternatively, you can save your document locally and then right-click on any file in Evlavel and take the ""Import New Version"" option", MsgBoxStyle.Information, "Cannot proceed")
                                                RaiseEvent CheckConnection()
                                                ' Returning from inside this Try still runs the
                                                ' Finally, which revokes folder access on the file.
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                        Else
                            ' This branch is reached only when the flag is True, so files outside
                            ' the five folders lose their stored location.
                            If bIsNotFromTemporaryFolder = True Then
                                Try
                                    oDocProperty.Delete()
                                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                Catch
                                End Try
                            End If
                        End If
                    End If
                    If oDocProperty IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                        Catch
                        End Try
                        oDocProperty = Nothing
                    End If
                End If
                ' The collection is released once all lookups are done. The later SaveAs branches
                ' take a fresh CustomDocumentProperties reference.
                If oDocProperties IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperties)
                    Catch
                    End Try
                    oDocProperties = Nothing
                End If

                Try
                    ' Deleting properties above sets Saved to msoFalse, so this writes those
                    ' pending changes to disk before anything is uploaded or copied.
                    If oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse Then
                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                        oPresentation.Save()
                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                        Try
                            System.IO.File.Copy(sFileName, sAutoSavePath, True)
                        Catch
                        End Try
                    End If
                Catch
                End Try

                ' Precedents in blob storage are saved locally and then uploaded. When the upload
                ' succeeds, the method returns True and nothing after this branch runs; when it
                ' fails, the save fails with an error unless it is forced.
                If String.IsNullOrEmpty(sPrecedentCode) = False Then
                    ' Without blob storage, a precedent file falls through to the checks below.
                    ' Its site ID was never read, because site ID is read only when there is no
                    ' precedent code. It keeps its empty default, so the Evlavel save runs only
                    ' when forced.
                    If NetworkSecurity.UseAzureBlobStorage = True Then
                        ' The file is saved whatever Saved says, so the upload reads the latest
                        ' edits from disk.
                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                        oPresentation.Save()
                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                        Try
                            System.IO.File.Copy(sFileName, sAutoSavePath, True)
                        Catch
                        End Try
                        Dim oAzureResult As AzureResult = Nothing
                        Try
                            ' If the existence check throws, oAzureResult stays Nothing. The
                            ' upload then runs as if the blob were absent.
                            oAzureResult = AzureFunctions.DocumentExistsInAzure(sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                        Catch
                        End Try
                        ' The upload runs only when the blob is absent, when the existence check
                        ' failed or threw, or when the old blob was deleted. If the delete fails,
                        ' oAzureResult stays set and no upload happens, and the save fails below.
                        If oAzureResult IsNot Nothing Then
                            ' An existence result with ErrorCode None is taken to mean the blob is
                            ' there, so it is deleted before uploading. Any other code is treated
                            ' as absent and clears the result.
                            If oAzureResult.ErrorCode = AzureResult.AzureResultCode.None Then
                                oAzureResult = Nothing
                                Try
                                    ' The old blob is deleted first and then uploaded again,
                                    ' rather than overwritten in place.
                                    oAzureResult = AzureFunctions.DeleteAzureDocument(sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                Catch
                                End Try
                                If oAzureResult IsNot Nothing Then
                                    If oAzureResult.ErrorCode = AzureResult.AzureResultCode.None Then
                                        oAzureResult = Nothing
                                    End If
                                End If
                            Else
                                oAzureResult = Nothing
                            End If
                        End If
                        ' Example: the blob exists and the delete returns None, so the result is
                        ' cleared and the upload runs. If the delete returns another code, the
                        ' result is kept, the Else clears it, no upload happens, and the Nothing
                        ' result falls through to the error below.
                        If oAzureResult Is Nothing Then
                            Try
                                ' The upload source is the local file just saved. It goes to the
                                ' precedent location in the templates folder.
                                oAzureResult = AzureFunctions.UploadDocumentToAzure(sFileName, sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                            Catch
                            End Try
                        Else
                            oAzureResult = Nothing
                        End If
                        ' Only an upload result with ErrorCode None counts as success. A Nothing
                        ' result from a thrown upload, or any other code, goes on to the error
                        ' below.
                        If oAzureResult IsNot Nothing Then
                            If oAzureResult.ErrorCode = AzureResult.AzureResultCode.None Then
                                Try
                                    ' VB names ignore case, so sTempFilename is the same variable
                                    ' as sTempFileName. It is reused here as a directory and then
                                    ' as a copy path only on this upload-success path, which
                                    ' returns before any later comparison reads it.
                                    sTempFilename = System.IO.Path.GetDirectoryName(sFileName)
                                    ' The extension is lowercased, so .PPTX and .pptx both take
                                    ' the direct copy below.
                                    Dim sExtension As String = System.IO.Path.GetExtension(sFileName).ToLower
                                    ' The temp name is the file name plus "Copy.pptx" in the same
                                    ' folder, e.g. C:\P\Letter.potx gives C:\P\LetterCopy.pptx.
                                    ' Other extensions are first copied to LetterCopy plus their
                                    ' own extension, opened in PowerPoint and saved as a presentation.
                                    sTempFilename = System.IO.Path.Combine(sTempFilename, System.IO.Path.GetFileNameWithoutExtension(sFileName)) & "Copy.pptx"
                                    Try
                                        If sExtension = ".pptx" Then
                                            NetworkSecurity.FileCopy(sFileName, sTempFilename, True)
                                        Else
                                            NetworkSecurity.FileCopy(sFileName, sTempFilename.Replace("Copy.pptx", "Copy" & sExtension), True)
                                            Dim oTempDoc As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                                            Try
                                                ' The copy is opened as a second presentation in the
                                                ' same PowerPoint instance. If opening or converting
                                                ' fails, the error is absorbed and no Copy.pptx
                                                ' exists, so the conversion and local mirror steps
                                                ' below are skipped.
                                                oTempDoc = oPresentation.Application.Presentations.Open(sTempFilename.Replace("Copy.pptx", "Copy" & sExtension))
                                                ' ppSaveAsOpenXMLPresentation writes Open XML
                                                ' presentation format, matching the Copy.pptx name
                                                ' whatever the source extension was.
                                                oTempDoc.SaveAs(sTempFilename, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsOpenXMLPresentation)
                                                Try
                                                    ' The temporary presentation is closed and released
                                                    ' before its source copy is deleted, because
                                                    ' PowerPoint keeps an open file in use.
                                                    oTempDoc.Close()
                                                Catch
                                                End Try
                                                Try
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oTempDoc)
                                                Catch ex As Exception
                                                End Try
                                                oTempDoc = Nothing
                                                Try
                                                    System.IO.File.Delete(sTempFilename.Replace("Copy.pptx", "Copy" & sExtension))
                                                Catch ex As Exception
                                                End Try
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Catch
                                    End Try

                                    ' The converted copy becomes the file name plus .mirror beside
                                    ' the presentation, e.g. C:\P\Letter.pptx.mirror, replacing
                                    ' any earlier mirror. The temporary copy is then removed.
                                    If System.IO.File.Exists(sTempFilename) = True Then
                                        ' ConvertDocument receives the Copy.pptx file and an empty
                                        ' second argument. The file is tested for existence again
                                        ' afterwards, before it becomes the mirror.
                                        DocManager.ConvertDocument(sTempFilename, String.Empty)
                                    End If
                                    If System.IO.File.Exists(sTempFilename) = True Then
                                        If System.IO.File.Exists(sFileName & ".mirror") Then
                                            Try
                                                ' The attributes are set to Normal first because
                                                ' File.Delete fails on a read-only file.
                                                System.IO.File.SetAttributes(sFileName & ".mirror", IO.FileAttributes.Normal)
                                                System.IO.File.Delete(sFileName & ".mirror")
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Try
                                            ' The old mirror has already been removed above, so
                                            ' this copy writes a fresh mirror file. If the delete
                                            ' failed, the overwrite flag still lets the copy
                                            ' replace it.
                                            System.IO.File.Copy(sTempFilename, sFileName & ".mirror", True)
                                        Catch
                                        End Try
                                        Try
                                            System.IO.File.SetAttributes(sTempFilename, IO.FileAttributes.Normal)
                                            System.IO.File.Delete(sTempFilename)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    ' The main upload result is discarded here. True is returned
                                    ' below whatever the mirror steps produce.
                                    oAzureResult = Nothing
                                    Try
                                        ' The mirror blob follows the same check, delete and
                                        ' upload order as the main blob, under the precedent
                                        ' location plus ".mirror". The result of the mirror upload
                                        ' does not change the return value.
                                        oAzureResult = AzureFunctions.DocumentExistsInAzure(sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                    Catch
                                    End Try
                                    If oAzureResult IsNot Nothing Then
                                        If oAzureResult.ErrorCode = AzureResult.AzureResultCode.None Then
                                            oAzureResult = Nothing
                                            Try
                                                oAzureResult = AzureFunctions.DeleteAzureDocument(sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                            Catch
                                            End Try
                                            If oAzureResult IsNot Nothing Then
                                                If oAzureResult.ErrorCode = AzureResult.AzureResultCode.None Then
                                                    oAzureResult = Nothing
                                                End If
                                            End If
                                        Else
                                            oAzureResult = Nothing
                                        End If
                                    End If
                                    If oAzureResult Is Nothing Then
                                        Try
                                            ' The source is the local .mirror file beside the
                                            ' presentation, and the target is the precedent
                                            ' location plus .mirror.
                                            oAzureResult = AzureFunctions.UploadDocumentToAzure(sFileName & ".mirror", sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                        Catch
                                        End Try
                                    Else
                                        oAzureResult = Nothing
                                    End If
                                Catch ex As Exception

                                End Try
                                Try
                                    If System.IO.File.Exists(sAutoSavePath) = True Then
                                        If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                            System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                            System.IO.File.Delete(sAutoSavePath)
                                        End If
                                    End If
                                Catch
                                End Try
                                ' A successful precedent upload ends here. It never reaches the
                                ' site, checkout, version or overwrite steps.
                                Return True
                            End If
                        End If
                        ' When bForceSaveToEvlavel is True, a failed upload is not reported. The
                        ' code goes on to the forced Evlavel save with the caller's track
                        ' reference.
                        If Not bForceSaveToEvlavel Then Throw New Exception("The template could not be uploaded to the template store.")
                    End If
                End If

                ' A forced save targets the caller's track reference on the current site, whatever
                ' the properties said.
                If bForceSaveToEvlavel = True Then
                    sExistingDocSiteID = NetworkSecurity.SiteGuid
                    nExistingDocTrackRef = nNewAzureTrackReference
                End If
                ' Documents from another site, or with no track reference, stop here after the
                ' local save. The method then ends with True unless an error was recorded.
                If sExistingDocSiteID = NetworkSecurity.SiteGuid Then
                    If nExistingDocTrackRef <> 0 Then
                        Dim bFileMustBeReadOnly As Boolean = False
                        ' Checked against the server now, because the action or case may have been
                        ' closed after the presentation was opened.
                        bFileMustBeReadOnly = NetworkSecurity.FileMustBeReadOnly(nExistingDocTrackRef)
                        If bFileMustBeReadOnly = True Then
                            Dim sMsg As String = "This file was made Read Only since you opened it" & vbNewLine & vbNewLine &
                                                 "This can happen when the Action to which this file belongs was Completed or " &
                                                 "if the " & CaseLabel & " to which this document belongs was closed while you were working on it"
                            MsgBox(sMsg, MsgBoxStyle.Exclamation, "Cannot save to Evlavel")
                            RaiseEvent CheckConnection()
                            If bSavedStateRecorded = True Then
                                oPresentation.Saved = oSaveState
                            End If
                            ' Like the other returns in this Try, this one passes through the
                            ' Finally that revokes folder access.
                            Return False
                        End If
                        ' With checkout in use, the save needs the document checked out to this
                        ' handler on this machine. Each mismatch restores the Saved flag and
                        ' returns False before anything is written to Evlavel.
                        If NetworkSecurity.UseCheckoutFunctionality = True Then

                            Dim oCheckoutStatus As CheckoutStatus = Nothing
                            Dim sCheckedOutMsg As String = String.Empty
                            Try
                                ' The checkout call receives the presentation's current FullName
                                ' and the logged-on handler. The returned status is read for the
                                ' holder's handler, display name and host.
                                oCheckoutStatus = NetworkSecurity.Checkout(nExistingDocTrackRef, oPresentation.FullName, LogonHandler.sHandler)
                            Catch ex As Exception
                                sCheckedOutMsg = ex.Message
                            End Try

                            ' A missing status blocks the save, whether it came from an exception
                            ' or from a Nothing result. The exception text is shown when there was
                            ' one.
                            If oCheckoutStatus Is Nothing Then
                                If String.IsNullOrEmpty(sCheckedOutMsg) = True Then
                                    sCheckedOutMsg = "Unable to check your presentation's Checked Out status"
                                Else
                                    sCheckedOutMsg = "Unable to check your presentation's Checked Out status" & vbNewLine & vbNewLine &
                                                     "An error occurred" & vbNewLine & sCheckedOutMsg
                                End If
                                MsgBox(sCheckedOutMsg, MsgBoxStyle.Exclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded = True Then
                                    oPresentation.Saved = oSaveState
                                End If
                                Return False
                            End If

                            If oCheckoutStatus.sCheckedOutToHandler <> LogonHandler.sHandler Then
                                ' The message is built from the status fields, naming who checked
                                ' the presentation out and on which host.
                                sCheckedOutMsg = "The presentation was Checked Out by " & oCheckoutStatus.sCheckedOutBy & " on " & oCheckoutStatus.sCheckedOutLocalHost & " " &
                                                    "after you opened it for editing" & vbNewLine & vbNewLine &
                                                    "Please save your document locally and liaise with " & oCheckoutStatus.sCheckedOutBy & " to prevent loss of work"
                                MsgBox(sCheckedOutMsg, MsgBoxStyle.Exclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded = True Then
                                    oPresentation.Saved = oSaveState
                                End If
                                Return False
                            End If
                            ' The same handler on another machine is refused too, since that
                            ' machine may hold different edits.
                            If oCheckoutStatus.sCheckedOutLocalHost <> CKName() Then
                                sCheckedOutMsg = "You Checked Out this presentation on " & oCheckoutStatus.sCheckedOutLocalHost & " " &
                                                    "after you opened it for editing here" & vbNewLine & vbNewLine &
                                                    "Please save your document locally and check your changes on " & oCheckoutStatus.sCheckedOutLocalHost & " to prevent loss of work"
                                MsgBox(sCheckedOutMsg, MsgBoxStyle.Exclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded = True Then
                                    oPresentation.Saved = oSaveState
                                End If
                                Return False
                            End If
                        End If
                        ' This is filled only for forced saves. The forced paths below send this
                        ' path; the others send sFileName.
                        Dim sFilePathToUse As String = String.Empty
                        If bForceSaveToEvlavel = True Then
                            ' FullName is read after any SaveAs above. For an SCWP or autosaved
                            ' file, it is therefore the path the presentation is now bound to.
                            sFilePathToUse = oPresentation.FullName
                        End If
                        ' Both branches run the same order of checks. This one uses the
                        ' FileSaveNewVersion overload without an exception result and the FileCopy
                        ' overload that takes a target location. The Else branch uses the
                        ' overloads that return the exception and copy by track reference.
                        If NetworkSecurity.UseClientDocumentFolderSecurity = True Then
                            ' A new version is saved when the site always requires one or the
                            ' caller gave a comment. Otherwise the current version is overwritten.
                            If NetworkSecurity.AlwaysSaveNewVersion = True Or
                                String.IsNullOrEmpty(sNewVersionComment) = False Then

                                ' When CheckVersions refuses, the presentation is left marked
                                ' unsaved rather than restored to its earlier state.
                                If CheckVersions(nExistingDocTrackRef) = False Then
                                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If

                                ' UpdateDocFields(True) runs before anything is stored. A False
                                ' result stops the save with message (09), restores the Saved flag
                                ' and moves the recovery copy, and nothing is sent to Evlavel.
                                If Not UpdateDocFields(True) Then
                                    ' The number in brackets identifies the failure point in the
                                    ' message text. Codes (09), (02) and (11) each come from a
                                    ' different check.
                                    MsgBox("Document could not be saved at this time (09)." & vbNewLine &
                                           "Please try again." & vbNewLine & vbNewLine &
                                           "If this issue persists, save the document to your local machine " &
                                           "and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded = True Then
                                        oPresentation.Saved = oSaveState
                                    End If
                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If

                                ' bSaveWasSuccessful starts False, so the retry and the failure
                                ' message run unless FileSaveNewVersion reports success.
                                Dim bSaveWasSuccessful As Boolean = False
                                If String.IsNullOrEmpty(sNewVersionComment) Then
                                    ' The number in brackets tells this path's default comment
                                    ' apart from the Else branch's (11).
                                    sNewVersionComment = "Document modified by " & LogonHandler.sHandler & " (10)"
                                End If
                                If bForceSaveToEvlavel = True Then
                                    ' The forced call sends the presentation's full name as the
                                    ' local source. Its track reference is the caller's, set
                                    ' above.
                                    NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sExistingDocLocation, sFilePathToUse, True, LogonHandler.sHandler, sNewVersionComment, False, bSaveWasSuccessful)
                                Else
                                    Try
                                        ' When the stored location no longer exists, the same
                                        ' folder with the local file name is tried instead.
                                        If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, sExistingDocLocation) = False Then
                                            ' Example: a stored \\S\Cases\Brief.pptx that no
                                            ' longer exists, with local file C:\L\Brief2.pptx,
                                            ' changes the location to \\S\Cases\Brief2.pptx when
                                            ' that file exists. If neither exists, the location
                                            ' stays as it was.
                                            If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))) = True Then
                                                sExistingDocLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                    NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sExistingDocLocation, sFileName, True, LogonHandler.sHandler, sNewVersionComment, False, bSaveWasSuccessful)
                                End If

                                ' One retry uses the file name passed through
                                ' MakeFilePathEvenSafer, and only when that changes the path.
                                If bSaveWasSuccessful = False Then
                                    Dim sFilePathWithSafeName As String = String.Empty
                                    Try
                                        ' Only the part of the name before the extension goes
                                        ' through MakeFilePathEvenSafer. For \\S\Cases\A.pptx, the
                                        ' folder \\S\Cases and the extension .pptx are kept as
                                        ' they are.
                                        sFilePathWithSafeName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), MakeFilePathEvenSafer(System.IO.Path.GetFileNameWithoutExtension(sExistingDocLocation)) & System.IO.Path.GetExtension(sExistingDocLocation))
                                        ' When the safer name equals the current one, there is no
                                        ' second attempt, and the failure message follows.
                                        If sFilePathWithSafeName <> sExistingDocLocation Then
                                            If bForceSaveToEvlavel = True Then
                                                ' The retry keeps the same source file, handler and
                                                ' comment. Only the stored location name changes.
                                                NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sFilePathWithSafeName, sFilePathToUse, True, LogonHandler.sHandler, sNewVersionComment, False, bSaveWasSuccessful)
                                            Else
                                                Try
                                                    If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, sExistingDocLocation) = False Then
                                                        If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))) = True Then
                                                            sExistingDocLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                                NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sFilePathWithSafeName, sFileName, True, LogonHandler.sHandler, sNewVersionComment, False, bSaveWasSuccessful)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If

                                If bSaveWasSuccessful = False Then
                                    MsgBox("Document could not be saved at this time (02)." & vbNewLine &
                                           "Please try again." & vbNewLine & vbNewLine &
                                           "If this issue persists, save the document to your local machine " &
                                           "and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded = True Then
                                        oPresentation.Saved = oSaveState
                                    End If
                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If

                                ' Once the version is stored, the local file is saved again so the
                                ' presentation is clean and the recovery copy matches it.
                                DocumentVersionData(nExistingDocTrackRef)
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                oPresentation.Save()
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                                Try
                                    System.IO.File.Copy(sFileName, sAutoSavePath, True)
                                Catch
                                End Try

                            Else

                                ' The prompt defaults to No. Yes renames the local file to the
                                ' unversioned name via SaveAs and points EvlavelFileLocation at
                                ' it, so the overwrite below replaces the current version.
                                If String.IsNullOrEmpty(sExistingDocFileName) = False Then
                                    ' An equal name means the local file already is the current
                                    ' version. The timestamp check in the ElseIf then runs instead
                                    ' of the prompt.
                                    If sExistingDocFileName <> sTempFileName Then
                                        If MsgBox("You have made changes to an earlier version of this document" & vbNewLine &
                                                  vbNewLine & "If you save these changes now your updates will be applied to the current version of this document" & vbNewLine &
                                                  vbNewLine & "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Evlavel"" button" & vbNewLine &
                                                  vbNewLine & "Proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Save to current version?") = MsgBoxResult.No Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded = True Then
                                                oPresentation.Saved = oSaveState
                                            End If
                                            Try
                                                If System.IO.File.Exists(sAutoSavePath) = True Then
                                                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                        System.IO.File.Delete(sAutoSavePath)
                                                    End If
                                                End If
                                            Catch
                                            End Try
                                            Return False
                                        Else
                                            ' Yes continues. CheckConnection is raised, and the
                                            ' rename happens before the last-updater check and the
                                            ' overwrite.
                                            RaiseEvent CheckConnection()
                                            ' The new name is the unversioned form of the current
                                            ' local name, in the same folder. From here on,
                                            ' oPresentation and its FullName point at that file.
                                            oPresentation.SaveAs(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oPresentation.FullName), GetUnversionedFilename(oPresentation.FullName)))
                                            Try
                                                ' A fresh CustomDocumentProperties reference is
                                                ' taken because the one used earlier has already
                                                ' been released.
                                                oDocProperties = oPresentation.CustomDocumentProperties
                                                oDocProperty = oDocProperties("EvlavelFileLocation")
                                                ' Only the file-name part of EvlavelFileLocation
                                                ' changes, and its directory is kept. A failure here
                                                ' is absorbed and the property keeps its old value.
                                                oDocProperty.Value = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CStr(oDocProperty.Value)), GetUnversionedFilename(oPresentation.FullName))
                                            Catch ex As Exception

                                            Finally
                                                If oDocProperty IsNot Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                                                End If
                                                oDocProperty = Nothing
                                                If oDocProperties IsNot Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperties)
                                                End If
                                                oDocProperties = Nothing
                                            End Try
                                        End If
                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nExistingDocTrackRef) Then
                                        Try
                                            ' A stored file written after the recorded date means
                                            ' it changed since that date was set. For example,
                                            ' recorded 10:00 and stored 10:05 leads to the
                                            ' last-updater test. Stored 09:55 lets the save go on.
                                            If NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sExistingDocLocation) > moTrackReferenceLastWriteTimeList(nExistingDocTrackRef).LastWriteDate Then
                                                Dim sUpdater As String = String.Empty
                                                Dim sUpdaterName As String = String.Empty
                                                Try
                                                    ' If LastUpdater throws, sUpdater stays empty. This
                                                    ' check then does not block, and the save continues
                                                    ' to the last-updater check below.
                                                    LastUpdater(nExistingDocTrackRef, sUpdater, sUpdaterName)
                                                Catch
                                                End Try
                                                If String.IsNullOrEmpty(sUpdater) = False Then
                                                    ' An empty handler name counts as a different user,
                                                    ' so a known updater blocks the save whenever no
                                                    ' handler is logged on.
                                                    If String.IsNullOrEmpty(LogonHandler.sHandler) = True Or LogonHandler.sHandler <> sUpdater Then
                                                        LastOpenedMessage(nExistingDocTrackRef, sUpdaterName)
                                                        ' This refusal leaves the presentation marked
                                                        ' unsaved instead of restoring the captured state.
                                                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                                        Try
                                                            If System.IO.File.Exists(sAutoSavePath) = True Then
                                                                If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                                    System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                                    System.IO.File.Delete(sAutoSavePath)
                                                                End If
                                                            End If
                                                        Catch
                                                        End Try
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If

                                ' This check runs even when the timestamps agree. Any last updater
                                ' other than this handler blocks the overwrite.
                                Dim sLastUpdater As String = String.Empty
                                Dim sLastUpdaterName As String = String.Empty
                                ' This LastUpdater call has no Try of its own, so an exception
                                ' here goes to the main Catch and becomes oSaveError.
                                LastUpdater(nExistingDocTrackRef, sLastUpdater, sLastUpdaterName)
                                ' An empty last updater does not block the overwrite.
                                If String.IsNullOrEmpty(sLastUpdater) = False Then
                                    If sLastUpdater <> LogonHandler.sHandler Then
                                        LastOpenedMessage(nExistingDocTrackRef, sLastUpdaterName)
                                        If bSavedStateRecorded = True Then
                                            oPresentation.Saved = oSaveState
                                        End If
                                        Try
                                            If System.IO.File.Exists(sAutoSavePath) = True Then
                                                If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                    System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                    System.IO.File.Delete(sAutoSavePath)
                                                End If
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                End If

                                ' This overwrites the stored document. SetUpdated records the
                                ' write time read back, and that time becomes the baseline for the
                                ' next save's timestamp check against
                                ' moTrackReferenceLastWriteTimeList.
                                If bForceSaveToEvlavel = True Then
                                    ' The forced overwrite copies from the presentation's full
                                    ' name, and the normal path copies from sFileName. Both write
                                    ' to the rebuilt stored location. An exception from the copy
                                    ' goes to the main Catch.
                                    NetworkSecurity.FileCopy(sFilePathToUse, sExistingDocLocation, True)
                                Else
                                    NetworkSecurity.FileCopy(sFileName, sExistingDocLocation, True)
                                End If

                                SetUpdated(nExistingDocTrackRef, NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sExistingDocLocation))

                            End If
                        Else
                            ' The choice between a new version and an overwrite follows the same
                            ' rule as the branch above. A new version is saved when the site
                            ' always requires one or a comment was given.
                            If NetworkSecurity.AlwaysSaveNewVersion = True Or
                                String.IsNullOrEmpty(sNewVersionComment) = False Then
                                ' When CheckVersions refuses, this branch also leaves the
                                ' presentation marked unsaved and moves the recovery copy to
                                ' backup before returning.
                                If CheckVersions(nExistingDocTrackRef) = False Then
                                    oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse

                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If


                                ' Without a stored location, the local path is used as the
                                ' location.
                                If String.IsNullOrEmpty(sExistingDocLocation) = True Then
                                    sExistingDocLocation = sFileName
                                End If
                                ' A False result here stops the save with message (11). That code
                                ' also appears in this branch's default version comment.
                                If Not UpdateDocFields(True) Then
                                    MsgBox("Document could not be saved at this time (11)." & vbNewLine &
                                           "Please try again." & vbNewLine & vbNewLine &
                                           "If this issue persists, save the document to your local machine " &
                                           "and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded = True Then
                                        oPresentation.Saved = oSaveState
                                    End If
                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If

                                Dim bSaveWasSuccessful As Boolean = False
                                If String.IsNullOrEmpty(sNewVersionComment) Then
                                    sNewVersionComment = "Document modified by " & LogonHandler.sHandler & " (11)"
                                End If
                                ' This FileSaveNewVersion overload reports its outcome through
                                ' bSaveWasSuccessful and oNewVersionException. The exception is
                                ' read only when the save did not succeed.
                                Dim oNewVersionException As Exception = Nothing
                                If bForceSaveToEvlavel = True Then
                                    NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sExistingDocLocation, sFilePathToUse, True, LogonHandler.sHandler, sNewVersionComment, bSaveWasSuccessful, oNewVersionException)
                                Else
                                    Try
                                        ' The same fallback applies as in the other branch. A
                                        ' missing stored location is replaced by the stored folder
                                        ' plus the local file name when that file exists.
                                        If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, sExistingDocLocation) = False Then
                                            If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))) = True Then
                                                sExistingDocLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))
                                            End If
                                        End If
                                    Catch ex3 As Exception

                                    End Try
                                    NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sExistingDocLocation, sFileName, True, LogonHandler.sHandler, sNewVersionComment, bSaveWasSuccessful, oNewVersionException)
                                End If
                                If bSaveWasSuccessful = False Then
                                    Dim sFilePathWithSafeName As String = String.Empty
                                    Try
                                        ' The same safer-name rule applies as in the other branch.
                                        ' Only the name before the extension changes, so
                                        ' \\S\Cases\A.pptx keeps its folder and .pptx.
                                        sFilePathWithSafeName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), MakeFilePathEvenSafer(System.IO.Path.GetFileNameWithoutExtension(sExistingDocLocation)) & System.IO.Path.GetExtension(sExistingDocLocation))
                                        If sFilePathWithSafeName <> sExistingDocLocation Then
                                            If bForceSaveToEvlavel = True Then
                                                NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sFilePathWithSafeName, sFilePathToUse, True, LogonHandler.sHandler, sNewVersionComment, bSaveWasSuccessful, oNewVersionException)
                                            Else
                                                Try
                                                    If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, sExistingDocLocation) = False Then
                                                        If NetworkSecurity.FileExists(nExistingDocTrackRef, 0, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))) = True Then
                                                            sExistingDocLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), System.IO.Path.GetFileName(sFileName))
                                                        End If
                                                    End If
                                                Catch ex3 As Exception

                                                End Try
                                                NetworkSecurity.FileSaveNewVersion(nExistingDocTrackRef, sFilePathWithSafeName, sFileName, True, LogonHandler.sHandler, sNewVersionComment, bSaveWasSuccessful, oNewVersionException)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If
                                If bSaveWasSuccessful = False Then
                                    Dim sErrorDetails As String
                                    Try
                                        ' CheckConnection is raised twice on this path, once
                                        ' before the message is built and once after it is shown.
                                        RaiseEvent CheckConnection()
                                    Catch
                                    End Try
                                    ' The details are the exception's message followed by its
                                    ' inner exception's message, with a blank line between them.
                                    ' An outer text and an inner text become two paragraphs.
                                    sErrorDetails = oNewVersionException.Message
                                    If oNewVersionException.InnerException IsNot Nothing Then
                                        sErrorDetails &= vbNewLine & vbNewLine & oNewVersionException.InnerException.Message
                                    End If
                                    ' The full error text is put on the clipboard so the user can
                                    ' pass it on.
                                    System.Windows.Clipboard.SetText(sErrorDetails)
                                    ' The final message has four parts: a fixed heading, the error
                                    ' details, the clipboard notice and the advice. Each part is
                                    ' separated by a blank line.
                                    sErrorDetails = "Document could not be saved at this time" & vbNewLine &
                                                    "Please try again" & vbNewLine & vbNewLine & sErrorDetails
                                    sErrorDetails = sErrorDetails & vbNewLine & vbNewLine &
                                                    "Message was copied to your Clipboard"
                                    sErrorDetails = sErrorDetails & vbNewLine & vbNewLine &
                                                    "If this issue persists, save the document to your local machine " &
                                                    "and check your connections to your network and/or the Internet"
                                    MsgBox(sErrorDetails, MsgBoxStyle.Exclamation, "Error Details")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded = True Then
                                        oPresentation.Saved = oSaveState
                                    End If
                                    Try
                                        If System.IO.File.Exists(sAutoSavePath) = True Then
                                            If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                System.IO.File.Delete(sAutoSavePath)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If

                                DocumentVersionData(nExistingDocTrackRef)
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                                oPresentation.Save()
                                oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
                                Try
                                    System.IO.File.Copy(sFileName, sAutoSavePath, True)
                                Catch
                                End Try
                            Else

                                If String.IsNullOrEmpty(sExistingDocFileName) = False Then
                                    ' The safer form of the name is compared too, so a name
                                    ' changed only by MakeFilePathEvenSafer does not count as an
                                    ' earlier version.
                                    If sExistingDocFileName <> sTempFileName And
                                        MakeFilePathEvenSafer(sExistingDocFileName) <> sTempFileName Then
                                        ' And is not short-circuited, so MakeFilePathEvenSafer is
                                        ' called even when the first comparison is already False.
                                        If MsgBox("You have made changes to an earlier version of this document" & vbNewLine &
                                                  vbNewLine & "If you save these changes now your updates will be applied to the current version of this document" & vbNewLine &
                                                  vbNewLine & "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Evlavel"" button" & vbNewLine &
                                                  vbNewLine & "Proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Save to current version?") = MsgBoxResult.No Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded = True Then
                                                oPresentation.Saved = oSaveState
                                            End If
                                            Try
                                                If System.IO.File.Exists(sAutoSavePath) = True Then
                                                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                        System.IO.File.Delete(sAutoSavePath)
                                                    End If
                                                End If
                                            Catch
                                            End Try
                                            Return False
                                        Else
                                            RaiseEvent CheckConnection()
                                            oPresentation.SaveAs(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oPresentation.FullName), GetUnversionedFilename(oPresentation.FullName)))
                                            Try
                                                ' These are the same steps as in the folder-security
                                                ' branch. A fresh collection reference is taken, the
                                                ' directory is kept, and the file name is replaced
                                                ' by the unversioned one.
                                                oDocProperties = oPresentation.CustomDocumentProperties
                                                oDocProperty = oDocProperties("EvlavelFileLocation")
                                                oDocProperty.Value = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CStr(oDocProperty.Value)), GetUnversionedFilename(oPresentation.FullName))
                                            Catch ex As Exception

                                            Finally
                                                If oDocProperty IsNot Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperty)
                                                End If
                                                oDocProperty = Nothing
                                                If oDocProperties IsNot Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProperties)
                                                End If
                                                oDocProperties = Nothing
                                            End Try
                                        End If
                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nExistingDocTrackRef) Then
                                        Try
                                            If NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sExistingDocLocation) > moTrackReferenceLastWriteTimeList(nExistingDocTrackRef).LastWriteDate Then
                                                Dim sUpdater As String = String.Empty
                                                Dim sUpdaterName As String = String.Empty
                                                Try
                                                    LastUpdater(nExistingDocTrackRef, sUpdater, sUpdaterName)
                                                Catch ex As Exception

                                                End Try
                                                If String.IsNullOrEmpty(sUpdater) = False Then
                                                    If String.IsNullOrEmpty(LogonHandler.sHandler) = True Or LogonHandler.sHandler <> sUpdater Then
                                                        LastOpenedMessage(nExistingDocTrackRef, sUpdaterName)
                                                        oPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse

                                                        Try
                                                            If System.IO.File.Exists(sAutoSavePath) = True Then
                                                                If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                                    System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                                    System.IO.File.Delete(sAutoSavePath)
                                                                End If
                                                            End If
                                                        Catch
                                                        End Try

                                                        Return False
                                                    End If
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If

                                Dim bFileCopied As Boolean = False
                                Dim oCopyException As Exception = Nothing
                                Dim sLastUpdater As String = String.Empty
                                Dim sLastUpdaterName As String = String.Empty
                                ' As in the other branch, this call has no local Try. A failure
                                ' here ends in the main Catch and is shown as the save error.
                                LastUpdater(nExistingDocTrackRef, sLastUpdater, sLastUpdaterName)
                                If String.IsNullOrEmpty(sLastUpdater) = False Then
                                    If sLastUpdater <> LogonHandler.sHandler Then
                                        LastOpenedMessage(nExistingDocTrackRef, sLastUpdaterName)
                                        If bSavedStateRecorded = True Then
                                            oPresentation.Saved = oSaveState
                                        End If
                                        Try
                                            If System.IO.File.Exists(sAutoSavePath) = True Then
                                                If String.IsNullOrEmpty(sNamedSavePath) = False Then
                                                    System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                                                    System.IO.File.Delete(sAutoSavePath)
                                                End If
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                End If

                                If bForceSaveToEvlavel = True Then
                                    NetworkSecurity.FileCopy(sFilePathToUse, nExistingDocTrackRef, 0, bFileCopied, oCopyException)
                                Else
                                    NetworkSecurity.FileCopy(sFileName, nExistingDocTrackRef, 0, bFileCopied, oCopyException)
                                End If

                                ' FileCopy reports failure through oCopyException rather than
                                ' throwing. The message after the main Try shows it.
                                If oCopyException IsNot Nothing Then
                                    oSaveError = oCopyException
                                Else
                                    ' dtLastFileWriteDate is set on both branches below before
                                    ' SetUpdated reads it.
                                    Dim dtLastFileWriteDate As Date
                                    ' Date.MinValue is taken to mean no write time was found under
                                    ' that name. The safer file name is tried before the time is
                                    ' recorded.
                                    If NetworkSecurity.UseAzureBlobStorage = True Then
                                        ' With blob storage, the last argument is True and no
                                        ' safer-name fallback is tried.
                                        dtLastFileWriteDate = NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sExistingDocLocation, True)
                                    Else
                                        ' The last argument is False here, in contrast to the
                                        ' blob-storage call above.
                                        dtLastFileWriteDate = NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sExistingDocLocation, False)
                                        If dtLastFileWriteDate = Date.MinValue Then
                                            Dim sSafeFilePath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sExistingDocLocation), MakeFilePathEvenSafer(System.IO.Path.GetFileNameWithoutExtension(sExistingDocLocation)) & System.IO.Path.GetExtension(sExistingDocLocation))
                                            If sSafeFilePath <> sExistingDocLocation Then
                                                dtLastFileWriteDate = NetworkSecurity.FileGetLastWriteTime(nExistingDocTrackRef, 0, sSafeFilePath, False)
                                            End If
                                        End If
                                    End If
                                    ' SetUpdated stores this time as the new baseline. If neither
                                    ' name returned a time, the value passed is Date.MinValue.
                                    SetUpdated(nExistingDocTrackRef, dtLastFileWriteDate)
                                    SetDocumentText(nExistingDocTrackRef, sText)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any exception inside the Evlavel steps is held here and shown after folder
                ' access is revoked.
                oSaveError = ex
            Finally
                Try
                    ' Revocation uses sFileName, the same path access was granted on. For an SCWP
                    ' file that is the temp copy.
                    NetworkSecurity.FileRevokeFolderAccess(sFileName)
                Catch
                End Try
            End Try

        Else
            ' The file is not present at its location, so nothing is sent to Evlavel.
            MsgBox("The system was unable to find the document at its location.", MsgBoxStyle.Information, "Cannot save this document")
            RaiseEvent CheckConnection()
            If bSavedStateRecorded = True Then
                oPresentation.Saved = oSaveState
            End If
            Try
                If System.IO.File.Exists(sAutoSavePath) = True Then
                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                        System.IO.File.Delete(sAutoSavePath)
                    End If
                End If
            Catch
            End Try
            Return False
        End If

        ' Both outcomes move the recovery copy to the timestamped backup. Only an error restores
        ' the Saved flag and returns False.
        If oSaveError IsNot Nothing Then
            ' Only the exception's own message is shown here. Unlike the version-error message,
            ' the inner exception is not added and nothing is put on the clipboard.
            MsgBox("An error occurred trying to save this document." & vbNewLine & vbNewLine & oSaveError.Message, MsgBoxStyle.Information, "Document was not saved")
            RaiseEvent CheckConnection()
            If bSavedStateRecorded = True Then
                oPresentation.Saved = oSaveState
            End If
            Try
                If System.IO.File.Exists(sAutoSavePath) = True Then
                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                        System.IO.File.Delete(sAutoSavePath)
                    End If
                End If
            Catch
            End Try
            Return False
        Else
            Try
                If System.IO.File.Exists(sAutoSavePath) = True Then
                    If String.IsNullOrEmpty(sNamedSavePath) = False Then
                        System.IO.File.Copy(sAutoSavePath, sNamedSavePath, True)
                        System.IO.File.Delete(sAutoSavePath)
                    End If
                End If
            Catch
            End Try
            Return True
        End If
    End Function


End Class
