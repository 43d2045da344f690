' Saves the Word document active in moWordApp back to the case store, choosing a route from the
' file's location and its Evlavel custom document properties. A document never written to disk
' goes to SaveToCase, a URL name is saved in place, and a file under sSCWPFolder is first re-saved
' to a local temp folder. The properties then lead either to an Azure template upload or, after
' read-only, checkout and last-updater checks, to a new version or an overwrite keyed by the track
' reference. A local recovery copy is refreshed after each Word save and moved to a timestamped
' backup on many exits, and failure paths usually restore Word's Saved flag.
Option Explicit On

Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Text
Imports KHNetworkSecurity
Imports RalroRia
Imports KHCommonControls
Imports Microsoft.Win32

Imports System.IO.Packaging

Partial Public Class CaseDoc

#Region " Word: Save to case related "

    ''' <summary>
    ''' Saves the active Word document back to the case
    ''' </summary>
    ''' <returns>True if the document was saved and False if it was not</returns>
    ''' <remarks></remarks>
    Private Function SaveWordDocument(ByRef nNewAzureTrackReference As Integer, ByVal sNewVersionComment As String, ByVal bForceSaveToEvlavel As Boolean) As Boolean

        ' Saves the active Word document back to its case. The return is True when the document
        ' was saved or nothing more was needed, and False when the user was stopped or the save
        ' failed. For a first save, nNewAzureTrackReference is filled by SaveToCase. When
        ' bForceSaveToEvlavel is set, it is used as the track reference. A non-empty
        ' sNewVersionComment sends the save down the new-version path even when
        ' AlwaysSaveNewVersion is off.
        Dim sAutoSaveParentFolder As String = String.Empty
        Dim sAutoSaveBackupFolder As String = String.Empty
        ' sAutoSaveFileNameCurrent is the recovery copy, named like the document and overwritten
        ' after every Word save below. sAutoSaveFileNameArchive is where that copy is moved when
        ' the method finishes: the same name with a yyyyMMddHHmmss stamp before the extension.
        ' Either one stays empty when its folder could not be made, and every archive step checks
        ' the archive name before copying.
        Dim sAutoSaveFileNameCurrent As String = String.Empty
        Dim sAutoSaveFileNameArchive As String = String.Empty

        ' LocalApplicationData is per user, so the recovery folder becomes
        ' ...\AppData\Local\Evlavel\Recovery for the signed-in user. Path.Combine inserts the
        ' separators between the three parts.
        sAutoSaveParentFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        sAutoSaveParentFolder = Path.Combine(sAutoSaveParentFolder, "Evlavel", "Recovery")
        ' No separator is added, so the backup folder is a sibling of Recovery, for example
        ' ...\Evlavel\RecoveryBackup, not a subfolder of it.
        sAutoSaveBackupFolder = sAutoSaveParentFolder & "Backup"
        ' Errors from creating the folders are swallowed. Each folder is checked again after the
        ' attempt, and a folder that still does not exist leaves its variable empty, so the
        ' name-building steps below skip it. If a creation call itself throws, the checks after it
        ' are skipped and the variables keep their paths.
        Try
            If Not Directory.Exists(sAutoSaveParentFolder) Then
                Directory.CreateDirectory(sAutoSaveParentFolder)
            End If
            If Not Directory.Exists(sAutoSaveParentFolder) Then
                sAutoSaveParentFolder = String.Empty
            End If
            If Not Directory.Exists(sAutoSaveBackupFolder) Then
                Directory.CreateDirectory(sAutoSaveBackupFolder)
            End If
            If Not Directory.Exists(sAutoSaveBackupFolder) Then
                sAutoSaveBackupFolder = String.Empty
            End If
        Catch
        End Try

        ' oActiveDocument is the one Word document this call works on. Every later Save, SaveAs,
        ' property edit and restore of the Saved flag targets this held reference, even if the
        ' user switches windows while a message box is open.
        Dim oActiveDocument As Word.Document
        Dim sActiveDocumentFileName As String = String.Empty
        Dim sActiveDocumentPath As String = String.Empty
        Dim sActiveDocumentText As String = String.Empty
        Dim sSelectedInHyperVaultFilename As String = String.Empty
        Dim sSelectedInHyperVaultFilenameMatchName As String = String.Empty

        ' sSCWPFolder is read once from NetworkSecurity. A document whose full name starts with
        ' it, ignoring case, takes the temp-copy route below.
        Dim sSCWPFolder As String = NetworkSecurity.SCWPFolder
        Dim bCurrentDocSavedOK As Boolean = False

        ' bSavedStateRecorded guards bOriginalSavedState. The Saved flag is captured before this
        ' method first changes the document, and failure exits restore it only when a capture
        ' happened. On the forced route the capture is taken again after Saved is set to False, so
        ' a restore then leaves the document marked as changed.
        Dim bSavedStateRecorded As Boolean = False
        Dim bOriginalSavedState As Boolean = False

        Dim bSaveToEvlavel As Boolean

        Try
            ' With no open document there is nothing to save. This check and the next one return
            ' False without a message or CheckConnection event, and COM errors while reading Word
            ' are treated the same way.
            If moWordApp.Documents.Count = 0 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Try
            oActiveDocument = moWordApp.ActiveDocument
        Catch ex As Exception
            Return False
        End Try

        Try
            ' The text is captured before any save or property change, so SetDocumentText later
            ' stores what the user had in the document. If Range.Text cannot be read, the stored
            ' text is empty, but the save still goes ahead.
            sActiveDocumentText = oActiveDocument.Range.Text
        Catch
            sActiveDocumentText = String.Empty
        End Try

        Try
            ' Path is empty for a document that has never been written to disk, which selects the
            ' first-save route below. A read error also leaves it empty and sends the document the
            ' same way.
            sActiveDocumentPath = oActiveDocument.Path
        Catch
        End Try

        If String.IsNullOrEmpty(sActiveDocumentPath) Then
            'This is the first time we saved this file. Otherwise it would have a path to a work area on the Hypervault
            If SaveToCase(False, nNewAzureTrackReference) = 0 Then
                Return True
            Else
                Return False
            End If
        End If

        Try

            sActiveDocumentFileName = oActiveDocument.FullName
            If Not String.IsNullOrEmpty(sAutoSaveParentFolder) Then
                Try
                    ' The current recovery file keeps the document's own file name, so Letter.docx
                    ' becomes ...\Recovery\Letter.docx. If the name cannot be built, the variable
                    ' stays empty.
                    sAutoSaveFileNameCurrent = Path.Combine(sAutoSaveParentFolder, Path.GetFileName(sActiveDocumentFileName))
                Catch
                End Try
            End If
            If Not String.IsNullOrEmpty(sAutoSaveBackupFolder) Then
                Try
                    ' The archive name puts a 14-digit stamp from DateTime.Now, in yyyyMMddHHmmss
                    ' form, between the base name and the extension. Letter.docx therefore becomes
                    ' Letter, then the stamp, then .docx, inside the backup folder. Two archives
                    ' of one file within the same second share a name, and the later copy
                    ' overwrites the earlier one.
                    sAutoSaveFileNameArchive = Path.Combine(sAutoSaveBackupFolder,
                                                            Path.GetFileNameWithoutExtension(sActiveDocumentFileName) & DateTime.Now.ToString("yyyyMMddHHmmss") & Path.GetExtension(sActiveDocumentFileName))
                Catch ex As Exception
                End Try
            End If

        Catch

            ' Only reading FullName can fail inside this Try. The user is sent to the Save To
            ' button, the CheckConnection event is raised, and False is returned with the Saved
            ' flag untouched, because nothing has been changed yet.
            MsgBox("The system was unable to establish the document name. Please use the Save To button instead.", vbInformation, "Cannot save this document")
            RaiseEvent CheckConnection()
            SaveWordDocument = False
            Exit Function

        End Try

        ' The length guard keeps Substring from throwing for names shorter than sSCWPFolder. Both
        ' sides are lowercased, so with a 12-character sSCWPFolder only the first 12 characters of
        ' the full name are compared, and differences in letter case are ignored.
        If sActiveDocumentFileName.Length >= sSCWPFolder.Length Then
            If sActiveDocumentFileName.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                bSaveToEvlavel = True
            End If
        End If

        ' On this route the document is not written in place. It is saved under a new folder named
        ' by a GUID with its hyphens removed (32 characters), beneath
        ' LocalApplicationData\Evlavel\WINWORD\Temp, using the name GetUnversionedFilename gives.
        ' The Saved flag is captured first, because saving marks the document as saved.
        If bSaveToEvlavel Then

            bSavedStateRecorded = True
            bOriginalSavedState = oActiveDocument.Saved

            Dim sUserTempPath As String = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "Evlavel", "WINWORD", "Temp", Guid.NewGuid.ToString.Replace("-", "")
                    )
            Try
                ' The GUID folder is new on every call, so earlier temp copies are never
                ' overwritten. Errors while creating it are ignored at this point.
                Directory.CreateDirectory(sUserTempPath)
            Catch
            End Try

            sUserTempPath = Path.Combine(sUserTempPath, GetUnversionedFilename(sActiveDocumentFileName))

            ' After SaveAs2, Word's document is the local temp file, and sActiveDocumentFileName
            ' is switched to match. The checkout, the store writes and every recovery copy below
            ' therefore use this temp path rather than the path under sSCWPFolder.
            oActiveDocument.SaveAs2(sUserTempPath)
            sActiveDocumentFileName = sUserTempPath

            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
            Try
                File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
            Catch
            End Try

        End If

        ' bIsNotFromTemporaryFolder becomes True only when the file name starts with none of five
        ' locations derived from EvlavelAppPath. These are the WINWORD, EXCEL and POWERPOINT Temp
        ' folders (KHFramework swapped for each name), the AzurePrecedents folder, and
        ' Temp\MoveActionTemp under EvlavelAppPath itself. IndexOf returning 0 means the name
        ' begins there, ignoring case. When True, the Evlavel properties below are deleted instead
        ' of read.
        Dim bIsNotFromTemporaryFolder As Boolean = False

        'If our document is a "Pseudo" Evlavel document that is being temp-opened from outside Evlavel then dont save it
        If sActiveDocumentFileName.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "WINWORD"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
            If sActiveDocumentFileName.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "EXCEL"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                If sActiveDocumentFileName.IndexOf(Path.Combine(EvlavelAppPath.Replace("KHFramework", "POWERPOINT"), "Temp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                    If sActiveDocumentFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        If sActiveDocumentFileName.IndexOf(Path.Combine(EvlavelAppPath, "Temp", "MoveActionTemp"), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                            bIsNotFromTemporaryFolder = True
                        End If
                    End If
                End If
            End If
        End If

        ' oSaveException carries a failure out of the main save's Try. It holds either the copy
        ' exception from FileCopy or anything caught by the outer Catch, and it is reported once
        ' at the end, where Saved is also restored and the recovery copy archived.
        Dim oSaveException As Exception = Nothing

        If sActiveDocumentFileName.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Or sActiveDocumentFileName.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then

            '
            'This is for the Mining Classic Interface where a template can be stored as a URL in a Link field and that link is actually to a document in Evlavel
            '
            'It's not a Save to Evlavel (databases and files) but saving the actual LINKED to DOCUMENT to its own interface
            '
            'In that case the CaseDoc is only a vehicle to get a handle on the Document that should be saved

            Try
                If Not oActiveDocument.Saved Then
                    oActiveDocument.Save()
                End If
            Catch
            End Try

            Try
                ' This archive step is repeated on most exits. The recovery copy is copied over
                ' any file with the archive name and then deleted, so after a finished save the
                ' Recovery folder no longer holds this document. Nothing happens when the recovery
                ' copy is absent or no archive name could be built, and errors are ignored.
                If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                    File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                    File.Delete(sAutoSaveFileNameCurrent)
                End If
            Catch
            End Try

            Return True

        Else

            ' NetworkSecurity.FileExists chooses between the main save and the not-found message
            ' near the end. When it reports false, nothing in the store or in the document's
            ' properties is touched.
            If NetworkSecurity.FileExists(sActiveDocumentFileName) Then

                Try
                    ' Paired with FileRevokeFolderAccess in the Finally of the Try block that follows.
                    NetworkSecurity.FileGetFolderAccess(sActiveDocumentFileName)
                Catch
                End Try

                Try

                    ' A forced save marks the document as changed before the snapshot, so the
                    ' saves below always write it and a later restore keeps it marked as changed.
                    ' This capture replaces the one taken on the temp-copy route.
                    If bForceSaveToEvlavel Then
                        oActiveDocument.Saved = False
                        bSavedStateRecorded = True
                        bOriginalSavedState = oActiveDocument.Saved
                    End If

                    Dim bIsAutoSave As Boolean = False

                    ' These values start empty or 0 and are filled only from the document's
                    ' properties. A value left at its starting value keeps the related branch
                    ' below from running.
                    Dim sDocumentPropertySiteGuid As String = String.Empty
                    Dim nDocumentPropertyTrackReference As Integer = 0
                    Dim sDocumentPropertyFileLocation As String = String.Empty
                    Dim sDocumentPropertyPrecedentReference As String = String.Empty
                    Dim sDocumentPropertyFileLocationReference As String = String.Empty

                    Try
                        ' A window caption containing (autosaved), ignoring case, sends the save
                        ' through SaveAs to the document's own FullName instead of Save. If the
                        ' caption cannot be read, the normal Save is used.
                        If oActiveDocument.Application.ActiveWindow.Caption.IndexOf("(autosaved)", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            bIsAutoSave = True
                        End If
                    Catch ex As Exception
                    End Try

                    ' The snapshot is taken here, before the first Save, when neither the
                    ' temp-copy route nor a forced save has taken one. Most failure exits from
                    ' here on restore Saved from it.
                    If Not bSavedStateRecorded Then
                        bSavedStateRecorded = True
                        bOriginalSavedState = oActiveDocument.Saved
                    End If

                    If bIsAutoSave Then

                        ' Both save forms are followed by refreshing the recovery copy with
                        ' overwrite on, so it matches what Word has just written to
                        ' sActiveDocumentFileName.
                        oActiveDocument.SaveAs(oActiveDocument.FullName)

                        'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                        Try
                            File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                        Catch
                        End Try

                    Else

                        oActiveDocument.Save()

                        'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                        Try
                            File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                        Catch
                        End Try

                    End If

                    'Read the Document Information about its origins
                    Dim oDocumentProperties As Microsoft.Office.Core.DocumentProperties = Nothing
                    Dim oDocumentProperty As Microsoft.Office.Core.DocumentProperty

                    oDocumentProperties = Nothing
                    Try
                        ' If the property collection cannot be fetched, it stays Nothing, and
                        ' every Item lookup below throws into its empty Catch, leaving each
                        ' property Nothing. The document is then handled as if it had no Evlavel
                        ' properties.
                        oDocumentProperties = oActiveDocument.CustomDocumentProperties
                    Catch
                    End Try

                    oDocumentProperty = Nothing
                    Try
                        ' Each property below follows one pattern: look it up by name, read its
                        ' value only when bIsNotFromTemporaryFolder is False, otherwise delete it
                        ' and mark the document unsaved so a later Save writes the removal, then
                        ' release the COM object. EvlavelPrecedentCode is read only when the file
                        ' name also starts with the AzurePrecedents location. A non-empty code
                        ' selects the template route.
                        oDocumentProperty = oDocumentProperties.Item("EvlavelPrecedentCode")
                    Catch
                    End Try
                    If Not oDocumentProperty Is Nothing Then

                        If Not bIsNotFromTemporaryFolder Then
                            Try
                                If sActiveDocumentFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    sDocumentPropertyPrecedentReference = oDocumentProperty.Value
                                End If
                            Catch
                            End Try
                        End If

                    End If
                    If Not oDocumentProperty Is Nothing Then
                        If bIsNotFromTemporaryFolder Then
                            Try
                                oDocumentProperty.Delete()
                                oActiveDocument.Saved = False
                            Catch
                            End Try
                        End If
                        Try
                            ' Marshal.ReleaseComObject drops this method's hold on the Word
                            ' property object at once instead of waiting for garbage collection.
                            ' The variable is cleared so the next lookup starts from Nothing, and
                            ' a failed lookup cannot leave the previous property in place.
                            Marshal.ReleaseComObject(oDocumentProperty)
                        Catch
                        End Try
                        oDocumentProperty = Nothing
                    End If

                    oDocumentProperty = Nothing
                    Try
                        ' EvlavelPrecedentLocation follows the same read-or-delete rule. It gives
                        ' sDocumentPropertyFileLocationReference, the blob name used for the Azure
                        ' template upload and for its .mirror companion.
                        oDocumentProperty = oDocumentProperties.Item("EvlavelPrecedentLocation")
                    Catch
                    End Try
                    If Not oDocumentProperty Is Nothing Then

                        If Not bIsNotFromTemporaryFolder Then
                            Try
                                If sActiveDocumentFileName.IndexOf(EvlavelAppPath.Replace("KHFramework", "AzurePrecedents"), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    sDocumentPropertyFileLocationReference = oDocumentProperty.Value
                                End If
                            Catch
                            End Try
                        End If

                    End If
                    If Not oDocumentProperty Is Nothing Then
                        If bIsNotFromTemporaryFolder Then
                            Try
                                oDocumentProperty.Delete()
                                oActiveDocument.Saved = False
                            Catch
                            End Try
                        End If
                        Try
                            Marshal.ReleaseComObject(oDocumentProperty)
                        Catch
                        End Try
                        oDocumentProperty = Nothing
                    End If

                    ' The site, track, matter, version and file-location properties are handled
                    ' only when no precedent code was read. A template document therefore keeps
                    ' them in place, and its track reference stays 0, so it does not reach the
                    ' track-reference branch unless the save is forced.
                    If String.IsNullOrEmpty(sDocumentPropertyPrecedentReference) Then

                        oDocumentProperty = Nothing
                        Try
                            oDocumentProperty = oDocumentProperties.Item("EvlavelSiteID")
                        Catch
                        End Try
                        If Not oDocumentProperty Is Nothing Then

                            If Not bIsNotFromTemporaryFolder Then
                                Try
                                    ' Integer.TryParse decides the case. A value such as 42 parses
                                    ' and is replaced, while a GUID string does not parse and is
                                    ' kept as read.
                                    sDocumentPropertySiteGuid = oDocumentProperty.Value
                                    Dim nSiteID As Integer

                                    'Translate an old numeric SiteID into a SiteGuid
                                    If Integer.TryParse(sDocumentPropertySiteGuid, nSiteID) Then
                                        ' The old numeric value is replaced by this installation's
                                        ' SiteGuid and written back to the document. The site
                                        ' check at the "true Evlavel" step then matches.
                                        sDocumentPropertySiteGuid = NetworkSecurity.SiteGuid
                                        oDocumentProperty.Value = sDocumentPropertySiteGuid
                                    End If

                                Catch
                                End Try
                            End If

                        End If
                        ' Deletion and release are separate checks here, unlike in the precedent
                        ' blocks, but the effect is the same: delete when outside the temporary
                        ' folders, then release in every case.
                        If Not oDocumentProperty Is Nothing Then
                            If bIsNotFromTemporaryFolder Then
                                Try
                                    oDocumentProperty.Delete()
                                    oActiveDocument.Saved = False
                                Catch
                                End Try
                            End If
                        End If

                        If Not oDocumentProperty Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocumentProperty)
                            Catch
                            End Try
                            oDocumentProperty = Nothing
                        End If

                        oDocumentProperty = Nothing
                        Try
                            ' The property value is converted to Integer on assignment. A value
                            ' that cannot convert throws into the empty Catch and leaves the track
                            ' reference at 0, which later keeps the store branch from running. It
                            ' is read before EvlavelFileLocation because the current-version
                            ' lookup there needs it.
                            oDocumentProperty = oDocumentProperties.Item("EvlavelTrackReference")
                        Catch
                        End Try
                        If Not oDocumentProperty Is Nothing Then

                            If Not bIsNotFromTemporaryFolder Then
                                Try
                                    nDocumentPropertyTrackReference = oDocumentProperty.Value
                                Catch
                                End Try
                            End If

                        End If
                        If Not oDocumentProperty Is Nothing Then
                            If bIsNotFromTemporaryFolder Then
                                Try
                                    oDocumentProperty.Delete()
                                    oActiveDocument.Saved = False
                                Catch
                                End Try
                            End If
                        End If

                        If Not oDocumentProperty Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocumentProperty)
                            Catch
                            End Try
                            oDocumentProperty = Nothing
                        End If

                        ' EvlavelMatterReference and EvlavelVersionNumber are never read. They are
                        ' only removed, and only for documents outside the temporary folders, so
                        ' the repeated inner test always passes.
                        If bIsNotFromTemporaryFolder Then

                            oDocumentProperty = Nothing
                            Try
                                oDocumentProperty = oDocumentProperties.Item("EvlavelMatterReference")
                            Catch ex As Exception
                            End Try
                            If Not oDocumentProperty Is Nothing Then
                                If bIsNotFromTemporaryFolder Then
                                    Try
                                        oDocumentProperty.Delete()
                                        oActiveDocument.Saved = False
                                    Catch
                                    End Try
                                End If
                            End If

                            If Not oDocumentProperty Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oDocumentProperty)
                                Catch ex As Exception
                                End Try
                                oDocumentProperty = Nothing
                            End If

                            oDocumentProperty = Nothing
                            Try
                                oDocumentProperty = oDocumentProperties.Item("EvlavelVersionNumber")
                            Catch ex As Exception
                            End Try
                            If Not oDocumentProperty Is Nothing Then
                                If bIsNotFromTemporaryFolder Then
                                    Try
                                        oDocumentProperty.Delete()
                                        oActiveDocument.Saved = False
                                    Catch
                                    End Try
                                End If
                            End If

                            If Not oDocumentProperty Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oDocumentProperty)
                                Catch ex As Exception
                                End Try
                                oDocumentProperty = Nothing
                            End If

                        End If

                        oDocumentProperty = Nothing
                        Try
                            ' EvlavelFileLocation is the stored path of the version that was
                            ' opened. Its file name becomes sSelectedInHyperVaultFilename, and
                            ' GetUnversionedFilename of the path becomes
                            ' sSelectedInHyperVaultFilenameMatchName, the name the earlier-version
                            ' checks compare against.
                            oDocumentProperty = oDocumentProperties.Item("EvlavelFileLocation")
                        Catch
                        End Try
                        If Not oDocumentProperty Is Nothing Then

                            If Not bIsNotFromTemporaryFolder Then
                                Try
                                    sDocumentPropertyFileLocation = oDocumentProperty.Value
                                    Try
                                        If Not String.IsNullOrEmpty(sDocumentPropertyFileLocation) Then
                                            sSelectedInHyperVaultFilename = Path.GetFileName(sDocumentPropertyFileLocation)
                                        End If
                                        If Not String.IsNullOrEmpty(sSelectedInHyperVaultFilename) Then
                                            sSelectedInHyperVaultFilenameMatchName = GetUnversionedFilename(sDocumentPropertyFileLocation)

                                            'Here we are checking to see that the current version's filename reflects the actual current version
                                            If nDocumentPropertyTrackReference <> 0 Then

                                                Dim sSQL As String
                                                Dim oDS As DataSet = Nothing
                                                Dim oData As EvlavelData.KHData = Nothing

                                                Dim oResLib As New System.Resources.ResourceManager("IxdeRia.SQL",
                                                                                             System.Reflection.Assembly.GetExecutingAssembly)
                                                sSQL = oResLib.GetString("GetExistingCaseDoc")

                                                sSQL = sSQL.Replace("{pTrackRef}", nDocumentPropertyTrackReference.ToString)

                                                Try

                                                    oData = GetEvlavelDataObject()
                                                    oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)

                                                    If sSelectedInHyperVaultFilenameMatchName <> GetUnversionedFilename(oDS.Tables(0).Rows(0).Item("FILEPATH")) Then
                                                        sSelectedInHyperVaultFilenameMatchName = GetUnversionedFilename(oDS.Tables(0).Rows(0).Item("FILEPATH"))
                                                    End If

                                                Catch
                                                Finally
                                                    ' The Finally disposes the data set and the data
                                                    ' object whether or not the query worked. Each
                                                    ' disposal has its own Try, so one failure does not
                                                    ' skip the other.
                                                    If oDS IsNot Nothing Then
                                                        Try
                                                            oDS.Dispose()
                                                        Catch
                                                        End Try
                                                        oDS = Nothing
                                                    End If
                                                    If Not oData Is Nothing Then
                                                        Try
                                                            oData.Dispose()
                                                        Catch
                                                        End Try
                                                        oData = Nothing
                                                    End If
                                                End Try

                                            End If

                                        End If
                                    Catch
                                    End Try
                                    If Not String.IsNullOrEmpty(sDocumentPropertyFileLocation) Then
                                        ' The stored location is rewritten to the same folder with
                                        ' its unversioned name. This is the path every later
                                        ' version save, overwrite and write-time lookup targets.
                                        sDocumentPropertyFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), GetUnversionedFilename(sDocumentPropertyFileLocation))
                                        If Not String.IsNullOrEmpty(sActiveDocumentFileName) Then
                                            ' When the open file unversions to the current name
                                            ' but is not literally that name,
                                            ' sSelectedInHyperVaultFilename becomes the open
                                            ' file's name. The earlier-version prompt further down
                                            ' then compares that name with the match name.
                                            If GetUnversionedFilename(sActiveDocumentFileName) = sSelectedInHyperVaultFilenameMatchName Then
                                                If Path.GetFileName(sActiveDocumentFileName) <> sSelectedInHyperVaultFilenameMatchName Then
                                                    sSelectedInHyperVaultFilename = Path.GetFileName(sActiveDocumentFileName)
                                                End If
                                            Else
                                                ' At this point the open file and the current
                                                ' version differ in name. If they also differ in
                                                ' extension, compared in lower case, the save is
                                                ' refused: for example, an open .doc against a
                                                ' current .docx shows docx in the message and
                                                ' returns False. Differing names with the same
                                                ' extension continue. The Finally below still
                                                ' revokes folder access on this return.
                                                If Path.GetExtension(sActiveDocumentFileName).ToLower <> Path.GetExtension(sSelectedInHyperVaultFilenameMatchName).ToLower Then

                                                    If bSavedStateRecorded Then
                                                        oActiveDocument.Saved = bOriginalSavedState
                                                    End If

                                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                                    Try
                                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                                            File.Delete(sAutoSaveFileNameCurrent)
                                                        End If
                                                    Catch
                                                    End Try

                                                    MsgBox("The current version of this document has a """ & Path.GetExtension(sSelectedInHyperVaultFilenameMatchName).Replace(".", "") & """ extension" & vbCrLf & vbCrLf &
                                                           "You cannot overwrite the document in Evlavel" & vbCrLf & vbCrLf &
                                                           "You will need to use ""Save to Evlavel"" and pick the ""Save As"" option to save it to Evlavel as a NEW document" & vbCrLf & vbCrLf &
                                                           "Alternatively, you can save your document locally and then right-click on any file in Evlavel and take the ""Import New Version"" option",
                                                                           vbInformation, "Cannot proceed")
                                                    RaiseEvent CheckConnection()
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    End If
                                Catch
                                End Try
                            End If

                        End If
                        ' The file-location property is removed on the same rule as the other
                        ' Evlavel properties.
                        If Not oDocumentProperty Is Nothing Then
                            If bIsNotFromTemporaryFolder Then
                                Try
                                    oDocumentProperty.Delete()
                                    oActiveDocument.Saved = False
                                Catch
                                End Try
                            End If
                        End If

                        If Not oDocumentProperty Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocumentProperty)
                            Catch
                            End Try
                            oDocumentProperty = Nothing
                        End If

                    End If

                    ' The collection is released once all property work is done. The
                    ' earlier-version branches below fetch it again when they need to rename the
                    ' stored location.
                    If Not oDocumentProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(oDocumentProperties)
                        Catch
                        End Try
                        oDocumentProperties = Nothing
                    End If

                    'Again, save to the working folder on the storage server
                    Try
                        ' Each deleted property set Saved to False, so this second Save writes the
                        ' removals to the working file and refreshes the recovery copy. A document
                        ' that Word reports as saved is not saved again.
                        If Not oActiveDocument.Saved Then
                            oActiveDocument.Save()
                            Try
                                File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                            Catch
                            End Try
                        End If
                    Catch
                    End Try

                    ' The template route is taken only with a precedent code and Azure blob
                    ' storage in use. Without blob storage the code is ignored here; with the
                    ' track reference still 0, an unforced save then ends by archiving and
                    ' returning True.
                    If Not String.IsNullOrEmpty(sDocumentPropertyPrecedentReference) Then
                        If NetworkSecurity.UseAzureBlobStorage Then

                            ' The selection start is recorded before UpdateWordTags and put back
                            ' afterward as a collapsed range at the same position. A value of -1
                            ' means it could not be read, and the selection is then left as it is.
                            Dim nStartOfSelection_as_Word_Consumes_these_like_LAMINGTONS As Integer = -1

                            Try
                                If Not moWordApp Is Nothing Then
                                    nStartOfSelection_as_Word_Consumes_these_like_LAMINGTONS = moWordApp.Selection.[Start]
                                End If
                            Catch ex As Exception
                            End Try

                            UpdateWordTags(oActiveDocument)

                            Try
                                If nStartOfSelection_as_Word_Consumes_these_like_LAMINGTONS > -1 Then
                                    If Not moWordApp Is Nothing Then
                                        moWordApp.Selection.SetRange(nStartOfSelection_as_Word_Consumes_these_like_LAMINGTONS, nStartOfSelection_as_Word_Consumes_these_like_LAMINGTONS)

                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            'Again, save to the working folder on the storage server
                            oActiveDocument.Save()

                            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                            Try
                                ' The recovery copy now matches the file about to be uploaded. It
                                ' is also the file whose fields are read for the cross-reference
                                ' update further down.
                                File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                            Catch
                            End Try

                            Dim oAzureResult As KHAzureFunctions.AzureResult = Nothing
                            Try
                                ' Replace logic, used again for the .mirror blob: a lookup with
                                ' error code None means the blob exists, and it is deleted first.
                                ' The result is cleared when the blob is absent, when the delete
                                ' succeeds, or when a call throws, and the upload then runs. Only
                                ' a found blob whose delete returns an error code skips the
                                ' upload, which then counts as a failed template save.
                                oAzureResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sDocumentPropertyFileLocationReference, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                            Catch
                            End Try

                            If oAzureResult IsNot Nothing Then
                                If oAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                    'Delete the existing copy in the Templates folder
                                    oAzureResult = Nothing
                                    Try
                                        oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sDocumentPropertyFileLocationReference, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                    Catch
                                    End Try
                                    If oAzureResult IsNot Nothing Then
                                        If oAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                            oAzureResult = Nothing
                                        End If
                                    End If
                                Else
                                    oAzureResult = Nothing
                                End If
                            End If

                            If oAzureResult Is Nothing Then
                                Try
                                    oAzureResult = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sActiveDocumentFileName, sDocumentPropertyFileLocationReference, NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                Catch
                                End Try
                            Else
                                oAzureResult = Nothing
                            End If

                            ' After a successful upload, a .docx copy is made beside the working
                            ' file with Copy before the extension; C:\T\Letter.dotx gives
                            ' C:\T\LetterCopy.docx. A .docx is copied directly. Any other
                            ' extension is copied to LetterCopy with its own extension, opened in
                            ' Word, saved under the .docx name in the format Word reports for it,
                            ' closed unchanged, and the intermediate copy deleted.
                            If oAzureResult IsNot Nothing Then
                                If oAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                    Try
                                        Dim sPath As String
                                        Dim sExt As String

                                        sPath = System.IO.Path.GetDirectoryName(sActiveDocumentFileName)
                                        sExt = System.IO.Path.GetExtension(sActiveDocumentFileName).ToLower
                                        sPath = Path.Combine(sPath, Path.GetFileNameWithoutExtension(sActiveDocumentFileName)) & "Copy.docx"

                                        Try
                                            If sExt = ".docx" Then
                                                NetworkSecurity.FileCopy(sActiveDocumentFileName, sPath, True)
                                            Else
                                                NetworkSecurity.FileCopy(sActiveDocumentFileName, sPath.Replace("Copy.docx", "Copy" & sExt), True)
                                                Dim oTempD As Word.Document = Nothing
                                                Try
                                                    oTempD = oActiveDocument.Application.Documents.Open(sPath.Replace("Copy.docx", "Copy" & sExt))
                                                    Dim nFormat As Integer = Word.WdSaveFormat.wdFormatDocumentDefault
                                                    Try
                                                        nFormat = oTempD.SaveFormat
                                                    Catch
                                                        nFormat = Word.WdSaveFormat.wdFormatDocumentDefault
                                                    End Try
                                                    oTempD.SaveAs2(sPath, nFormat)
                                                    Try
                                                        oTempD.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                                                    Catch
                                                    End Try
                                                    Try
                                                        Marshal.ReleaseComObject(oTempD)
                                                    Catch ex As Exception
                                                    End Try
                                                    oTempD = Nothing
                                                    Try
                                                        File.Delete(sPath.Replace("Copy.docx", "Copy" & sExt))
                                                    Catch ex As Exception
                                                    End Try
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Catch
                                        End Try

                                        If File.Exists(sPath) Then

                                            'Convert to standard format and save to the same name in the working folder
                                            KHDocManager.DocManager.ConvertDocument(sPath, String.Empty)

                                        End If

                                        ' The converted copy becomes the working file's name plus
                                        ' .mirror, for example Letter.dotx.mirror. Any old mirror
                                        ' is made writable and deleted first, then the copy is
                                        ' removed so only the mirror remains. If no copy exists,
                                        ' the old mirror is left as it was.
                                        If File.Exists(sPath) Then

                                            'Copy "Mirror" to the true docEx file
                                            'In some circumstance it appears that the Evlavel copy of the document is getting a "READ ONLY" attribute
                                            'This is preventing it from being deleted and going into an infinite loop of not being a Mirror and never getting that way
                                            'So make sure it doesnt have that attribute before we try to wipe it out
                                            If File.Exists(sActiveDocumentFileName & ".mirror") Then
                                                Try
                                                    File.SetAttributes(sActiveDocumentFileName & ".mirror", FileAttributes.Normal)
                                                    File.Delete(sActiveDocumentFileName & ".mirror")
                                                Catch
                                                End Try
                                            End If
                                            Try
                                                File.Copy(sPath, sActiveDocumentFileName & ".mirror", True)
                                            Catch
                                            End Try

                                            'Delete the file with the new format
                                            Try
                                                'SC-838 CaseDocs: Template page file keep reading from a local folder picked from an earlier session
                                                'A file with a *.mirror version in the hypervault may carry a "Read Only" attribute
                                                'Clearing the attribute before deleting prevents the infinite loop problem
                                                File.SetAttributes(sPath, FileAttributes.Normal)
                                                File.Delete(sPath)
                                            Catch
                                            End Try

                                        End If

                                        'Now upload the Mirror version if it exists
                                        oAzureResult = Nothing
                                        ' The mirror blob goes through the same find, delete and
                                        ' upload sequence, under the precedent location plus
                                        ' .mirror. Its outcome is not checked: once the main
                                        ' template upload has worked, this branch returns True
                                        ' whatever happens to the mirror.
                                        Try
                                            oAzureResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sDocumentPropertyFileLocationReference & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                        Catch
                                        End Try
                                        If oAzureResult IsNot Nothing Then
                                            If oAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                                'Delete the existing copy in the Templates folder
                                                oAzureResult = Nothing
                                                Try
                                                    oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sDocumentPropertyFileLocationReference & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                                Catch
                                                End Try
                                                If oAzureResult IsNot Nothing Then
                                                    If oAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.None Then
                                                        oAzureResult = Nothing
                                                    End If
                                                End If
                                            Else
                                                oAzureResult = Nothing
                                            End If
                                        End If

                                        If oAzureResult Is Nothing Then
                                            Try
                                                oAzureResult = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sActiveDocumentFileName & ".mirror", sDocumentPropertyFileLocationReference & ".mirror", NetworkSecurity.AzureBlobStorageTemplatesFolder)
                                            Catch
                                            End Try
                                        Else
                                            oAzureResult = Nothing
                                        End If

                                    Catch ex As Exception
                                    End Try

                                    'Delete any existing SUF.DATs linked to the uploaded doc
                                    Dim oData As EvlavelData.KHData = Nothing
                                    ' The cross-reference refresh needs the precedent code, passed
                                    ' as a VarChar parameter of size 10 named TemplateCode. Fields
                                    ' are read from the recovery copy, so only a .xlsx or .docx
                                    ' recovery file leads to any database work. For other
                                    ' extensions the existing references are left untouched.
                                    Dim oParams(0) As OleDb.OleDbParameter
                                    Dim oParam As OleDb.OleDbParameter
                                    Try

                                        If Not String.IsNullOrEmpty(sDocumentPropertyPrecedentReference) Then

                                            oData = GetEvlavelDataObject()

                                            oParam = New OleDb.OleDbParameter("TemplateCode", OleDb.OleDbType.VarChar, 10)
                                            oParam.Value = sDocumentPropertyPrecedentReference
                                            oParams(0) = oParam

                                            Select Case Path.GetExtension(sAutoSaveFileNameCurrent).ToLower
                                                Case ".xlsx", ".docx"

                                                    Dim oDocument As New KHNetDocGen.DocumentToGenerate
                                                    Dim oField As Xml.XmlElement

                                                    oDocument.Document = sAutoSaveFileNameCurrent
                                                    oDocument.TempFile = sAutoSaveFileNameCurrent

                                                    KHNetDocGen.KHNetDocumentGenerator.GetDocumentFields(Nothing, oDocument)

                                                    ' Existing cross references for this template code are
                                                    ' cleared once the fields are read, before they are
                                                    ' re-registered below; when they cannot be read the old
                                                    ' ones stay.
                                                    oData.ExecuteNonQuery("[dbo].[ky_NETSPRemoveSUFDocumentXRefs]", oParams, True)

                                                    ' Each field element under the first child of the
                                                    ' Fields node passes its id attribute to
                                                    ' ProcessDocumentField. A field that fails is
                                                    ' skipped and the loop moves on, so one bad field
                                                    ' does not stop the rest from registering.
                                                    For Each oField In oDocument.Fields.ChildNodes.Item(0).ChildNodes
                                                        Try
                                                            Dim sFieldCode As String = oField.GetAttribute("id")
                                                            ProcessDocumentField(oData, sDocumentPropertyPrecedentReference, sFieldCode)
                                                        Catch
                                                        End Try
                                                    Next

                                            End Select

                                        End If
                                    Catch
                                    Finally
                                        ' The data object is disposed whether or not the field
                                        ' work succeeded. An exception anywhere in the refresh,
                                        ' including one from the removal procedure, is swallowed,
                                        ' and the template save still returns True below.
                                        If Not oData Is Nothing Then
                                            oData.Dispose()
                                        End If
                                        oData = Nothing
                                    End Try

                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    ' This return happens only after a successful template upload.
                                    ' Otherwise the save fails with an error, unless it is forced:
                                    ' then execution continues to the track-reference check.
                                    SaveWordDocument = True
                                    Exit Function

                                End If
                            End If
                            If Not bForceSaveToEvlavel Then Throw New Exception("The template could not be uploaded to the template store.")

                        End If

                    End If

                    'If we have NOT populated the DocInfo properties then check to see if we have a FILENAME to work with
                    If bForceSaveToEvlavel Then
                        ' A forced save ignores the site and track properties. The site becomes
                        ' this installation's SiteGuid and the track reference comes from the
                        ' caller, so the store branch runs whenever nNewAzureTrackReference is
                        ' non-zero.
                        sDocumentPropertySiteGuid = NetworkSecurity.SiteGuid
                        nDocumentPropertyTrackReference = nNewAzureTrackReference
                    End If

                    ' When the site does not match or the track reference is 0, nothing is written
                    ' to the store. Control passes through the Finally, and the end of the method
                    ' archives the recovery copy and returns True, because no exception was
                    ' recorded.
                    If sDocumentPropertySiteGuid = NetworkSecurity.SiteGuid AndAlso nDocumentPropertyTrackReference <> 0 Then
                        '
                        'In the true Evlavel
                        'We want to save a "new version" of a record in THIS Evlavel 
                        'That is, in the Evlavel system that installed this client
                        '

                        If NetworkSecurity.FileMustBeReadOnly(nDocumentPropertyTrackReference) Then
                            '
                            'The document status is Read Only so you cannot make changes or save
                            '
                            'Current scenario is that the associated Action was completed after the user opened the Word Doc for editing
                            'so any user now in the Document hasn't opened it for editing - they've opened it for information only
                            '

                            MsgBox("This file was made Read Only since you opened it" & vbCrLf & vbCrLf &
                                   "This can happen when the Action to which this file belongs was Completed or if the " & CaseLabel &
                                   " to which this document belongs was closed while you were working on it", vbExclamation, "Cannot save to Evlavel")
                            ' This refusal and the checkout refusals below restore the Saved flag
                            ' but leave the recovery copy in the Recovery folder instead of
                            ' archiving it.
                            RaiseEvent CheckConnection()
                            If bSavedStateRecorded Then
                                oActiveDocument.Saved = bOriginalSavedState
                            End If

                            Return False

                        ElseIf NetworkSecurity.UseCheckoutFunctionality Then

                            'The file is in Evlavel and we have a track reference
                            'We can Checkout the document
                            'Check to see if we can do the Checkout

                            Dim oCheckoutStatus As KHNetworkSecurity.CheckoutStatus = Nothing
                            Dim sCheckoutError As String = String.Empty

                            Dim sLastUpdaterHandler As String = String.Empty
                            Dim sLastUpdaterName As String = String.Empty

                            Try
                                ' LastUpdater fills in the handler and display name of whoever
                                ' last updated the record. If that handler is set and differs from
                                ' the signed-in handler, or no one is signed in, the user sees
                                ' LastOpenedMessage, the document is marked changed, and False is
                                ' returned. An exception here only skips this check.
                                LastUpdater(nDocumentPropertyTrackReference, sLastUpdaterHandler, sLastUpdaterName)
                                If Not String.IsNullOrEmpty(sLastUpdaterHandler) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdaterHandler) Then
                                    LastOpenedMessage(nDocumentPropertyTrackReference, sLastUpdaterName)

                                    oActiveDocument.Saved = False

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If
                            Catch
                            End Try

                            Try
                                ' Checkout is requested for the record using the active document's
                                ' FullName, which on the temp-copy route is the local temp path. A
                                ' thrown exception is kept as text for the message below instead
                                ' of ending the save at once.
                                oCheckoutStatus = NetworkSecurity.Checkout(nDocumentPropertyTrackReference, oActiveDocument.FullName, ComponentLogon.LogonHandler.sHandler)
                            Catch ex As Exception
                                sCheckoutError = ex.Message
                            End Try

                            ' No status means the checkout state is unknown, so the save stops.
                            ' The message always starts with the fixed text and adds "An error
                            ' occurred" and the exception text only when one was caught.
                            If oCheckoutStatus Is Nothing Then
                                If String.IsNullOrEmpty(sCheckoutError) Then
                                    sCheckoutError = "Unable to check your document's Checked Out status"
                                Else
                                    sCheckoutError = "Unable to check your document's Checked Out status" &
                                        vbCrLf & vbCrLf & "An error occurred" &
                                        vbCrLf & sCheckoutError
                                End If
                                MsgBox(sCheckoutError, vbExclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded Then
                                    oActiveDocument.Saved = bOriginalSavedState
                                End If
                                Return False
                            End If

                            ' The returned status must name the signed-in handler and this
                            ' machine. A different handler means someone else holds the file; the
                            ' same handler on a host that differs from CKName() means the user
                            ' holds it elsewhere. Either case shows who and where, restores Saved,
                            ' and returns False.
                            If oCheckoutStatus.sCheckedOutToHandler <> ComponentLogon.LogonHandler.sHandler Then
                                '
                                'Somehow, another user has now Checked Out this file ! 
                                'They've done this after the current user opened it for editing
                                'so any user now in the Document hasn't opened it for editing - they've opened it for information only
                                '
                                'We will not be able to Save to Evlavel OR Save As

                                sCheckoutError = "The document was Checked Out by " & oCheckoutStatus.sCheckedOutBy & " on " & oCheckoutStatus.sCheckedOutLocalHost & " after you opened it for editing" & vbCrLf & vbCrLf &
                                                 "Please save your document locally and liaise with " & oCheckoutStatus.sCheckedOutBy & " to prevent loss of work"
                                MsgBox(sCheckoutError, vbExclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded Then
                                    oActiveDocument.Saved = bOriginalSavedState
                                End If
                                Return False

                            ElseIf oCheckoutStatus.sCheckedOutLocalHost <> CKName() Then

                                sCheckoutError = "You Checked Out this document on " & oCheckoutStatus.sCheckedOutLocalHost & " after you opened it for editing here" & vbCrLf & vbCrLf &
                                                    "Please save your document locally and check your changes on " & oCheckoutStatus.sCheckedOutLocalHost & " to prevent loss of work"
                                MsgBox(sCheckoutError, vbExclamation, "Cannot save to Evlavel")
                                RaiseEvent CheckConnection()
                                If bSavedStateRecorded Then
                                    oActiveDocument.Saved = bOriginalSavedState
                                End If
                                Return False

                            End If

                            'If we've made it to here then we have a track reference and we've checked the file out successfully

                        End If

                        ' sFileName is filled only for a forced save, from the active document's
                        ' FullName, and is the source file passed to the store on the forced
                        ' calls. Unforced calls pass sActiveDocumentFileName.
                        Dim sFileName As String = String.Empty
                        If bForceSaveToEvlavel Then
                            sFileName = oActiveDocument.FullName
                        End If

                        'Look at the most recent doc in the Hypervault and not the earliest work area doc
                        If NetworkSecurity.UseClientDocumentFolderSecurity Then

                            ' The new-version route is taken when the installation always keeps
                            ' versions or the caller supplied a comment.
                            If NetworkSecurity.AlwaysSaveNewVersion Or Not String.IsNullOrEmpty(sNewVersionComment) Then

                                ' CheckVersions must pass before anything is written. On refusal
                                ' the document is marked changed and the recovery copy archived,
                                ' with no message from this method.
                                If Not CheckVersions(nDocumentPropertyTrackReference) Then
                                    'We cannot make changes as we are neither the Last Updater of this document version or we opened it Read Only
                                    oActiveDocument.Saved = False

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If

                                ' UpdateDocFields(True) runs before any version is written. If it
                                ' fails, message (01) is shown and the save stops; the number in
                                ' each message tells the failure points apart.
                                If Not UpdateDocFields(True) Then
                                    MsgBox("Document could not be saved at this time (01)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf &
                                           "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If

                                ' bNewVersion is given to FileSaveNewVersion and read afterward as
                                ' the success flag. When the caller gave no comment, a default
                                ' naming the signed-in handler is used, ending in a code for the
                                ' call that made it: 6a forced, 6b normal, and 6c and 6d for the
                                ' retries under a MakeFilePathEvenSafer name.
                                Dim bNewVersion As Boolean = False

                                Dim bDefaultNewVersionComment As Boolean = False

                                If String.IsNullOrEmpty(sNewVersionComment) Then
                                    bDefaultNewVersionComment = True
                                End If

                                If bForceSaveToEvlavel Then

                                    If bDefaultNewVersionComment Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (6a)"
                                    End If
                                    NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sDocumentPropertyFileLocation, sFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)

                                Else

                                    Try
                                        ' If the store has no file at the stored location for this
                                        ' track reference, but has one with the open file's name
                                        ' in the same folder, that name is used. For example, a
                                        ' missing folder\A.docx, while folder\B.docx exists and
                                        ' B.docx is open, moves the save to folder\B.docx.
                                        If Not NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) Then
                                            If NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))) Then
                                                sDocumentPropertyFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))
                                            End If
                                        End If
                                    Catch
                                    End Try

                                    If bDefaultNewVersionComment Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (6b)"
                                    End If
                                    NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sDocumentPropertyFileLocation, sActiveDocumentFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)

                                End If

                                ' A failed first attempt is retried once, under the location whose
                                ' base name has been passed through MakeFilePathEvenSafer. When
                                ' that leaves the name unchanged, there is no retry. Errors in the
                                ' retry are swallowed, so only bNewVersion reports the outcome.
                                If Not bNewVersion Then

                                    Dim sSaferFileLocation As String = String.Empty
                                    Try
                                        sSaferFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sDocumentPropertyFileLocation)) & Path.GetExtension(sDocumentPropertyFileLocation))
                                        If sSaferFileLocation <> sDocumentPropertyFileLocation Then
                                            If bForceSaveToEvlavel Then
                                                If bDefaultNewVersionComment Then
                                                    sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (6c)"
                                                End If
                                                NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sSaferFileLocation, sFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                            Else
                                                Try
                                                    If Not NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) Then
                                                        If NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))) Then
                                                            sDocumentPropertyFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))
                                                        End If
                                                    End If
                                                Catch
                                                End Try
                                                If bDefaultNewVersionComment Then
                                                    sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (6d)"
                                                End If
                                                NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sSaferFileLocation, sActiveDocumentFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, False, bNewVersion)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' If there is still no new version after the retry, message (02)
                                ' is shown, Saved restored, the recovery copy archived, and False
                                ' returned.
                                If Not bNewVersion Then
                                    MsgBox("Document could not be saved at this time (02)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf &
                                           "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                Else
                                    ' On success the version data for the record is refreshed, the
                                    ' document saved and the recovery copy refreshed. The text
                                    ' captured at the start is then stored against the track
                                    ' reference.
                                    DocumentVersionData(nDocumentPropertyTrackReference)
                                    oActiveDocument.Save()
                                    Try
                                        File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                                    Catch
                                    End Try
                                    SetDocumentText(nDocumentPropertyTrackReference, sActiveDocumentText)
                                End If
                            Else
                                '
                                'The default setup where we save new doc versions to the Hypervault
                                '
                                If Not String.IsNullOrEmpty(sSelectedInHyperVaultFilename) Then

                                    ' Here the opened version differs from the current one. The
                                    ' prompt defaults to No; No restores Saved, archives, and
                                    ' returns False. Yes re-saves the document in its own folder
                                    ' under its unversioned name, keeping Word's save format or
                                    ' wdFormatDocumentDefault when that cannot be read. It also
                                    ' points EvlavelFileLocation at that name, so the copy below
                                    ' writes to the current version's location.
                                    If sSelectedInHyperVaultFilename <> sSelectedInHyperVaultFilenameMatchName Then
                                        'Somehow, the doc was saved while the version that we selected to open it was NOT the current version
                                        'Ask before applying the changes to the current version

                                        If MsgBox("You have made changes to an earlier version of this document" & vbCrLf & vbCrLf &
                                                  "If you save these changes now your updates will be applied to the current version of this document" & vbCrLf & vbCrLf &
                                                  "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Evlavel"" button" & vbCrLf & vbCrLf &
                                                  "Proceed?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Save to current version?") = MsgBoxResult.No Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded Then
                                                oActiveDocument.Saved = bOriginalSavedState
                                            End If

                                            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                            Try
                                                If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                                    File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                                    File.Delete(sAutoSaveFileNameCurrent)
                                                End If
                                            Catch
                                            End Try

                                            Return False
                                        End If

                                        RaiseEvent CheckConnection()

                                        Dim nFormat As Integer = Word.WdSaveFormat.wdFormatDocumentDefault
                                        Try
                                            nFormat = oActiveDocument.SaveFormat
                                        Catch
                                            nFormat = Word.WdSaveFormat.wdFormatDocumentDefault
                                        End Try
                                        oActiveDocument.SaveAs2(Path.Combine(Path.GetDirectoryName(oActiveDocument.FullName), GetUnversionedFilename(oActiveDocument.FullName)), nFormat)

                                        Try
                                            Try
                                                oDocumentProperties = oActiveDocument.CustomDocumentProperties
                                                oDocumentProperty = oDocumentProperties.Item("EvlavelFileLocation")
                                                oDocumentProperty.Value = Path.Combine(Path.GetDirectoryName(CStr(oDocumentProperty.Value)), GetUnversionedFilename(oActiveDocument.FullName))
                                            Catch ex As Exception
                                            End Try
                                        Finally
                                            ' The Finally releases the property and collection
                                            ' fetched in the inner Try, even when the lookup or
                                            ' rename failed.
                                            If Not oDocumentProperty Is Nothing Then
                                                Marshal.ReleaseComObject(oDocumentProperty)
                                            End If
                                            oDocumentProperty = Nothing
                                            If Not oDocumentProperties Is Nothing Then
                                                Marshal.ReleaseComObject(oDocumentProperties)
                                            End If
                                            oDocumentProperties = Nothing
                                        End Try

                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nDocumentPropertyTrackReference) Then

                                        Try
                                            ' moTrackReferenceLastWriteTimeList holds a last-write
                                            ' date per track reference. If the store's file is
                                            ' newer than the recorded date and someone other than
                                            ' the signed-in handler last updated it, the save
                                            ' stops with LastOpenedMessage, the document marked
                                            ' changed, and the recovery copy archived. Any error
                                            ' in this check lets the save continue.
                                            If NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) > moTrackReferenceLastWriteTimeList.Item(nDocumentPropertyTrackReference).LastWriteDate Then

                                                Dim sLastUpdaterHandler As String = String.Empty
                                                Dim sLastUpdaterName As String = String.Empty

                                                Try
                                                    LastUpdater(nDocumentPropertyTrackReference, sLastUpdaterHandler, sLastUpdaterName)
                                                Catch
                                                End Try
                                                If Not String.IsNullOrEmpty(sLastUpdaterHandler) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdaterHandler) Then
                                                    LastOpenedMessage(nDocumentPropertyTrackReference, sLastUpdaterName)

                                                    'You can't make changes to this doc unless you open it for editing
                                                    oActiveDocument.Saved = False

                                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                                    Try
                                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                                            File.Delete(sAutoSaveFileNameCurrent)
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

                                Dim sLastUpdater As String = String.Empty
                                Dim sLastUpdaterNameCurrent As String = String.Empty

                                ' This last-updater check runs on every overwrite and is not
                                ' wrapped in a Try, so a failure here goes to the outer Catch and
                                ' the error message at the end. A different last updater stops the
                                ' save with Saved restored and the recovery copy archived.
                                LastUpdater(nDocumentPropertyTrackReference, sLastUpdater, sLastUpdaterNameCurrent)

                                If Not String.IsNullOrEmpty(sLastUpdater) AndAlso sLastUpdater <> ComponentLogon.LogonHandler.sHandler Then

                                    LastOpenedMessage(nDocumentPropertyTrackReference, sLastUpdaterNameCurrent)

                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False

                                End If

                                ' The overwrite copies the file over the current version's
                                ' location. SetUpdated then records the store's new write time for
                                ' the track reference, and SetDocumentText stores the text
                                ' captured at the start.
                                If bForceSaveToEvlavel Then
                                    NetworkSecurity.FileCopy(sFileName, sDocumentPropertyFileLocation, True)
                                Else
                                    NetworkSecurity.FileCopy(sActiveDocumentFileName, sDocumentPropertyFileLocation, True)
                                End If

                                SetUpdated(nDocumentPropertyTrackReference, NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation))
                                SetDocumentText(nDocumentPropertyTrackReference, sActiveDocumentText)

                            End If

                        Else
                            '
                            'Pre-version 5 Evlavel where all main docs were in the Work Area
                            '

                            If NetworkSecurity.AlwaysSaveNewVersion Or Not String.IsNullOrEmpty(sNewVersionComment) Then

                                ' This branch follows the one above for stores without client
                                ' document folder security. It uses the same CheckVersions and
                                ' UpdateDocFields gates, but its version calls return failures
                                ' through oNewVersionException, and its overwrite copies by track
                                ' reference.
                                If Not CheckVersions(nDocumentPropertyTrackReference) Then
                                    'We cannot make changes as we are neither the Last Updater of this document version or we opened it Read Only

                                    oActiveDocument.Saved = False

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If

                                ' With no stored location, the open file's own path becomes the
                                ' target, so the version calls below always receive a path.
                                If String.IsNullOrEmpty(sDocumentPropertyFileLocation) Then
                                    sDocumentPropertyFileLocation = sActiveDocumentFileName
                                End If

                                ' This is the same gate as above, reported as message (03) so the
                                ' two routes can be told apart.
                                If Not UpdateDocFields(True) Then
                                    MsgBox("Document could not be saved at this time (03)." & vbCrLf & "Please try again." & vbCrLf & vbCrLf &
                                           "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet", MsgBoxStyle.Information, "Cannot save document to Evlavel")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                End If

                                Dim bNewVersion As Boolean = False

                                Dim bDefaultNewVersionComment As Boolean = False

                                If String.IsNullOrEmpty(sNewVersionComment) Then
                                    bDefaultNewVersionComment = True
                                End If

                                ' oNewVersionException receives the failure details from FileSaveNewVersion for the
                                ' message below.
                                Dim oNewVersionException As Exception = Nothing

                                'Try to copy it to the Hypervault work area
                                If bForceSaveToEvlavel Then

                                    If bDefaultNewVersionComment Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (7a)"
                                    End If
                                    ' This overload takes bNewVersion and oNewVersionException in
                                    ' place of the trailing False used on the other route. The
                                    ' codes 7a to 7e name which call produced a default comment.
                                    NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sDocumentPropertyFileLocation, sFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, bNewVersion, oNewVersionException)

                                Else

                                    Try
                                        If Not NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) Then
                                            If NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))) Then
                                                sDocumentPropertyFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))
                                            End If
                                        End If
                                    Catch
                                    End Try

                                    If bDefaultNewVersionComment Then
                                        sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (7b)"
                                    End If

                                    Dim oDS As DataSet = Nothing
                                    Dim oData As EvlavelData.KHData = Nothing

                                    Try
                                        Dim nFileNameTrackReference As Integer = 0

                                        Dim sGenericFilePath As String = String.Empty
                                        sGenericFilePath = Path.GetFileNameWithoutExtension(sDocumentPropertyFileLocation)

                                        'HERE WE WILL (IF NEEDED) CHANGE THE Reference 
                                        'If the current TrackReference is for an APP_COPY version of a linked WORKAREA version
                                        'of the linked document then we must open the TRUE current version and save a copy from here
                                        If sDocumentPropertyFileLocation.LastIndexOf("_") > -1 Then
                                            ' The text after the last underscore of the whole
                                            ' location, cut at its first dot, is read as a track
                                            ' reference: ...\Letter_1234.docx gives 1234. A part
                                            ' that is not a number, as in ...\My_File.docx giving
                                            ' File, makes CInt throw, and the empty Catch leaves
                                            ' the reference unchanged. An underscore only in a
                                            ' folder name behaves the same way.
                                            Dim sFileNameTrackReference As String = sDocumentPropertyFileLocation.Substring(sDocumentPropertyFileLocation.LastIndexOf("_") + 1)
                                            If sFileNameTrackReference.IndexOf(".") > -1 Then
                                                sFileNameTrackReference = sFileNameTrackReference.Substring(0, sFileNameTrackReference.IndexOf("."))
                                            End If

                                            nFileNameTrackReference = CInt(sFileNameTrackReference)

                                            ' The stored record is looked up only for a different,
                                            ' positive number. ky_NETSPGetAzureDATInfo receives it
                                            ' as TrackReference, and a missing row throws into the
                                            ' Catch, keeping the original reference.
                                            If nFileNameTrackReference > 0 Then
                                                If nFileNameTrackReference <> nDocumentPropertyTrackReference Then

                                                    Dim oTrackRefParam As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                                                    oTrackRefParam.Value = nFileNameTrackReference
                                                    Dim oVersionParam As New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
                                                    Dim oParams() As OleDb.OleDbParameter = {oTrackRefParam, oVersionParam}

                                                    oData = GetEvlavelDataObject()
                                                    oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParams)
                                                    ' Only when the stored FilePath's file name without
                                                    ' its extension, lower-cased, equals sGenericFilePath
                                                    ' (the location's name without its extension) is the save
                                                    ' redirected to nFileNameTrackReference. In that case the default
                                                    ' comment code becomes 7e.
                                                    If Path.GetFileNameWithoutExtension(oDS.Tables(0).Rows(0).Item("FilePath")).ToString.ToLower = sGenericFilePath.ToLower Then
                                                        nDocumentPropertyTrackReference = nFileNameTrackReference
                                                        If bDefaultNewVersionComment Then
                                                            sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (7e)"
                                                        End If
                                                    End If

                                                End If

                                            End If

                                        End If

                                    Catch
                                    Finally
                                        ' Both data objects are disposed in the Finally, each in
                                        ' its own Try, whatever the lookup did.
                                        If oDS IsNot Nothing Then
                                            Try
                                                oDS.Dispose()
                                            Catch
                                            End Try
                                            oDS = Nothing
                                        End If
                                        If Not oData Is Nothing Then
                                            Try
                                                oData.Dispose()
                                            Catch
                                            End Try
                                            oData = Nothing
                                        End If
                                    End Try

                                    ' This call uses nDocumentPropertyTrackReference, which the
                                    ' step above may have switched to the one in the file name.
                                    NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sDocumentPropertyFileLocation, sActiveDocumentFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, bNewVersion, oNewVersionException)
                                End If

                                ' This is the same single retry as on the other route, with
                                ' default-comment codes 7c and 7d.
                                If Not bNewVersion Then

                                    Dim sSaferFileLocation As String = String.Empty
                                    Try
                                        sSaferFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sDocumentPropertyFileLocation)) & Path.GetExtension(sDocumentPropertyFileLocation))
                                        If sSaferFileLocation <> sDocumentPropertyFileLocation Then
                                            If bForceSaveToEvlavel Then
                                                If bDefaultNewVersionComment Then
                                                    sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (7c)"
                                                End If
                                                NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sSaferFileLocation, sFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, bNewVersion, oNewVersionException)
                                            Else
                                                Try
                                                    If Not NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) Then
                                                        If NetworkSecurity.FileExists(nDocumentPropertyTrackReference, 0, Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))) Then
                                                            sDocumentPropertyFileLocation = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), Path.GetFileName(sActiveDocumentFileName))
                                                        End If
                                                    End If
                                                Catch
                                                End Try
                                                If bDefaultNewVersionComment Then
                                                    sNewVersionComment = "Document modified by " & ComponentLogon.LogonHandler.sHandler & " (7d)"
                                                End If
                                                NetworkSecurity.FileSaveNewVersion(nDocumentPropertyTrackReference, sSaferFileLocation, sActiveDocumentFileName, True, ComponentLogon.LogonHandler.sHandler, sNewVersionComment, bNewVersion, oNewVersionException)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' The failure text, with the inner exception's message when there
                                ' is one, is placed on the clipboard before it is shown so the
                                ' user can paste it. The message is followed by restoring Saved
                                ' and archiving the recovery copy.
                                If Not bNewVersion Then
                                    Try
                                        RaiseEvent CheckConnection()
                                    Catch
                                    End Try
                                    Dim sErrorMessage As String = oNewVersionException.Message
                                    If oNewVersionException.InnerException IsNot Nothing Then
                                        sErrorMessage += vbCrLf & vbCrLf & oNewVersionException.InnerException.Message
                                    End If
                                    System.Windows.Clipboard.SetText(sErrorMessage)
                                    sErrorMessage = "Document could not be saved at this time" & vbCrLf & "Please try again" & vbCrLf & vbCrLf &
                                                    sErrorMessage
                                    sErrorMessage += vbCrLf & vbCrLf & "Message was copied to your Clipboard"
                                    sErrorMessage += vbCrLf & vbCrLf & "If this issue persists, save the document to your local machine and check your connections to your network and/or the Internet"
                                    MsgBox(sErrorMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error Details")
                                    RaiseEvent CheckConnection()
                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False
                                Else
                                    'If we save to the local client with a new version of a Evlavel document then update the Version data
                                    DocumentVersionData(nDocumentPropertyTrackReference)
                                    ' Success matches the other route: version data refreshed,
                                    ' Word save, recovery copy refreshed, and the captured text
                                    ' stored.
                                    oActiveDocument.Save()
                                    Try
                                        File.Copy(sActiveDocumentFileName, sAutoSaveFileNameCurrent, True)
                                    Catch
                                    End Try
                                    SetDocumentText(nDocumentPropertyTrackReference, sActiveDocumentText)
                                End If
                            Else

                                ' Here the selected name also counts as current when
                                ' MakeFilePathEvenSafer turns it into the match name. The prompt
                                ' appears only when the name differs both as it stands and after
                                ' that change.
                                If Not String.IsNullOrEmpty(sSelectedInHyperVaultFilename) Then
                                    'If the document we are saving is not the SAME or the APP_COPY version of that doc then it is an earlier version
                                    If sSelectedInHyperVaultFilename <> sSelectedInHyperVaultFilenameMatchName And
                                       MakeFilePathEvenSafer(sSelectedInHyperVaultFilename) <> sSelectedInHyperVaultFilenameMatchName Then
                                        'Somehow, the doc was saved while the version that we selected to open it was NOT the current version
                                        'Ask before applying the changes to the current version

                                        If MsgBox("You have made changes to an earlier version of this document" & vbCrLf & vbCrLf &
                                                  "If you save these changes now your updates will be applied to the current version of this document" & vbCrLf & vbCrLf &
                                                  "If this is what you want to do, proceed. Otherwise, click ""No"" and then choose ""Save as new version"" after clicking on the ""Save to Evlavel"" button" & vbCrLf & vbCrLf &
                                                  "Proceed?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Save to current version?") = MsgBoxResult.No Then
                                            RaiseEvent CheckConnection()
                                            If bSavedStateRecorded Then
                                                oActiveDocument.Saved = bOriginalSavedState
                                            End If

                                            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                            Try
                                                If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                                    File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                                    File.Delete(sAutoSaveFileNameCurrent)
                                                End If
                                            Catch
                                            End Try

                                            Return False
                                        End If

                                        RaiseEvent CheckConnection()

                                        Dim nFormat As Integer = Word.WdSaveFormat.wdFormatDocumentDefault
                                        Try
                                            nFormat = oActiveDocument.SaveFormat
                                        Catch
                                            nFormat = Word.WdSaveFormat.wdFormatDocumentDefault
                                        End Try
                                        oActiveDocument.SaveAs2(Path.Combine(Path.GetDirectoryName(oActiveDocument.FullName), GetUnversionedFilename(oActiveDocument.FullName)), nFormat)

                                        Try
                                            Try
                                                oDocumentProperties = oActiveDocument.CustomDocumentProperties
                                                oDocumentProperty = oDocumentProperties.Item("EvlavelFileLocation")
                                                oDocumentProperty.Value = Path.Combine(Path.GetDirectoryName(CStr(oDocumentProperty.Value)), GetUnversionedFilename(oActiveDocument.FullName))
                                            Catch ex As Exception
                                            End Try
                                        Finally
                                            If Not oDocumentProperty Is Nothing Then
                                                Marshal.ReleaseComObject(oDocumentProperty)
                                            End If
                                            oDocumentProperty = Nothing
                                            If Not oDocumentProperties Is Nothing Then
                                                Marshal.ReleaseComObject(oDocumentProperties)
                                            End If
                                            oDocumentProperties = Nothing
                                        End Try

                                    ElseIf moTrackReferenceLastWriteTimeList.ContainsKey(nDocumentPropertyTrackReference) Then

                                        Try
                                            ' This is the same newer-write and last-updater check
                                            ' as on the other route, with the same outcome when it
                                            ' blocks.
                                            If NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation) > moTrackReferenceLastWriteTimeList.Item(nDocumentPropertyTrackReference).LastWriteDate Then

                                                Dim sLastUpdaterHandler As String = String.Empty
                                                Dim sLastUpdaterName As String = String.Empty

                                                Try
                                                    LastUpdater(nDocumentPropertyTrackReference, sLastUpdaterHandler, sLastUpdaterName)
                                                Catch
                                                End Try
                                                If Not String.IsNullOrEmpty(sLastUpdaterHandler) AndAlso (String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Or ComponentLogon.LogonHandler.sHandler <> sLastUpdaterHandler) Then
                                                    LastOpenedMessage(nDocumentPropertyTrackReference, sLastUpdaterName)

                                                    'You can't make changes to this doc unless you open it for editing
                                                    oActiveDocument.Saved = False

                                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                                    Try
                                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                                            File.Delete(sAutoSaveFileNameCurrent)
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

                                Dim sLastUpdater As String = String.Empty
                                Dim sLastUpdaterNameCurrent As String = String.Empty

                                ' This call is not inside its own Try, so a failure reaches the
                                ' outer Catch and is reported by the message at the end.
                                LastUpdater(nDocumentPropertyTrackReference, sLastUpdater, sLastUpdaterNameCurrent)

                                If Not String.IsNullOrEmpty(sLastUpdater) AndAlso sLastUpdater <> ComponentLogon.LogonHandler.sHandler Then

                                    LastOpenedMessage(nDocumentPropertyTrackReference, sLastUpdaterNameCurrent)

                                    If bSavedStateRecorded Then
                                        oActiveDocument.Saved = bOriginalSavedState
                                    End If

                                    'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                                    Try
                                        If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                                            File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                                            File.Delete(sAutoSaveFileNameCurrent)
                                        End If
                                    Catch
                                    End Try

                                    Return False

                                End If

                                ' FileCopy by track reference reports through bFileCopied and
                                ' oCopyException. Only the exception is consulted, and it is
                                ' passed to the end of the method as the save failure.
                                If bForceSaveToEvlavel Then
                                    NetworkSecurity.FileCopy(sFileName, nDocumentPropertyTrackReference,
                                                             0, bFileCopied, oCopyException)
                                Else
                                    NetworkSecurity.FileCopy(sActiveDocumentFileName, nDocumentPropertyTrackReference,
                                                             0, bFileCopied, oCopyException)
                                End If

                                If Not oCopyException Is Nothing Then

                                    oSaveException = oCopyException

                                Else

                                    Dim dDocumentUpdatedDate As DateTime
                                    ' Both storage modes read the write time the same way. Without
                                    ' blob storage, a Date.MinValue result is retried at the
                                    ' MakeFilePathEvenSafer form of the location when that form
                                    ' differs. SetUpdated then records whatever date was obtained.
                                    If NetworkSecurity.UseAzureBlobStorage Then
                                        dDocumentUpdatedDate = NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation, False)
                                    Else

                                        dDocumentUpdatedDate = NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sDocumentPropertyFileLocation, False)
                                        If dDocumentUpdatedDate = Date.MinValue Then
                                            Dim sSaferFileLocation As String = Path.Combine(Path.GetDirectoryName(sDocumentPropertyFileLocation), MakeFilePathEvenSafer(Path.GetFileNameWithoutExtension(sDocumentPropertyFileLocation)) & Path.GetExtension(sDocumentPropertyFileLocation))
                                            If sSaferFileLocation <> sDocumentPropertyFileLocation Then
                                                dDocumentUpdatedDate = NetworkSecurity.FileGetLastWriteTime(nDocumentPropertyTrackReference, 0, sSaferFileLocation, False)
                                            End If
                                        End If

                                    End If

                                    SetUpdated(nDocumentPropertyTrackReference, dDocumentUpdatedDate)
                                    SetDocumentText(nDocumentPropertyTrackReference, sActiveDocumentText)

                                End If

                            End If

                        End If

                    End If

                Catch ex As Exception
                    ' Any exception in the main save lands here, including the template-upload
                    ' failure and errors from unguarded calls such as Save, SaveAs2 or
                    ' LastUpdater. It is reported by the message at the end.
                    oSaveException = ex
                Finally
                    'Spool down when done
                    Try
                        ' Access is revoked whether the save succeeded, failed or returned early.
                        NetworkSecurity.FileRevokeFolderAccess(sActiveDocumentFileName)
                    Catch
                    End Try
                End Try

            Else

                'SCWP-25 Without this check we would continue with a main index but not the latest doc,
                'so stop, alert and do not change anything in the selected file in the SCWP Hypervault

                MsgBox("The system was unable to find the document at its location.", vbInformation, "Cannot save this document")
                ' On the not-found route, Saved is restored, the recovery copy archived, and False
                ' returned, with no change to the store.
                RaiseEvent CheckConnection()
                If bSavedStateRecorded Then
                    oActiveDocument.Saved = bOriginalSavedState
                End If

                'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
                Try
                    If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                        File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                        File.Delete(sAutoSaveFileNameCurrent)
                    End If
                Catch
                End Try

                Return False

            End If

        End If

        ' A recorded failure shows its message, raises CheckConnection, restores Saved, archives
        ' the recovery copy, and returns False.
        If Not oSaveException Is Nothing Then
            MsgBox("An error occurred trying to save this document." & vbCrLf & vbCrLf &
                   oSaveException.Message, vbInformation, "Document was not saved")
            RaiseEvent CheckConnection()
            If bSavedStateRecorded Then
                oActiveDocument.Saved = bOriginalSavedState
            End If

            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
            Try
                If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                    File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                    File.Delete(sAutoSaveFileNameCurrent)
                End If
            Catch
            End Try

            SaveWordDocument = False
            Exit Function
        Else
            'Copy saved doc to the autosave folder - this is a back up in case of failures in the upload of the document to Azure
            Try
                ' Every other path that reaches this point counts as saved: the recovery copy is
                ' archived and True is returned.
                If File.Exists(sAutoSaveFileNameCurrent) AndAlso Not String.IsNullOrEmpty(sAutoSaveFileNameArchive) Then
                    File.Copy(sAutoSaveFileNameCurrent, sAutoSaveFileNameArchive, True)
                    File.Delete(sAutoSaveFileNameCurrent)
                End If
            Catch
            End Try
            SaveWordDocument = True
        End If

    End Function
#End Region

End Class
