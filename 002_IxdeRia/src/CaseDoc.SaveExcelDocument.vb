' Saves the active Excel workbook back to where it belongs, choosing a route from where the
' workbook lives and from the custom document properties it carries. Workbooks never saved to disk
' go to SaveToCase, and web-hosted ones are only saved in place. Precedent templates are uploaded
' to Azure blob storage together with a converted ".mirror" copy. Linked case documents pass
' read-only, checkout and last-updater checks, then are written as a new version with
' FileSaveNewVersion or as an overwrite with FileCopy. After each local save a recovery copy is
' refreshed, and on most exits it is moved to a timestamped file in the backup folder.
Option Strict Off
Imports System.IO
Imports EvlavelData.KHData
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ComponentLogon.LogonHandler
Imports System.Reflection
Imports System.Resources
Imports System.Xml
Imports KHNetDocGen
Imports KHNetworkSecurity
Imports KHAzureFunctions
Imports KHDocManager.Ookii.Dialogs
Imports Microsoft.Office.Interop


Partial Public Class CaseDoc
    ''' <summary>
    ''' Returns True when the workbook went through its chosen route. It also returns True when the
    ''' workbook was saved locally but lacks a matching site ID and a non-zero track reference, so
    ''' nothing is written to the store. nNewAzureTrackReference is passed to SaveToCase for
    ''' never-saved workbooks and becomes the track reference of a forced save. A non-empty
    ''' sNewVersionComment selects the new-version route even when AlwaysSaveNewVersion is off.
    ''' bForceSaveToKeyhouse makes the workbook's own path the copy source and lets a failed
    ''' template upload continue into the ordinary save.
    ''' </summary>
    Private Function SaveExcelDocument(ByRef nNewAzureTrackReference As Integer, sNewVersionComment As String, bForceSaveToKeyhouse As Boolean) As Boolean
        Dim sRecoveryFolder As String = String.Empty
        Dim sBackupFolder As String = String.Empty
        Dim sBackupFilename As String = String.Empty
        Dim sTimestampedBackupFilename As String = String.Empty
        ' The recovery folder sits under the user's local application data, as
        ' "<LocalAppData>\Evlavel\Recovery". It holds the working copy written after each local
        ' save, named after the workbook's file.
        sRecoveryFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        sRecoveryFolder = Path.Combine(sRecoveryFolder, "Evlavel", "Recovery")
        ' This is plain concatenation, not Path.Combine, so the backup folder is a sibling of the
        ' recovery folder, not a subfolder of it. For example "...\Evlavel\Recovery" & "Backup"
        ' gives "...\Evlavel\RecoveryBackup".
        sBackupFolder = sRecoveryFolder & "Backup"
        Try
            ' CreateDirectory failures are not tested here. The Exists check that follows decides
            ' whether the folder can be used, and any exception is swallowed by the surrounding
            ' Try, so backup setup never stops the save.
            If Not Directory.Exists(sRecoveryFolder) Then
                Directory.CreateDirectory(sRecoveryFolder)
            End If
            ' An empty folder path switches off the matching backup file name below.
            If Not Directory.Exists(sRecoveryFolder) Then
                sRecoveryFolder = String.Empty
            End If
            ' The backup folder gets the same treatment. When it cannot be made, its path is
            ' emptied and no timestamped name is built below, which turns each later move of the
            ' recovery copy into a no-op.
            If Not Directory.Exists(sBackupFolder) Then
                Directory.CreateDirectory(sBackupFolder)
            End If
            If Not Directory.Exists(sBackupFolder) Then
                sBackupFolder = String.Empty
            End If
        Catch
        End Try

        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Dim sActiveDocumentPath As String = String.Empty
        Dim sFolder As String = String.Empty
        Dim sClientDocumentText As String = String.Empty
        Dim sExistingDocFileName As String = String.Empty
        Dim sUnversionedFilename As String = String.Empty
        ' Read once. A workbook whose full path starts with this folder, compared without regard
        ' to case, is treated as opened from the store and is re-saved into a private temp folder
        ' before anything else happens.
        Dim sSCWPFolder As String = NetworkSecurity.SCWPFolder
        Dim bLocalDocIsInKeyhouse As Boolean = False
        ' Records whether bOriginalSavedState holds a real value. It is set in the SCWP branch
        ' before the SaveAs there, or just before the first Save in the save block, whichever
        ' comes first. Either way, the flag that gets restored is the one from before this
        ' method's first write.
        Dim bSavedStateRecorded As Boolean = False
        Dim bOriginalSavedState As Boolean = False

        Try
            ' With no open workbook there is nothing to save. A COM failure while asking counts
            ' the same, and both return False without a message.
            If moExcelApp.Workbooks.Count = 0 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        '''''''''''''''''''''''''''''''''
        'Get the path of the document
        '''''''''''''''''''''''''''''''''

        Try
            ' The active workbook is the one being saved. A COM error while reading it ends the
            ' save with False and no message.
            oWorkbook = moExcelApp.ActiveWorkbook
        Catch ex As Exception
            Return False
        End Try
        Try
            ' Path is empty for a workbook that has never been saved to disk. A failure reading it
            ' also leaves sFolder empty, with the same effect.
            sFolder = oWorkbook.Path
        Catch
        End Try
        ' Never-saved workbooks go through SaveToCase instead, and its result counts as success
        ' only when it equals 0. No recovery or backup file is touched on this route.
        If String.IsNullOrEmpty(sFolder) Then
            Return SaveToCase(False, nNewAzureTrackReference) = 0
        Else
            Try
                ' A failure reading FullName lands in the Catch below, which points the user to
                ' the Save To button and returns False. The two backup names have their own Try
                ' blocks, so a name that cannot be built only leaves that backup name empty.
                sActiveDocumentPath = oWorkbook.FullName
                If Not String.IsNullOrEmpty(sRecoveryFolder) Then
                    Try
                        ' The recovery copy keeps the workbook's file name inside the recovery
                        ' folder, so "C:\Work\Budget.xlsx" gives "<Recovery>\Budget.xlsx". Two
                        ' workbooks with the same file name share this recovery path.
                        sBackupFilename = Path.Combine(sRecoveryFolder, Path.GetFileName(sActiveDocumentPath))
                    Catch
                    End Try
                End If
                If Not String.IsNullOrEmpty(sBackupFolder) Then
                    Try
                        ' The name is built from the file name, a 14-digit yyyyMMddHHmmss stamp
                        ' and the original extension, giving "Budget" + stamp + ".xlsx". Two moves
                        ' of the same file within one second produce the same name, and the
                        ' overwrite flag on the later copy lets it replace the earlier one.
                        sTimestampedBackupFilename = Path.Combine(sBackupFolder, Path.GetFileNameWithoutExtension(sActiveDocumentPath) & DateTime.Now.ToString("yyyyMMddHHmmss") & Path.GetExtension(sActiveDocumentPath))
                    Catch ex As Exception

                    End Try
                End If
            Catch

                MsgBox("The system was unable to establish the document name. Please use the Save To button instead.", MsgBoxStyle.Information, "Cannot save this document")
                ' Failure exits that show a message raise CheckConnection right after it, as here.
                RaiseEvent CheckConnection()
                Return False
            End Try

            '
            'Check to see if the document in Excel is open from within Keyhouse
            '
            If sActiveDocumentPath.Length >= sSCWPFolder.Length Then
                If (sActiveDocumentPath.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower) Then
                    bLocalDocIsInKeyhouse = True
                End If
            End If
            If bLocalDocIsInKeyhouse Then
                bSavedStateRecorded = True
                ' Holds Excel's Saved flag as it was before this method saves anything. Every
                ' failure path that tests bSavedStateRecorded writes it back, so a failed save
                ' leaves the workbook's dirty state as the user had it.
                bOriginalSavedState = oWorkbook.Saved
                ' A fresh folder is made on every call, named by a GUID with its hyphens removed
                ' (32 hex digits), so repeated saves of the same workbook get separate temp
                ' copies. CreateDirectory errors are ignored here.
                Dim sTempFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "EXCEL", "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                Try
                    Directory.CreateDirectory(sTempFolder)
                Catch
                End Try
                ' The temp copy takes the name that GetUnversionedFilename returns for the open
                ' path, not the open file name itself.
                sTempFolder = Path.Combine(sTempFolder, GetUnversionedFilename(sActiveDocumentPath))
                ' After SaveAs, Excel holds the workbook at the temp path. Later Save, FullName
                ' and Checkout calls work on the temp copy, not on the file under the SCWP folder.
                oWorkbook.SaveAs(sTempFolder)
                ' From here on, sActiveDocumentPath names the temp copy. That copy is what the
                ' existence check, folder access, the new-document test and the copies into the
                ' store all use.
                sActiveDocumentPath = sTempFolder
                Try
                    ' This first recovery copy is taken straight after the SaveAs. With an empty
                    ' sBackupFilename the copy throws and is skipped.
                    System.IO.File.Copy(sActiveDocumentPath, sBackupFilename, True)
                Catch
                End Try
            End If

            Dim bIsNewDoc As Boolean = False
            ' bIsNewDoc is True only when the path starts with none of these roots (an IndexOf of
            ' 0 means the root is a prefix). The roots are the WINWORD, EXCEL and POWERPOINT Temp
            ' folders, AzurePrecedents and Temp\MoveActionTemp, each built by replacing
            ' "KHFramework" in EvlavelAppPath. A workbook counted as new has its Keyhouse custom
            ' properties deleted further down instead of read.
            If sActiveDocumentPath.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "WINWORD"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 AndAlso
                sActiveDocumentPath.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "EXCEL"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 AndAlso
                sActiveDocumentPath.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "POWERPOINT"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 AndAlso
                sActiveDocumentPath.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 AndAlso
                sActiveDocumentPath.IndexOf(Path.Combine(EvlavelAppPath, "Temp", "MoveActionTemp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                bIsNewDoc = True
            End If

            ' Filled only from the save block, either by a FileCopy that reports an exception or
            ' by any exception escaping the block. After folder access is revoked, a filled value
            ' turns the result into False and its message is shown.
            Dim oSaveException As Exception = Nothing
            If sActiveDocumentPath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Or sActiveDocumentPath.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then

                Try
                    If Not oWorkbook.Saved Then
                        oWorkbook.Save()
                    End If
                Catch
                End Try
                Try
                    ' This is how the recovery copy is moved: it is copied over the timestamped
                    ' name in the backup folder and then deleted. After a normal exit the recovery
                    ' folder no longer holds it, while a stop before this point leaves it there.
                    ' File.Exists is False for an empty recovery name, and an empty timestamped
                    ' name also stops the move.
                    If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                        System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                        System.IO.File.Delete(sBackupFilename)
                    End If
                Catch
                End Try

                Return True
            Else

                ' The store's own existence check decides. A missing file shows the "unable to
                ' find" message, restores the Saved flag, moves the recovery copy and returns
                ' False.
                If NetworkSecurity.FileExists(sActiveDocumentPath) Then
                    Try
                        ' Folder access is granted before any save into the location and revoked
                        ' in the Finally of the save block below.
                        NetworkSecurity.FileGetFolderAccess(sActiveDocumentPath)
                    Catch
                    End Try

                    ' Exceptions thrown anywhere in this block, including from Excel's Save calls,
                    ' are caught once at its end and kept as oSaveException instead of escaping
                    ' the method.
                    Try
                        If Not bSavedStateRecorded Then
                            bSavedStateRecorded = True
                            bOriginalSavedState = oWorkbook.Saved
                        End If
                        ' This saves to wherever Excel now holds the workbook, which is the temp
                        ' copy for SCWP documents. The file later sent to the store is this saved
                        ' file, so the save must come before any copy.
                        oWorkbook.Save()
                        Try
                            System.IO.File.Copy(sActiveDocumentPath, sBackupFilename, True)
                        Catch
                        End Try

                        ' These values, all read from custom document properties, pick the route.
                        ' A precedent code sends the file to the template store, and a site ID
                        ' equal to this site with a non-zero track reference sends it to the case
                        ' store. The stored file location names where it lands.
                        Dim sDocSiteID As String = String.Empty
                        Dim nDocTrackReference As Integer = 0
                        Dim sNewFileLocation As String = String.Empty
                        Dim sPrecedentCode As String = String.Empty
                        Dim sPrecedentLocation As String = String.Empty
                        Dim oCustDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                        Try
                            ' If the property collection cannot be read, oCustDocProps stays
                            ' Nothing. Each lookup below then throws and is caught, so the
                            ' workbook is handled as having none of the properties.
                            oCustDocProps = oWorkbook.CustomDocumentProperties
                        Catch
                        End Try
                        Dim oCustProp As Microsoft.Office.Core.DocumentProperty = Nothing
                        Try
                            ' With Option Strict Off the collection is indexed late-bound by name,
                            ' and a missing property throws. A throwing lookup leaves oCustProp as
                            ' it was, which is why each use ends by resetting it to Nothing.
                            oCustProp = oCustDocProps("EvlavelPrecedentCode")
                        Catch
                        End Try
                        ' A precedent code is taken only when the open path starts with the
                        ' AzurePrecedents root. The same code found in a workbook opened elsewhere
                        ' is ignored.
                        If oCustProp IsNot Nothing AndAlso Not bIsNewDoc Then
                            Try
                                If sActiveDocumentPath.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    sPrecedentCode = CStr(oCustProp.Value)
                                End If
                            Catch
                            End Try
                        End If
                        ' For a new document the property is deleted and Saved is set to False, so
                        ' Excel still reports unsaved changes and the removal is written by a
                        ' later save. Delete errors are ignored.
                        If oCustProp IsNot Nothing Then
                            If bIsNewDoc Then
                                Try
                                    oCustProp.Delete()
                                    oWorkbook.Saved = False
                                Catch
                                End Try
                            End If
                            Try
                                ' The reference is released and cleared before the next lookup. A
                                ' failed lookup does not assign, so leaving the old property here
                                ' would make the following If blocks read or delete it under the
                                ' wrong name.
                                Marshal.ReleaseComObject(oCustProp)
                            Catch
                            End Try
                            oCustProp = Nothing
                        End If
                        Try
                            ' EvlavelPrecedentLocation follows the same pattern. Its value is the
                            ' blob name used for the template upload, its delete and its ".mirror"
                            ' companion.
                            oCustProp = oCustDocProps("EvlavelPrecedentLocation")
                        Catch
                        End Try
                        If oCustProp IsNot Nothing AndAlso Not bIsNewDoc Then
                            Try
                                If sActiveDocumentPath.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    sPrecedentLocation = CStr(oCustProp.Value)
                                End If
                            Catch
                            End Try
                        End If
                        If oCustProp IsNot Nothing Then
                            If bIsNewDoc Then
                                Try
                                    oCustProp.Delete()
                                    oWorkbook.Saved = False
                                Catch
                                End Try
                            End If
                            Try
                                Marshal.ReleaseComObject(oCustProp)
                            Catch
                            End Try
                            oCustProp = Nothing
                        End If

                        ' The site, track, matter, version and file-location properties are looked
                        ' at only when no precedent code was taken. New documents have them
                        ' deleted here, and existing ones have site, track and file location read.
                        If String.IsNullOrEmpty(sPrecedentCode) Then
                            Try
                                oCustProp = oCustDocProps("EvlavelSiteID")
                            Catch
                            End Try
                            ' On existing documents a present site property is read, and on new
                            ' ones it is deleted. An absent property leaves sDocSiteID empty,
                            ' which fails the later site check unless the save is forced.
                            If oCustProp IsNot Nothing Then
                                If Not bIsNewDoc Then
                                    Try
                                        sDocSiteID = CStr(oCustProp.Value)
                                        Dim nSiteID As Integer
                                        ' A numeric KeyhouseSiteID is replaced by this site's GUID
                                        ' and written back to the property, so the site check
                                        ' further down passes for it. A non-numeric value is kept as read
                                        ' and passes only if it already equals the site GUID.
                                        If Integer.TryParse(sDocSiteID, nSiteID) Then
                                            sDocSiteID = NetworkSecurity.SiteGuid
                                            oCustProp.Value = sDocSiteID
                                        End If
                                    Catch
                                    End Try
                                Else
                                    Try
                                        oCustProp.Delete()
                                        oWorkbook.Saved = False
                                    Catch
                                    End Try
                                End If
                            End If
                            If oCustProp IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oCustProp)
                                Catch
                                End Try
                                oCustProp = Nothing
                            End If
                            Try
                                ' nDocTrackReference stays 0 when the property is missing or the
                                ' document is new, which keeps the case-store save from running
                                ' unless the save is forced.
                                oCustProp = oCustDocProps("EvlavelTrackReference")
                            Catch
                            End Try
                            If oCustProp IsNot Nothing Then
                                If Not bIsNewDoc Then
                                    Try
                                        ' If the property cannot be converted to an Integer, the
                                        ' track reference stays 0 and the Keyhouse save below is
                                        ' skipped.
                                        nDocTrackReference = CInt(oCustProp.Value)
                                    Catch
                                    End Try
                                Else
                                    Try
                                        oCustProp.Delete()
                                        oWorkbook.Saved = False
                                    Catch
                                    End Try
                                End If
                            End If
                            If oCustProp IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oCustProp)
                                Catch
                                End Try
                                oCustProp = Nothing
                            End If
                            ' Matter reference and version number are never read here. They are
                            ' looked up only on new documents, so they can be deleted.
                            If bIsNewDoc Then
                                Try
                                    oCustProp = oCustDocProps("EvlavelMatterReference")
                                Catch ex As Exception

                                End Try
                                If oCustProp IsNot Nothing Then
                                    If bIsNewDoc Then
                                        Try
                                            oCustProp.Delete()
                                            oWorkbook.Saved = False
                                        Catch
                                        End Try
                                    End If
                                    Try
                                        Marshal.ReleaseComObject(oCustProp)
                                    Catch ex As Exception

                                    End Try
                                End If
                                oCustProp = Nothing
                            End If
                            If bIsNewDoc Then
                                Try
                                    oCustProp = oCustDocProps("EvlavelVersionNumber")
                                Catch ex As Exception

                                End Try
                                If oCustProp IsNot Nothing Then
                                    If bIsNewDoc Then
                                        Try
                                            oCustProp.Delete()
                                            oWorkbook.Saved = False
                                        Catch
                                        End Try
                                    End If
                                    Try
                                        Marshal.ReleaseComObject(oCustProp)
                                    Catch ex As Exception

                                    End Try
                                End If
                                oCustProp = Nothing
                            End If
                            Try
                                oCustProp = oCustDocProps("EvlavelFileLocation")
                            Catch
                            End Try
                            ' For an existing document this block derives three names from the
                            ' stored location. sNewFileLocation is the target in the store,
                            ' sExistingDocFileName is the file name as stored, and
                            ' sUnversionedFilename is the current name to compare against.
                            If oCustProp IsNot Nothing Then
                                If Not bIsNewDoc Then
                                    Try
                                        sNewFileLocation = CStr(oCustProp.Value)
                                        Try
                                            If Not String.IsNullOrEmpty(sNewFileLocation) Then
                                                sExistingDocFileName = Path.GetFileName(sNewFileLocation)
                                            End If
                                            If Not String.IsNullOrEmpty(sExistingDocFileName) Then
                                                sUnversionedFilename = GetUnversionedFilename(sNewFileLocation)
                                                ' Only without blob storage, and only with a known
                                                ' track reference, is the current name looked up in
                                                ' the database. The FILEPATH of the first row then
                                                ' replaces sUnversionedFilename whenever its
                                                ' unversioned form differs from the one taken from
                                                ' the property.
                                                If Not NetworkSecurity.UseAzureBlobStorage Then
                                                    If nDocTrackReference <> 0 Then
                                                        Dim oResources As New ResourceManager("IxdeRia.SQL", Assembly.GetExecutingAssembly())
                                                        Dim sSQLStmt As String
                                                        Dim oDS As DataSet = Nothing
                                                        Dim oData As EvlavelData.KHData = Nothing
                                                        sSQLStmt = oResources.GetString("GetExistingCaseDoc")
                                                        ' The statement text comes from the resource
                                                        ' "GetExistingCaseDoc" in "IxdeRia.SQL".
                                                        ' "{pTrackRef}" is replaced by the integer's digits,
                                                        ' so a track reference of 1234 puts 1234 into the
                                                        ' SQL text.
                                                        sSQLStmt = sSQLStmt.Replace("{pTrackRef}", nDocTrackReference.ToString)
                                                        Try
                                                            oData = GetEvlavelDataObject()
                                                            oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQLStmt)
                                                            ' An empty result makes Rows(0) throw. The Catch
                                                            ' then keeps the name taken from the property, and
                                                            ' the Finally disposes the data set and the data
                                                            ' object either way.
                                                            If sUnversionedFilename <> GetUnversionedFilename(CStr(oDS.Tables(0).Rows(0).Item("FILEPATH"))) Then
                                                                sUnversionedFilename = GetUnversionedFilename(CStr(oDS.Tables(0).Rows(0).Item("FILEPATH")))
                                                            End If
                                                        Catch
                                                        Finally
                                                            If oDS IsNot Nothing Then
                                                                Try
                                                                    oDS.Dispose()
                                                                Catch
                                                                End Try
                                                                oDS = Nothing
                                                            End If
                                                            If oData IsNot Nothing Then
                                                                Try
                                                                    oData.Dispose()
                                                                Catch
                                                                End Try
                                                                oData = Nothing
                                                            End If
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        Catch
                                        End Try
                                        If Not String.IsNullOrEmpty(sNewFileLocation) Then
                                            ' The target keeps the stored folder but takes the
                                            ' unversioned file name, so the store write goes to
                                            ' that name even when the property held a different
                                            ' one.
                                            sNewFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), GetUnversionedFilename(sNewFileLocation))
                                            ' There are two outcomes here. If the open file's
                                            ' unversioned name matches the stored one but its
                                            ' actual name differs, sExistingDocFileName takes the actual
                                            ' name, and that later triggers the "earlier version"
                                            ' prompt. If the unversioned names differ and the
                                            ' extensions differ too, for example an open .xlsm
                                            ' against a stored .xlsx, the save is refused
                                            ' outright.
                                            If Not String.IsNullOrEmpty(sActiveDocumentPath) Then
                                                If GetUnversionedFilename(sActiveDocumentPath) = sUnversionedFilename Then
                                                    If Path.GetFileName(sActiveDocumentPath) <> sUnversionedFilename Then
                                                        sExistingDocFileName = Path.GetFileName(sActiveDocumentPath)
                                                    End If
                                                Else
                                                    If Path.GetExtension(sActiveDocumentPath).ToLower <> Path.GetExtension(sUnversionedFilename).ToLower Then
                                                        If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                                        MsgBox("The current version of this workbook has a """ & Path.GetExtension(sUnversionedFilename).Replace(".", "") & """ extension" & vbCrLf & vbCrLf & "You cannot overwrite the workbook in Keyhouse" & vbCrLf & vbCrLf & "You will need to use ""Save to Keyhouse"" and pick the ""Save As"" option to save it to Keyhouse as a NEW workbook" & vbCrLf & vbCrLf & "Alternatively, you can save your workbook locally and then right-click on any file in Keyhouse and take the ""Import New Version"" option", MsgBoxStyle.Information, "Cannot proceed")
                                                        RaiseEvent CheckConnection()
                                                        ' The refusal also moves the recovery copy to the
                                                        ' backup folder before returning False.
                                                        Try
                                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                                System.IO.File.Delete(sBackupFilename)
                                                            End If
                                                        Catch
                                                        End Try
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch
                                    End Try
                                Else
                                    ' New documents have their file-location property removed,
                                    ' which leaves sNewFileLocation empty.
                                    Try
                                        oCustProp.Delete()
                                        oWorkbook.Saved = False
                                    Catch
                                    End Try
                                End If
                            End If
                            If oCustProp IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oCustProp)
                                Catch
                                End Try
                                oCustProp = Nothing
                            End If
                        End If
                        ' The collection reference is released here. The two later SaveAs branches
                        ' fetch it again before updating EvlavelFileLocation.
                        If oCustDocProps IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oCustDocProps)
                            Catch
                            End Try
                            oCustDocProps = Nothing
                        End If
                        ' The precedent route runs only when a precedent code was read and blob
                        ' storage is in use. If the upload at the end of this route does not
                        ' return OK, the save fails with an error, unless bForceSaveToKeyhouse is
                        ' set: then control falls through to the ordinary save checks below. With
                        ' a precedent code the site and track properties were never read, so those
                        ' checks are skipped unless bForceSaveToKeyhouse is set.
                        If Not String.IsNullOrEmpty(sPrecedentCode) AndAlso NetworkSecurity.UseAzureBlobStorage Then
                            ' The workbook is saved again so that the file on disk, which the
                            ' upload reads from sActiveDocumentPath, matches it. The recovery copy
                            ' refreshed from it is also the file that the field scan below reads.
                            oWorkbook.Save()
                            Try
                                System.IO.File.Copy(sActiveDocumentPath, sBackupFilename, True)
                            Catch
                            End Try
                            Dim oResult As KHAzureFunctions.AzureResult = Nothing
                            Try
                                oResult = AzureFunctions.DocumentExistsInAzure(sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                            Catch
                            End Try
                            ' The blob is replaced in two steps: delete it if it exists, then
                            ' upload. A delete that does not return OK leaves oResult set, which
                            ' skips the upload and so the early return below. An existence check
                            ' that fails or throws is treated as "absent" and goes straight to the
                            ' upload.
                            If oResult IsNot Nothing Then
                                ' ErrorCode None from DocumentExistsInAzure means the blob is
                                ' there, so it is deleted first. Any other code is treated as
                                ' absent and cleared, so the upload goes ahead.
                                If oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                    oResult = Nothing
                                    Try
                                        oResult = AzureFunctions.DeleteAzureDocument(sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                    Catch
                                    End Try
                                    If oResult IsNot Nothing Then
                                        If oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                            oResult = Nothing
                                        End If
                                    End If
                                Else
                                    oResult = Nothing
                                End If
                            End If
                            ' When the delete fails, oResult keeps the delete result and this test
                            ' sends it to the Else, which clears it. The success test below then
                            ' fails, and control reaches the throw unless the save is forced.
                            If oResult Is Nothing Then
                                Try
                                    oResult = AzureFunctions.UploadDocumentToAzure(sActiveDocumentPath, sPrecedentLocation, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                Catch
                                End Try
                            Else
                                oResult = Nothing
                            End If
                            ' Only an upload whose ErrorCode is None finishes the precedent route.
                            ' The mirror, field relinking and the move of the recovery copy
                            ' follow, and the method returns True whatever happens to the mirror
                            ' or the relinking.
                            If oResult IsNot Nothing Then
                                If oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                    '
                                    'Save a mirror copy of the file in the Azure Storage Blob
                                    '
                                    Try
                                        ' The mirror is built beside the template, so
                                        ' "Folder\Budget.xlsm" gives "Folder\BudgetCopy.xlsx". An
                                        ' .xlsx is copied directly. Any other extension is copied
                                        ' to "BudgetCopy.xlsm", opened in the same Excel instance,
                                        ' saved as an Open XML workbook to "BudgetCopy.xlsx" and
                                        ' closed unsaved, and then the intermediate copy is
                                        ' deleted.
                                        Dim sFilePath As String = Path.GetDirectoryName(sActiveDocumentPath)
                                        Dim sTemplateExtension As String = Path.GetExtension(sActiveDocumentPath).ToLower
                                        sFilePath = Path.Combine(sFilePath, Path.GetFileNameWithoutExtension(sActiveDocumentPath)) & "Copy.xlsx"
                                        Try
                                            If sTemplateExtension = ".xlsx" Then
                                                NetworkSecurity.FileCopy(sActiveDocumentPath, sFilePath, True)
                                            Else
                                                NetworkSecurity.FileCopy(sActiveDocumentPath, sFilePath.Replace("Copy.xlsx", "Copy" & sTemplateExtension), True)
                                                Dim oXLSXwb As Microsoft.Office.Interop.Excel.Workbook = Nothing
                                                Try
                                                    ' The conversion workbook opens in the user's own
                                                    ' Excel application. It is closed without saving and
                                                    ' its COM reference released, so it does not stay
                                                    ' among the user's open workbooks.
                                                    oXLSXwb = oWorkbook.Application.Workbooks.Open(sFilePath.Replace("Copy.xlsx", "Copy" & sTemplateExtension))
                                                    oXLSXwb.SaveAs(sFilePath, FileFormat:=Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
                                                    oXLSXwb.Close(False)
                                                    Try
                                                        Marshal.ReleaseComObject(oXLSXwb)
                                                    Catch ex As Exception

                                                    End Try
                                                    oXLSXwb = Nothing
                                                    Try
                                                        File.Delete(sFilePath.Replace("Copy.xlsx", "Copy" & sTemplateExtension))
                                                    Catch ex As Exception

                                                    End Try
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        Catch
                                        End Try

                                        If File.Exists(sFilePath) Then
                                            ' The converted copy is passed to
                                            ' DocManager.ConvertDocument with an empty second
                                            ' argument. The File.Exists tests around that call
                                            ' skip the mirror step when no copy was produced.
                                            KHDocManager.DocManager.ConvertDocument(sFilePath, String.Empty)
                                        End If

                                        If File.Exists(sFilePath) Then
                                            ' An older ".mirror" file beside the template is made
                                            ' writable and deleted, and the new copy is placed as
                                            ' "<template path>.mirror". The xlsx copy is then
                                            ' removed, also after clearing its attributes, so a
                                            ' read-only flag does not block either delete.
                                            If File.Exists(sActiveDocumentPath & ".mirror") Then
                                                Try
                                                    File.SetAttributes(sActiveDocumentPath & ".mirror", FileAttributes.Normal)
                                                    File.Delete(sActiveDocumentPath & ".mirror")
                                                Catch
                                                End Try
                                            End If
                                            Try
                                                File.Copy(sFilePath, sActiveDocumentPath & ".mirror", True)
                                            Catch
                                            End Try
                                            Try
                                                File.SetAttributes(sFilePath, FileAttributes.Normal)
                                                File.Delete(sFilePath)
                                            Catch
                                            End Try
                                        End If
                                        oResult = Nothing
                                        Try
                                            ' The ".mirror" blob is replaced with the same exist,
                                            ' delete and upload steps as the template. Its result
                                            ' is not checked, so a failed mirror upload leaves the
                                            ' outcome unchanged.
                                            oResult = AzureFunctions.DocumentExistsInAzure(sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                        Catch
                                        End Try
                                        If oResult IsNot Nothing Then
                                            If oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                                oResult = Nothing
                                                Try
                                                    oResult = AzureFunctions.DeleteAzureDocument(sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                                Catch
                                                End Try
                                                If oResult IsNot Nothing Then
                                                    If oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                                        oResult = Nothing
                                                    End If
                                                End If
                                            Else
                                                oResult = Nothing
                                            End If
                                        End If
                                        If oResult Is Nothing Then
                                            Try
                                                oResult = AzureFunctions.UploadDocumentToAzure(sActiveDocumentPath & ".mirror", sPrecedentLocation & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                            Catch
                                            End Try
                                        Else
                                            oResult = Nothing
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    ' The links between the template code and its document fields
                                    ' are rebuilt in the database. The data object is disposed in
                                    ' the Finally, and any failure here is swallowed, so relinking
                                    ' does not change the True result.
                                    Dim oKHData As EvlavelData.KHData = Nothing
                                    Try
                                        If Not String.IsNullOrEmpty(sPrecedentCode) Then
                                            oKHData = GetEvlavelDataObject()
                                            Dim oParam As New OleDb.OleDbParameter("TemplateCode", OleDb.OleDbType.VarChar, 10)
                                            oParam.Value = sPrecedentCode
                                            Dim oParams() As OleDb.OleDbParameter = {oParam}

                                            ' Fields are read from the recovery copy made just
                                            ' after the precedent save above, not from the open
                                            ' workbook. Only .xlsx and .docx extensions are
                                            ' scanned. An empty recovery path gives an empty
                                            ' extension, so no fields are relinked.
                                            Dim sExtension As String = Path.GetExtension(sBackupFilename).ToLower
                                            If sExtension = ".xlsx" OrElse sExtension = ".docx" Then
                                                ' DocumentToGenerate is given the recovery copy as
                                                ' both its Document and its TempFile.
                                                ' GetDocumentFields is called with Nothing as its
                                                ' first argument to fill oDoc.Fields.
                                                Dim oDoc As New DocumentToGenerate
                                                oDoc.Document = sBackupFilename
                                                oDoc.TempFile = sBackupFilename

                                                KHNetDocumentGenerator.GetDocumentFields(Nothing, oDoc)
                                                ' Existing cross-references for the template code are
                                                ' removed once the fields are read, before being rebuilt
                                                ' from them; when they cannot be read the old links stay.
                                                ' Reversing the order would wipe the fresh links. The
                                                ' code is sent as a VarChar parameter of size 10.
                                                oKHData.ExecuteNonQuery("[dbo].[ky_NETSPRemoveSUFDocumentXRefs]", oParams, True)
                                                ' Each element under the first child of oDoc.Fields
                                                ' carries an "id" attribute, which is passed with
                                                ' the template code to ProcessDocumentField. A field
                                                ' that fails is skipped, so the rest are still
                                                ' linked.
                                                For Each oXMLNode As XmlElement In oDoc.Fields.ChildNodes.Item(0).ChildNodes
                                                    Try
                                                        Dim sFieldID As String = oXMLNode.GetAttribute("id")
                                                        ProcessDocumentField(oKHData, sPrecedentCode, sFieldID)
                                                    Catch
                                                    End Try
                                                Next
                                            End If
                                        End If
                                    Catch
                                    Finally
                                        If oKHData IsNot Nothing Then
                                            oKHData.Dispose()
                                        End If
                                        oKHData = Nothing
                                    End Try

                                    Try
                                        ' The precedent route moves the recovery copy only on
                                        ' success. A failed upload goes on to the throw or, when
                                        ' forced, to the ordinary save, whose own exits deal with
                                        ' the copy.
                                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                            System.IO.File.Delete(sBackupFilename)
                                        End If
                                    Catch
                                    End Try

                                    Return True
                                End If
                            End If
                            If Not bForceSaveToKeyhouse Then Throw New Exception("The template could not be uploaded to the template store.")
                        End If
                        ' A forced save treats the document as belonging to this site with the
                        ' caller's track reference, so the site check below passes whenever that
                        ' reference is non-zero.
                        If bForceSaveToKeyhouse Then
                            sDocSiteID = NetworkSecurity.SiteGuid
                            nDocTrackReference = nNewAzureTrackReference
                        End If
                        ' Only a document whose site ID equals this site's GUID and whose track
                        ' reference is non-zero goes through the Keyhouse save. Any other document
                        ' skips to the final cleanup and returns True after the local Save above.
                        If sDocSiteID = NetworkSecurity.SiteGuid AndAlso nDocTrackReference <> 0 Then
                            ' A file that must now be read-only stops the save with a message and
                            ' the restored Saved flag. This exit, like the three checkout refusals
                            ' below, leaves the recovery copy in the recovery folder instead of
                            ' moving it.
                            If NetworkSecurity.FileMustBeReadOnly(nDocTrackReference) Then
                                MsgBox("This file was made Read Only since you opened it" & vbCrLf & vbCrLf & "This can happen when the Action to which this file belongs was Completed or if the " & CaseLabel & " to which this document belongs was closed while you were working on it", MsgBoxStyle.Exclamation, "Cannot save to Keyhouse")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                Return False
                            ElseIf NetworkSecurity.UseCheckoutFunctionality Then
                                Dim oCheckoutStatus As CheckoutStatus = Nothing
                                Dim sCheckoutResponse As String = String.Empty
                                Dim sLastUpdater As String = String.Empty
                                Dim sLastUpdaterName As String = String.Empty
                                Try
                                    '
                                    'Check if the file has been opened a second time
                                    '
                                    LastUpdater(nDocTrackReference, sLastUpdater, sLastUpdaterName)
                                    ' The save stops when another handler is recorded as last
                                    ' updater, or when any updater is recorded and the current
                                    ' handler is empty. Saved is set to False rather than
                                    ' restored, so Excel keeps warning about unsaved changes, and
                                    ' the recovery copy is moved before returning False.
                                    ' Exceptions from this check are ignored and the save
                                    ' continues.
                                    If Not String.IsNullOrEmpty(sLastUpdater) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdater) Then
                                        LastOpenedMessage(nDocTrackReference, sLastUpdaterName)

                                        oWorkbook.Saved = False

                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                Catch
                                End Try
                                Try
                                    ' Checkout is passed the workbook's current FullName, which
                                    ' for SCWP documents is the temp copy made above. Any exception
                                    ' message is appended to the text shown to the user.
                                    oCheckoutStatus = NetworkSecurity.Checkout(nDocTrackReference, oWorkbook.FullName, ComponentLogon.LogonHandler.sHandler)
                                Catch ex As Exception
                                    sCheckoutResponse = ex.Message
                                End Try
                                ' A Checkout that throws or returns Nothing blocks the save. When
                                ' there is an exception message, it follows the fixed text.
                                If oCheckoutStatus Is Nothing Then
                                    If String.IsNullOrEmpty(sCheckoutResponse) Then
                                        sCheckoutResponse = "Unable to check your spreadsheet's Checked Out status"
                                    Else
                                        sCheckoutResponse = "Unable to check your spreadsheet's Checked Out status" & vbCrLf & vbCrLf & "An error occurred" & vbCrLf & sCheckoutResponse

                                    End If
                                    MsgBox(sCheckoutResponse, MsgBoxStyle.Exclamation, "Cannot save to Keyhouse")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                    Return False
                                End If
                                ' The checkout must belong to the current handler. A different
                                ' sCheckedOutToHandler means the checkout now belongs to someone
                                ' else, and the user is told who and on which host.
                                If oCheckoutStatus.sCheckedOutToHandler <> ComponentLogon.LogonHandler.sHandler Then
                                    '
                                    ' The file is now checked out to another user
                                    '
                                    ' Do not save it to Keyhouse
                                    '
                                    sCheckoutResponse = "The spreadsheet was Checked Out by " & oCheckoutStatus.sCheckedOutBy & " on " & oCheckoutStatus.sCheckedOutLocalHost & " after you opened it for editing" & vbCrLf & vbCrLf & "Please save your document locally and liaise with " & oCheckoutStatus.sCheckedOutBy & " to prevent loss of work"
                                    MsgBox(sCheckoutResponse, MsgBoxStyle.Exclamation, "Cannot save to Keyhouse")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                    Return False
                                End If
                                ' sCheckedOutLocalHost must also equal CKName(). When it differs,
                                ' the user is told to save locally and reconcile the changes on
                                ' the other host.
                                If oCheckoutStatus.sCheckedOutLocalHost <> CKName() Then
                                    '
                                    ' The file is now checked out to another computer
                                    '
                                    ' Instruct the user to save the document locally
                                    '
                                    sCheckoutResponse = "You Checked Out this spreadsheet on " & oCheckoutStatus.sCheckedOutLocalHost & " after you opened it for editing here" & vbCrLf & vbCrLf & "Please save your document locally and check your changes on " & oCheckoutStatus.sCheckedOutLocalHost & " to prevent loss of work"
                                    MsgBox(sCheckoutResponse, MsgBoxStyle.Exclamation, "Cannot save to Keyhouse")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                    Return False
                                End If
                            End If
                            ' Set only for a forced save. FullName is the workbook's current file,
                            ' the temp copy for SCWP documents, and it is the source for each
                            ' forced store write below.
                            Dim sPreferredFile As String = String.Empty
                            If bForceSaveToKeyhouse Then
                                sPreferredFile = oWorkbook.FullName
                            End If
                            ' Two store layouts follow. With client document folder security, the
                            ' overwrite copies to the path in sNewFileLocation. Otherwise it is
                            ' addressed by track reference. Each layout has a new-version route
                            ' and an overwrite route.
                            If NetworkSecurity.UseClientDocumentFolderSecurity Then

                                ' The new-version route is taken when the store always keeps
                                ' versions or the caller supplied a comment. When CheckVersions
                                ' fails, this method shows no message: it forces Saved to False,
                                ' moves the recovery copy and returns False.
                                If NetworkSecurity.AlwaysSaveNewVersion Or Not String.IsNullOrEmpty(sNewVersionComment) Then
                                    If Not CheckVersions(nDocTrackReference) Then
                                        '
                                        'The file version is different to the latest file version in Keyhouse - do not save it
                                        '

                                        oWorkbook.Saved = False

                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try

                                        Return False
                                    End If

                                    ' UpdateDocFields(True) must succeed before any version is
                                    ' written. A failure is reported as (05), the Saved flag is
                                    ' restored and the recovery copy moved.
                                    If Not UpdateDocFields(True) Then
                                        MsgBox("Document could not be saved at this time (05)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf & "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Keyhouse")
                                        RaiseEvent CheckConnection()
                                        If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                    '
                                    ' Save the spreadsheet to its existing folder in a new version
                                    '
                                    Dim bNewVersion As Boolean = False
                                    ' A missing comment gets a default that names the handler. The
                                    ' suffix is "(8)" on this branch and "(9)" on the one without
                                    ' folder security.
                                    If String.IsNullOrEmpty(sNewVersionComment) Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (8)"
                                    End If
                                    If bForceSaveToKeyhouse Then
                                        NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sNewFileLocation, sPreferredFile, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                    Else
                                        Try
                                            ' When the stored target is missing in the store but a
                                            ' file with the open workbook's own name sits in the
                                            ' same folder, that file becomes the target. For an
                                            ' open "Report_2.xlsx" whose stored
                                            ' "Folder\Report.xlsx" is missing, the target becomes
                                            ' "Folder\Report_2.xlsx" if that exists.
                                            If Not NetworkSecurity.FileExists(nDocTrackReference, 0, sNewFileLocation) Then
                                                If NetworkSecurity.FileExists(nDocTrackReference, 0, Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))) Then
                                                    sNewFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))

                                                End If
                                            End If
                                        Catch
                                        End Try
                                        NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sNewFileLocation, sActiveDocumentPath, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                    End If

                                    If bNewVersion = False Then

                                        ' Runs only when the first attempt did not set
                                        ' bNewVersion. It retries under the
                                        ' MakeFilePathEvenSafer form of the file name, and only
                                        ' when that form differs from the current location.
                                        Dim sSaferFileLocation As String = String.Empty

                                        Try
                                            sSaferFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sNewFileLocation)) & Path.GetExtension(sNewFileLocation))
                                            ' The retry writes to sSaferFileLocation. The
                                            ' sNewFileLocation reassignment inside it affects only
                                            ' the later text extraction.
                                            If sSaferFileLocation <> sNewFileLocation Then
                                                If bForceSaveToKeyhouse Then
                                                    NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sSaferFileLocation, sPreferredFile, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                                Else
                                                    Try
                                                        If Not NetworkSecurity.FileExists(nDocTrackReference, 0, sNewFileLocation) Then
                                                            If NetworkSecurity.FileExists(nDocTrackReference, 0, Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))) Then
                                                                sNewFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))
                                                            End If
                                                        End If
                                                    Catch
                                                    End Try
                                                    NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sSaferFileLocation, sActiveDocumentPath, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                                End If

                                            End If
                                        Catch
                                        End Try
                                    End If
                                    If bNewVersion = False Then
                                        MsgBox("Document could not be saved at this time (06)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf & "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Keyhouse")
                                        ' bNewVersion is read as the success flag for
                                        ' FileSaveNewVersion. If it is still False after both
                                        ' attempts, the save is reported as failed (06).
                                        RaiseEvent CheckConnection()
                                        If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                    ' After a new version is written, DocumentVersionData records
                                    ' it. The workbook is saved again, so Excel clears its dirty
                                    ' flag, and the recovery copy is refreshed.
                                    DocumentVersionData(nDocTrackReference)
                                    oWorkbook.Save()
                                    Try
                                        System.IO.File.Copy(sActiveDocumentPath, sBackupFilename, True)
                                    Catch
                                    End Try

                                    ' This skips the overwrite copy and SetUpdated and goes
                                    ' straight to reading text from sNewFileLocation in the store.
                                    GoTo ExtractText

                                End If
                                ' Reached on the overwrite route. When the workbook's name differs
                                ' from the current unversioned name, the user must confirm
                                ' overwriting the current version. No is the default button, and
                                ' choosing it restores the Saved flag and moves the recovery copy.
                                If Not String.IsNullOrEmpty(sExistingDocFileName) Then
                                    If sExistingDocFileName <> sUnversionedFilename Then
                                        If MsgBox("You have made changes to an earlier version of this document" & vbCrLf & vbCrLf & "If you save these changes now your updates will be applied to the current version of this document" & vbCrLf & vbCrLf & "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Keyhouse"" button" & vbCrLf & vbCrLf & "Proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Save to current version?") = vbNo Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                            Try
                                                If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                    System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                    System.IO.File.Delete(sBackupFilename)
                                                End If
                                            Catch
                                            End Try
                                            Return False
                                        End If
                                        RaiseEvent CheckConnection()
                                        ' After Yes, the workbook is re-saved in its own folder
                                        ' under the unversioned name. EvlavelFileLocation is then
                                        ' pointed at that same name in its stored folder, so the
                                        ' workbook's name and property agree.
                                        oWorkbook.SaveAs(Path.Combine(Path.GetDirectoryName(oWorkbook.FullName), GetUnversionedFilename(oWorkbook.FullName)))
                                        Try
                                            oCustDocProps = oWorkbook.CustomDocumentProperties
                                            oCustProp = oCustDocProps("EvlavelFileLocation")
                                            oCustProp.Value = Path.Combine(Path.GetDirectoryName(CStr(oCustProp.Value)), GetUnversionedFilename(oWorkbook.FullName))
                                        Catch ex As Exception

                                        Finally
                                            If oCustProp IsNot Nothing Then
                                                Marshal.ReleaseComObject(oCustProp)
                                            End If
                                            oCustProp = Nothing
                                            If oCustDocProps IsNot Nothing Then
                                                Marshal.ReleaseComObject(oCustDocProps)
                                            End If
                                            oCustDocProps = Nothing
                                        End Try


                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nDocTrackReference) Then
                                        Try
                                            If NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sNewFileLocation) > moTrackReferenceLastWriteTimeList.Item(nDocTrackReference).LastWriteDate Then
                                                Dim sLastUpdater As String = String.Empty
                                                Dim sLastUpdaterName As String = String.Empty
                                                Try
                                                    LastUpdater(nDocTrackReference, sLastUpdater, sLastUpdaterName)
                                                Catch
                                                End Try
                                                If Not String.IsNullOrEmpty(sLastUpdater) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdater) Then
                                                    LastOpenedMessage(nDocTrackReference, sLastUpdaterName)

                                                    oWorkbook.Saved = False

                                                    Try
                                                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                            System.IO.File.Delete(sBackupFilename)
                                                        End If
                                                    Catch
                                                    End Try
                                                    Return False

                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If
                                ' With bForceSaveToKeyhouse the source is the workbook path
                                ' captured above. Otherwise it is sActiveDocumentPath, which for
                                ' SCWP documents is the temp copy made at the start.
                                If bForceSaveToKeyhouse Then
                                    NetworkSecurity.FileCopy(sPreferredFile, sNewFileLocation)
                                Else
                                    NetworkSecurity.FileCopy(sActiveDocumentPath, sNewFileLocation)
                                End If
                                ' Records the new last write time. The next save compares against
                                ' this value in its last-write-time checks, so its own write does not count as a
                                ' conflicting change.
                                SetUpdated(nDocTrackReference, NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sNewFileLocation))
' Reached by falling through after the overwrite, or by the jump from the new-version route. The
' text comes from the store copy, and longer text is cut, so 120,000 characters keep the first
' 50,000.
ExtractText:
                                Try
                                    sClientDocumentText = NetworkSecurity.FileText(sNewFileLocation)
                                Catch
                                    sClientDocumentText = String.Empty
                                End Try
                                If Not String.IsNullOrEmpty(sClientDocumentText) Then
                                    If Not String.IsNullOrEmpty(sClientDocumentText) AndAlso sClientDocumentText.Length > 50000 Then
                                        sClientDocumentText = sClientDocumentText.Substring(0, 50000)
                                    End If
                                    SetDocumentText(nDocTrackReference, sClientDocumentText)
                                End If
                            Else
                                ' This branch runs without folder security. Its new-version route
                                ' follows the one above, but an empty target location falls back
                                ' to the workbook's own path, and text is read through a CSV save
                                ' of the workbook.
                                If NetworkSecurity.AlwaysSaveNewVersion Or Not String.IsNullOrEmpty(sNewVersionComment) Then
                                    If Not CheckVersions(nDocTrackReference) Then
                                        '
                                        'The file version is different to the latest file version in Keyhouse - do not save it
                                        '

                                        oWorkbook.Saved = False

                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try

                                        Return False
                                    End If
                                    If String.IsNullOrEmpty(sNewFileLocation) Then
                                        sNewFileLocation = sActiveDocumentPath
                                    End If
                                    If Not UpdateDocFields(True) Then
                                        MsgBox("Document could not be saved at this time (07)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf & "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Keyhouse")
                                        RaiseEvent CheckConnection()
                                        If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                    Dim bNewVersion As Boolean = False
                                    If String.IsNullOrEmpty(sNewVersionComment) Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (9)"
                                    End If
                                    If bForceSaveToKeyhouse Then
                                        NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sNewFileLocation, sPreferredFile, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                    Else
                                        Try
                                            If Not NetworkSecurity.FileExists(nDocTrackReference, 0, sNewFileLocation) Then
                                                If NetworkSecurity.FileExists(nDocTrackReference, 0, Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))) Then
                                                    sNewFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))

                                                End If
                                            End If
                                        Catch
                                        End Try
                                        NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sNewFileLocation, sActiveDocumentPath, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                    End If
                                    ' This is the same retry under the MakeFilePathEvenSafer name
                                    ' as in the branch above, taken only when that name differs.
                                    If Not bNewVersion Then
                                        Dim sSaferFileLocation As String = String.Empty

                                        Try
                                            sSaferFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sNewFileLocation)) & Path.GetExtension(sNewFileLocation))
                                            If sSaferFileLocation <> sNewFileLocation Then
                                                If bForceSaveToKeyhouse Then
                                                    NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sSaferFileLocation, sPreferredFile, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                                Else
                                                    Try
                                                        If Not NetworkSecurity.FileExists(nDocTrackReference, 0, sNewFileLocation) Then
                                                            If NetworkSecurity.FileExists(nDocTrackReference, 0, Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))) Then
                                                                sNewFileLocation = Path.Combine(Path.GetDirectoryName(sNewFileLocation), Path.GetFileName(sActiveDocumentPath))

                                                            End If
                                                        End If
                                                    Catch
                                                    End Try
                                                    NetworkSecurity.FileSaveNewVersion(nDocTrackReference, sSaferFileLocation, sActiveDocumentPath, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If

                                    ' On success the steps run in the same order as above,
                                    ' followed by text extraction. A failure gives message (08),
                                    ' restores the Saved flag and moves the recovery copy.
                                    If bNewVersion Then
                                        DocumentVersionData(nDocTrackReference)
                                        oWorkbook.Save()
                                        Try
                                            System.IO.File.Copy(sActiveDocumentPath, sBackupFilename, True)
                                        Catch
                                        End Try

                                        Try
                                            Dim sSavedDocument As String = String.Empty
                                            Dim sExtractTextFilename As String = String.Empty
                                            Try
                                                sSavedDocument = oWorkbook.FullName
                                                ' Text is extracted through Excel. The workbook is
                                                ' saved as CSV in the temp folder (Excel writes only
                                                ' the active sheet) and closed without saving. It is
                                                ' then reopened from sSavedDocument, captured before
                                                ' the SaveAs, using GetPassword's password when
                                                ' there is one, and oWorkbook then refers to the
                                                ' reopened workbook.
                                                sExtractTextFilename = Path.Combine(Path.GetTempPath, "KHCSV" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".csv")
                                                ' Names made within the same second collide, so an
                                                ' existing CSV is made writable and deleted before
                                                ' the SaveAs.
                                                If File.Exists(sExtractTextFilename) Then
                                                    File.SetAttributes(sExtractTextFilename, FileAttributes.Normal)
                                                    File.Delete(sExtractTextFilename)
                                                End If
                                                oWorkbook.SaveAs(sExtractTextFilename, Microsoft.Office.Interop.Excel.XlFileFormat.xlCSV)
                                                oWorkbook.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                                                Dim sPassword As String = GetPassword(sSavedDocument)
                                                If String.IsNullOrEmpty(sPassword) Then
                                                    oWorkbook = moExcelApp.Workbooks.Open(sSavedDocument)
                                                Else
                                                    oWorkbook = moExcelApp.Workbooks.Open(sSavedDocument, , , , sPassword)
                                                End If
                                            Catch
                                                ' Any failure in the CSV round trip empties the
                                                ' name, which switches to reading the text directly
                                                ' from the stored file.
                                                sExtractTextFilename = String.Empty
                                            End Try
                                            '
                                            ' If a secondary csv was created then pick up the text from that file
                                            ' Read in the text from the csv
                                            '
                                            If Not String.IsNullOrEmpty(sExtractTextFilename) Then
                                                Try
                                                    sClientDocumentText = NetworkSecurity.FileText(sExtractTextFilename)
                                                    If File.Exists(sExtractTextFilename) Then
                                                        File.SetAttributes(sExtractTextFilename, FileAttributes.Normal)
                                                        File.Delete(sExtractTextFilename)
                                                    End If
                                                Catch
                                                End Try
                                            Else
                                                ' This fallback reads the store copy at
                                                ' sNewFileLocation. The overwrite route below falls
                                                ' back to the local sActiveDocumentPath instead.
                                                sClientDocumentText = NetworkSecurity.FileText(sNewFileLocation)
                                            End If
                                        Catch
                                            sClientDocumentText = String.Empty
                                        End Try
                                        ' Both jumps land after the save block, so the block ends
                                        ' normally. Folder access is revoked, and the method then
                                        ' moves the recovery copy and returns True.
                                        If String.IsNullOrEmpty(sClientDocumentText) Then
                                            GoTo EndOfSaveBlock
                                        End If
                                        If Not String.IsNullOrEmpty(sClientDocumentText) AndAlso sClientDocumentText.Length > 50000 Then
                                            sClientDocumentText = sClientDocumentText.Substring(0, 50000)
                                        End If
                                        SetDocumentText(nDocTrackReference, sClientDocumentText)
                                        GoTo EndOfSaveBlock
                                    Else
                                        MsgBox("Document could not be saved at this time (08)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf & "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Keyhouse")
                                        RaiseEvent CheckConnection()
                                        If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                        Try
                                            If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                System.IO.File.Delete(sBackupFilename)
                                            End If
                                        Catch
                                        End Try
                                        Return False
                                    End If
                                End If

                                ' On the overwrite route without folder security, the same
                                ' earlier-version prompt and last-write-time check as above guard
                                ' the copy.
                                If Not String.IsNullOrEmpty(sExistingDocFileName) Then
                                    If sExistingDocFileName <> sUnversionedFilename Then
                                        If MsgBox("You have made changes to an earlier version of this document" & vbCrLf & vbCrLf & "If you save these changes now your updates will be applied to the current version of this document" & vbCrLf & vbCrLf & "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Keyhouse"" button" & vbCrLf & vbCrLf & "Proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Save to current version?") = vbNo Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                            Try
                                                If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                    System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                    System.IO.File.Delete(sBackupFilename)
                                                End If
                                            Catch
                                            End Try
                                            Return False
                                        End If
                                        oWorkbook.SaveAs(Path.Combine(Path.GetDirectoryName(oWorkbook.FullName), GetUnversionedFilename(oWorkbook.FullName)))
                                        Try
                                            oCustDocProps = oWorkbook.CustomDocumentProperties
                                            oCustProp = oCustDocProps("EvlavelFileLocation")
                                            oCustProp.Value = Path.Combine(Path.GetDirectoryName(CStr(oCustProp.Value)), GetUnversionedFilename(oWorkbook.FullName))
                                        Catch ex As Exception

                                        Finally
                                            If oCustProp IsNot Nothing Then
                                                Marshal.ReleaseComObject(oCustProp)
                                            End If
                                            oCustProp = Nothing
                                            If oCustDocProps IsNot Nothing Then
                                                Marshal.ReleaseComObject(oCustDocProps)
                                            End If
                                            oCustDocProps = Nothing
                                        End Try
                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nDocTrackReference) Then
                                        Try
                                            If NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sNewFileLocation) > moTrackReferenceLastWriteTimeList.Item(nDocTrackReference).LastWriteDate Then
                                                Dim sLastUpdater As String = String.Empty
                                                Dim sLastUpdaterName As String = String.Empty
                                                Try
                                                    LastUpdater(nDocTrackReference, sLastUpdater, sLastUpdaterName)
                                                Catch
                                                End Try
                                                If Not String.IsNullOrEmpty(sLastUpdater) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdater) Then
                                                    LastOpenedMessage(nDocTrackReference, sLastUpdaterName)

                                                    oWorkbook.Saved = False

                                                    Try
                                                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                                            System.IO.File.Delete(sBackupFilename)
                                                        End If
                                                    Catch
                                                    End Try
                                                    Return False
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If

                                Dim bFileCopied As Boolean = False
                                Dim oCopyException As Exception = Nothing
                                Dim sCurrentUpdater As String = String.Empty
                                Dim sCurrentUpdaterName As String = String.Empty
                                ' Called outside any inner Try, so a failure here reaches the
                                ' block's Catch and is reported as a save error.
                                LastUpdater(nDocTrackReference, sCurrentUpdater, sCurrentUpdaterName)
                                ' Unlike the one above, this last-updater check does not depend on the
                                ' stored time. Any other handler recorded as last updater blocks
                                ' the overwrite.
                                If Not String.IsNullOrEmpty(sCurrentUpdater) AndAlso sCurrentUpdater <> ComponentLogon.LogonHandler.sHandler Then
                                    LastOpenedMessage(nDocTrackReference, sCurrentUpdaterName)
                                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                                    Try
                                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                                            System.IO.File.Delete(sBackupFilename)
                                        End If
                                    Catch
                                    End Try
                                    Return False
                                End If
                                If bForceSaveToKeyhouse Then
                                    ' The copy addresses the store by track reference, with 0
                                    ' passed after it. bFileCopied and oCopyException come back by
                                    ' reference.
                                    NetworkSecurity.FileCopy(sPreferredFile, nDocTrackReference, 0, bFileCopied, oCopyException)
                                Else
                                    NetworkSecurity.FileCopy(sActiveDocumentPath, nDocTrackReference, 0, bFileCopied, oCopyException)
                                End If
                                ' FileCopy reports failure through oCopyException instead of
                                ' throwing. A reported exception is kept in oSaveException and shown after the save block,
                                ' and text and timestamps are then left untouched.
                                If oCopyException IsNot Nothing Then
                                    oSaveException = oCopyException
                                Else
                                    Dim dLastWriteTime As DateTime
                                    ' The new last write time is read back for SetUpdated. Without
                                    ' blob storage, a DateTime.MinValue result is retried under
                                    ' the MakeFilePathEvenSafer name, and the time found there is
                                    ' used.
                                    If NetworkSecurity.UseAzureBlobStorage Then
                                        dLastWriteTime = NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sNewFileLocation, True)
                                    Else
                                        dLastWriteTime = NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sNewFileLocation, False)
                                        If dLastWriteTime = DateTime.MinValue Then
                                            Dim sSaferFileLocation As String = Path.Combine(Path.GetDirectoryName(sNewFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sNewFileLocation)) & Path.GetExtension(sNewFileLocation))
                                            If sSaferFileLocation <> sNewFileLocation Then
                                                dLastWriteTime = NetworkSecurity.FileGetLastWriteTime(nDocTrackReference, 0, sSaferFileLocation, False)
                                            End If
                                        End If
                                    End If
                                    SetUpdated(nDocTrackReference, dLastWriteTime)
                                    Try
                                        ' This is the same CSV round trip as on the new-version
                                        ' route, but its fallback reads the local file at
                                        ' sActiveDocumentPath.
                                        Dim sSavedDocument As String = String.Empty
                                        Dim sExtractTextFilename As String = String.Empty
                                        Try
                                            sSavedDocument = oWorkbook.FullName
                                            sExtractTextFilename = Path.Combine(Path.GetTempPath, "KHCSV" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".csv")
                                            If File.Exists(sExtractTextFilename) Then
                                                File.SetAttributes(sExtractTextFilename, FileAttributes.Normal)
                                                File.Delete(sExtractTextFilename)
                                            End If
                                            oWorkbook.SaveAs(sExtractTextFilename, Microsoft.Office.Interop.Excel.XlFileFormat.xlCSV)
                                            oWorkbook.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                                            Dim sPassword As String = GetPassword(sSavedDocument)
                                            If String.IsNullOrEmpty(sPassword) Then
                                                oWorkbook = moExcelApp.Workbooks.Open(sSavedDocument)
                                            Else
                                                oWorkbook = moExcelApp.Workbooks.Open(sSavedDocument, , , , sPassword)
                                            End If
                                        Catch
                                            sExtractTextFilename = String.Empty
                                        End Try
                                        If Not String.IsNullOrEmpty(sExtractTextFilename) Then
                                            Try
                                                sClientDocumentText = NetworkSecurity.FileText(sExtractTextFilename)
                                                If File.Exists(sExtractTextFilename) Then
                                                    File.SetAttributes(sExtractTextFilename, FileAttributes.Normal)
                                                    File.Delete(sExtractTextFilename)
                                                End If
                                            Catch
                                            End Try
                                        Else
                                            sClientDocumentText = NetworkSecurity.FileText(sActiveDocumentPath)
                                        End If
                                    Catch
                                        sClientDocumentText = String.Empty
                                    End Try
                                    ' The same 50,000-character cap applies. Empty text means
                                    ' SetDocumentText is not called.
                                    If Not String.IsNullOrEmpty(sClientDocumentText) Then
                                        If Not String.IsNullOrEmpty(sClientDocumentText) AndAlso sClientDocumentText.Length > 50000 Then
                                            sClientDocumentText = sClientDocumentText.Substring(0, 50000)
                                        End If
                                        SetDocumentText(nDocTrackReference, sClientDocumentText)
                                    End If
                                End If
                            End If
                        End If
' Target of the two jumps in the new-version branch.
EndOfSaveBlock:
                    Catch ex As Exception
                        ' Any exception escaping the save block is kept in oSaveException. It is reported after
                        ' folder access is revoked and it turns the result into False.
                        oSaveException = ex
                    Finally
                        Try
                            ' Revokes the access granted above, also on the paths that Return
                            ' inside the save block.
                            NetworkSecurity.FileRevokeFolderAccess(sActiveDocumentPath)
                        Catch
                        End Try
                    End Try
                Else
                    ' Reached when the store reports no file at the active path, so nothing is
                    ' written to the store.
                    MsgBox("The system was unable to find the document at its location.", MsgBoxStyle.Information, "Cannot save this document")
                    RaiseEvent CheckConnection()
                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                    Try
                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                            System.IO.File.Delete(sBackupFilename)
                        End If
                    Catch
                    End Try
                    Return False
                End If


                ' Reported after the Finally has revoked folder access. The message includes the
                ' exception text, the Saved flag is restored and the recovery copy moved.
                If Not oSaveException Is Nothing Then

                    MsgBox("An error occurred trying to save this document." & vbCrLf & vbCrLf & oSaveException.Message, MsgBoxStyle.Information, "Document was not saved")
                    RaiseEvent CheckConnection()
                    If bSavedStateRecorded Then oWorkbook.Saved = bOriginalSavedState
                    Try
                        If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                            System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                            System.IO.File.Delete(sBackupFilename)
                        End If
                    Catch
                    End Try
                    Return False
                End If
                ' This is the normal end of the case-store route, including workbooks whose site
                ' ID and track reference did not qualify for a store write. The recovery copy is
                ' moved and True returned.
                Try
                    If System.IO.File.Exists(sBackupFilename) AndAlso Not String.IsNullOrEmpty(sTimestampedBackupFilename) Then
                        System.IO.File.Copy(sBackupFilename, sTimestampedBackupFilename, True)
                        System.IO.File.Delete(sBackupFilename)
                    End If
                Catch
                End Try
                Return True
            End If
        End If

    End Function

End Class
