' Ties the active Office file to a case record through custom document properties, using whichever
' host application field is set, checked in the order Word, Excel, PowerPoint. UpdateDocFields
' gets version data and writes the matter reference, track reference and version number
' properties. It then refreshes Word fields and saves the file between calls that grant and revoke
' folder access. FindInCase reads a track reference from the properties, or failing that from the
' file name, and passes it to OpenFrameworkTrackReference. That method looks up the stored file's
' extension and raises the matching open event for the host. HasFramework keeps a shared tri-state
' cache of a registry and database check, and two helpers read and write the same property names
' in bulk.
Imports System.IO
Imports System.Text
Imports System.Xaml
Imports EvlavelData
Imports KHDocManager
Imports KHNetworkSecurity
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports Office = Microsoft.Office.Core

Partial Public Class CaseDoc


    ''' <summary>
    ''' Returns False when no host field is set, the host has no open file, the active file cannot
    ''' be read, properties cannot be obtained, version data reports an error, or the file is
    ''' read-only (after warning the user and raising CheckConnection). Otherwise it returns True
    ''' even if field updates, the save or the access calls fail, because those errors are
    ''' swallowed. bRetrieveValues False skips every property write, and bSetUnsaved marks the file
    ''' dirty again after saving.
    ''' </summary>
    Public Function UpdateDocFields(ByVal bIncreaseVersion As Boolean, ByVal bSetUnsaved As Boolean, ByVal bRetrieveValues As Boolean) As Boolean

        Dim oAppDoc As Word.Document = Nothing
        Dim oAppWorkbook As Excel.Workbook = Nothing
        Dim oAppPresentation As PowerPoint.Presentation = Nothing
        Dim sMatterReference As String
        Dim nActionID As Integer
        Dim nTrackReference As Integer
        Dim nCurrentVersion As Integer
        Dim oStoryRange As Word.Range

        Try

            ' Only the first non-Nothing host field is ever used, Word before Excel before
            ' PowerPoint, and every later branch in the class keeps this same precedence.
            If moWordApp Is Nothing And moExcelApp Is Nothing And moPowerPointApp Is Nothing Then
                Return False
            End If

        Catch
        End Try

        Dim sItemError As String = String.Empty

        ' Each host branch applies the same three gates in order: at least one open file, a
        ' readable active file, and a file that is not read-only. Any failure returns False before
        ' anything is changed.
        If moWordApp IsNot Nothing Then

            Try
                If moWordApp.Documents.Count = 0 Then Return False
            Catch ex As Exception
                Return False
            End Try

            Try
                oAppDoc = moWordApp.ActiveDocument
            Catch ex As Exception
                Return False
            End Try
            If oAppDoc Is Nothing Then Return False

            ' The file must be writable because the method ends with a Save; the user is told why,
            ' and CheckConnection is raised before giving up.
            If oAppDoc.ReadOnly Then
                MsgBox("Your file is Read Only. In order to use this functionality you must first save it locally to your PC and then save it to Evlavel.", MsgBoxStyle.Exclamation, "Cannot Proceed")
                RaiseEvent CheckConnection()
                Return False
            End If

        ElseIf moExcelApp IsNot Nothing Then

            Try
                If moExcelApp.Workbooks.Count = 0 Then Return False
            Catch ex As Exception
                Return False
            End Try

            Try
                oAppWorkbook = moExcelApp.ActiveWorkbook
            Catch ex As Exception
                Return False
            End Try
            If oAppWorkbook Is Nothing Then Return False

            If oAppWorkbook.ReadOnly Then
                MsgBox("Your file is Read Only. In order to use this functionality you must first save it locally to your PC and then save it to Evlavel.", MsgBoxStyle.Exclamation, "Cannot Proceed")
                RaiseEvent CheckConnection()
                Return False
            End If

        ElseIf moPowerPointApp IsNot Nothing Then

            Try
                If moPowerPointApp.Presentations.Count = 0 Then Return False
            Catch ex As Exception
                Return False
            End Try

            Try
                oAppPresentation = moPowerPointApp.ActivePresentation
            Catch ex As Exception
                Return False
            End Try
            If oAppPresentation Is Nothing Then Return False

            If oAppPresentation.ReadOnly Then
                MsgBox("Your file is Read Only. In order to use this functionality you must first save it locally to your PC and then save it to Evlavel.", MsgBoxStyle.Exclamation, "Cannot Proceed")
                RaiseEvent CheckConnection()
                Return False
            End If

        End If

        ' These defaults are the "skip" values tested below: an empty matter reference and a zero
        ' track reference or version each leave their property untouched.
        sMatterReference = ""
        nActionID = 0
        nTrackReference = 0
        nCurrentVersion = 0

        If bRetrieveValues = True Then

            ' Any text left in sItemError after this call aborts the whole update before a single
            ' property is written or the file is saved.
            DocumentVersionData(sMatterReference, nActionID, nTrackReference, nCurrentVersion, sItemError)

            If String.IsNullOrEmpty(sItemError) = False Then Return False

            ' Retrieve current document
            Dim oCDP As Office.DocumentProperties = Nothing
            ' The properties collection comes from the one document object set above; a failure
            ' leaves oCDP as Nothing.
            Try
                If oAppDoc IsNot Nothing Then
                    Try
                        oCDP = oAppDoc.CustomDocumentProperties
                    Catch
                    End Try
                ElseIf oAppWorkbook IsNot Nothing Then
                    Try
                        oCDP = oAppWorkbook.CustomDocumentProperties
                    Catch
                    End Try
                ElseIf oAppPresentation IsNot Nothing Then
                    Try
                        oCDP = oAppPresentation.CustomDocumentProperties
                    Catch
                    End Try
                End If
            Catch
            End Try

            ' Without a properties collection the method returns False before Word fields are
            ' refreshed or the file is saved.
            If oCDP Is Nothing Then Return False

            ' Each of the three property blocks follows one pattern. It looks up the property by
            ' name, adds it as a string property when missing or overwrites its value otherwise,
            ' marks the file unsaved, and then releases the property's COM wrapper.
            If sMatterReference <> "" Then
                Dim oCDPDef As Office.DocumentProperty = Nothing
                Try
                    ' Indexing the collection by a name that does not exist throws; the empty
                    ' Catch turns that into Nothing, which selects the Add branch below.
                    oCDPDef = oCDP("EvlavelMatterReference")
                Catch
                End Try
                If oCDPDef Is Nothing Then
                    oCDPDef = oCDP.Add("EvlavelMatterReference", False, Core.MsoDocProperties.msoPropertyTypeString, sMatterReference)
                Else
                    oCDPDef.Value = sMatterReference
                End If
                ' The dirty flag is set so the Save further down actually writes the change;
                ' PowerPoint takes an MsoTriState here rather than a Boolean.
                If oAppDoc IsNot Nothing Then
                    oAppDoc.Saved = False
                ElseIf oAppWorkbook IsNot Nothing Then
                    oAppWorkbook.Saved = False
                ElseIf oAppPresentation IsNot Nothing Then
                    oAppPresentation.Saved = Core.MsoTriState.msoFalse
                End If
                If oCDPDef IsNot Nothing Then
                    ' The property's runtime callable wrapper is released at once, so no reference
                    ' into the Office process outlives this block.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                    oCDPDef = Nothing
                End If
            End If

            If nTrackReference <> 0 Then
                Dim oCDPDef As Office.DocumentProperty = Nothing
                Try
                    oCDPDef = oCDP("EvlavelTrackReference")
                Catch
                End Try
                If oCDPDef Is Nothing Then
                    ' The number is stored as string text, so a track reference of 1234 is saved
                    ' as "1234", the form that the find methods below convert back.
                    oCDPDef = oCDP.Add("EvlavelTrackReference", False, Core.MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString)
                Else
                    oCDPDef.Value = nTrackReference.ToString
                End If
                If oAppDoc IsNot Nothing Then
                    oAppDoc.Saved = False
                ElseIf oAppWorkbook IsNot Nothing Then
                    oAppWorkbook.Saved = False
                ElseIf oAppPresentation IsNot Nothing Then
                    oAppPresentation.Saved = Core.MsoTriState.msoFalse
                End If
                If oCDPDef IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                    oCDPDef = Nothing
                End If
            End If

            ' The version property is written only when a non-zero version comes back. If the
            ' property does not exist yet, it is created with that version, whatever the increment
            ' flag. The increment applies only to an existing property. For example, a version of 3
            ' with bIncreaseVersion True writes "4".
            If nCurrentVersion <> 0 Then
                ' Same lookup, add-or-overwrite and release pattern as the two blocks above, with
                ' the increment rule described in the comment before this block.
                Dim oCDPDef As Office.DocumentProperty = Nothing
                Try
                    oCDPDef = oCDP("EvlavelVersionNumber")
                Catch
                End Try
                If oCDPDef Is Nothing Then
                    oCDPDef = oCDP.Add("EvlavelVersionNumber", False, Core.MsoDocProperties.msoPropertyTypeString, nCurrentVersion.ToString)
                Else
                    If bIncreaseVersion = True Then
                        nCurrentVersion += 1
                    End If
                    oCDPDef.Value = nCurrentVersion.ToString
                End If
                If oAppDoc IsNot Nothing Then
                    oAppDoc.Saved = False
                ElseIf oAppWorkbook IsNot Nothing Then
                    oAppWorkbook.Saved = False
                ElseIf oAppPresentation IsNot Nothing Then
                    oAppPresentation.Saved = Core.MsoTriState.msoFalse
                End If
                If oCDPDef IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                    oCDPDef = Nothing
                End If
            End If

            ' The collection itself is released only after all three writes have used it; a
            ' failure here is ignored.
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDP)
            Catch ex As Exception
            End Try

        End If

        ' Only Word fields are refreshed; Excel and PowerPoint files go straight to the save.
        ' StoryRanges yields the first range of each story type. For any story other than the main
        ' text, NextStoryRange walks the linked ranges of that type, so every section's headers
        ' and footers get their fields updated too.
        If oAppDoc IsNot Nothing Then
            Try
                For Each oStoryRange In oAppDoc.StoryRanges
                    oStoryRange.Fields.Update()
                    If oStoryRange.StoryType <> Word.WdStoryType.wdMainTextStory Then
                        Do While oStoryRange.NextStoryRange IsNot Nothing
                            oStoryRange = oStoryRange.NextStoryRange
                            oStoryRange.Fields.Update()
                            ' The dirty flag is set only when a linked story range was updated;
                            ' updating just the first range of each story does not set it here.
                            oAppDoc.Saved = False
                        Loop
                    End If
                Next
            Catch
            End Try
            oStoryRange = Nothing
        End If


        ' Folder access is granted for the file's full path before the save and revoked after it.
        ' Each step has its own Try, so the revoke still runs when the save throws.
        Try
            If oAppDoc IsNot Nothing Then
                Call NetworkSecurity.FileGetFolderAccess(oAppDoc.FullName)
            ElseIf oAppWorkbook IsNot Nothing Then
                Call NetworkSecurity.FileGetFolderAccess(oAppWorkbook.FullName)
            ElseIf oAppPresentation IsNot Nothing Then
                Call NetworkSecurity.FileGetFolderAccess(oAppPresentation.FullName)
            End If
        Catch
        End Try

        Try
            If oAppDoc IsNot Nothing Then
                oAppDoc.Save()
                ' With bSetUnsaved the file is flagged dirty again right after the write, so the
                ' host still sees pending changes.
                If bSetUnsaved = True Then
                    oAppDoc.Saved = False
                End If
            ElseIf oAppWorkbook IsNot Nothing Then
                oAppWorkbook.Save()
                If bSetUnsaved = True Then
                    oAppWorkbook.Saved = False
                End If
            ElseIf oAppPresentation IsNot Nothing Then
                oAppPresentation.Save()
                If bSetUnsaved = True Then
                    oAppPresentation.Saved = Core.MsoTriState.msoFalse
                End If
            End If
        Catch
        End Try

        Try
            If oAppDoc IsNot Nothing Then
                Call NetworkSecurity.FileRevokeFolderAccess(oAppDoc.FullName)
            ElseIf oAppWorkbook IsNot Nothing Then
                Call NetworkSecurity.FileRevokeFolderAccess(oAppWorkbook.FullName)
            ElseIf oAppPresentation IsNot Nothing Then
                Call NetworkSecurity.FileRevokeFolderAccess(oAppPresentation.FullName)
            End If
        Catch
        End Try

        ' True means the entry checks passed; it does not confirm that the fields updated or that
        ' the save succeeded.
        Return True

    End Function

    ''' <summary>
    ''' Shorter overloads default bRetrieveValues to True and bSetUnsaved to False; the two shortest
    ''' ones return the Boolean result boxed as Object.
    ''' </summary>
    Public Function UpdateDocFields(ByVal bIncreaseVersion As Boolean, ByVal bSetUnsaved As Boolean) As Boolean
        Return UpdateDocFields(bIncreaseVersion, bSetUnsaved, True)
    End Function
    Public Function UpdateDocFields(ByVal bIncreaseVersion As Boolean) As Object
        Return UpdateDocFields(bIncreaseVersion, False, True)
    End Function
    Public Function UpdateDocFields() As Object
        Return UpdateDocFields(False, False, True)
    End Function

    ''' <summary>
    ''' mnHasFramework is a shared tri-state cache: -1 means not yet checked, 0 means absent and 1
    ''' means present. Only the first Get while it is -1 touches the registry and the database. The
    ''' setter stores 0 or 1 and never restores -1, so after any Set the check is not run again.
    ''' </summary>
    Public Shared Property HasFramework() As Boolean
        Get
            If mnHasFramework = -1 Then
                Dim sSQL As String
                Dim oData As KHData = Nothing
                Dim oDS As DataSet = Nothing
                Dim oSoftwareKey As RegistryKey = Nothing
                Dim oEvlavelKey As RegistryKey = Nothing
                Dim oKHFrameworkKey As RegistryKey = Nothing
                Try

                    ' HKCU\Software and its Evlavel subkey are opened read-write and created when
                    ' missing. A failure to create either one caches 0.
                    Try
                        oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                    End Try
                    If oSoftwareKey Is Nothing Then
                        Try
                            oSoftwareKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        Catch ex As Exception
                            mnHasFramework = 0
                            Return False
                        End Try
                    End If

                    If oSoftwareKey Is Nothing Then
                        mnHasFramework = 0
                        Return False
                    End If

                    oEvlavelKey = Nothing
                    Try
                        oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                    End Try
                    If oEvlavelKey Is Nothing Then
                        Try
                            oEvlavelKey = oSoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        Catch ex As Exception
                            mnHasFramework = 0
                            Return False
                        End Try
                    End If

                    If oEvlavelKey Is Nothing Then
                        mnHasFramework = 0
                        Return False
                    End If

                    ' The KHFramework subkey is only opened, never created, so its absence alone
                    ' caches 0 and reports no framework.
                    oKHFrameworkKey = Nothing
                    Try
                        oKHFrameworkKey = oEvlavelKey.OpenSubKey("KHFramework", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                    End Try
                    If oKHFrameworkKey Is Nothing Then
                        mnHasFramework = 0
                        Return False
                    End If

                        ' The query text is the "CheckFramework" string from the IxdeRia.SQL
                        ' resource set in this assembly.
                        sSQL = (New System.Resources.ResourceManager("IxdeRia.SQL", System.Reflection.Assembly.GetExecutingAssembly)).GetString("CheckFramework")

                        oData = GetEvlavelDataObject()
                        ' This return does not cache anything, so mnHasFramework stays -1 and the
                        ' next read repeats the whole check; the Finally still releases the
                        ' connection and keys.
                        If oData.KHErrorCode > 0 Then
                            Return False
                        End If
                        oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)

                        ' The first row's HasFramework column is cached as an integer. An empty
                        ' result throws into the Catch and caches 0. A value other than 0 or 1,
                        ' for example 2, is cached as it is and makes every later read return
                        ' False without querying again.
                        mnHasFramework = CType(oDS.Tables(0).Rows(0).Item("HasFramework"), Integer)

                Catch
                    mnHasFramework = 0
                    Return False
                Finally
                    ' The Finally runs on every Return inside the Try, so the dataset, the data
                    ' connection and all three registry keys are released on every path.
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                        oDS = Nothing
                    End If
                    If oData IsNot Nothing Then
                        Try
                            oData.CloseConnection()
                        Catch
                        End Try
                        Try
                            oData.Dispose()
                        Catch
                        End Try
                    End If
                    oData = Nothing
                    If oKHFrameworkKey IsNot Nothing Then oKHFrameworkKey.Close()
                    If oEvlavelKey IsNot Nothing Then oEvlavelKey.Close()
                    If oSoftwareKey IsNot Nothing Then oSoftwareKey.Close()
                End Try
            End If
            ' Maps the cache to the result: 1 gives True, and 0 or any other cached value gives
            ' False.
            If mnHasFramework = 0 Then
                Return False
            ElseIf mnHasFramework = 1 Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                mnHasFramework = 1
            Else
                mnHasFramework = 0
            End If
        End Set
    End Property          ' To track if the RENTARA Framework is installed or not.

    ''' <summary>
    ''' Scans every property by its 1-based index instead of using the name indexer. If several
    ''' properties matched, the last match would win. A value that CInt cannot convert throws for
    ''' that entry only and keeps the earlier result. The result is 0 when oCDP is Nothing or no
    ''' property matches. Each property's wrapper is released in the Finally, whether or not it
    ''' matched.
    ''' </summary>
    Private Function GetTrackReferenceFromDocProps(ByVal oCDP As Office.DocumentProperties) As Integer

        Dim oCDPDef As Office.DocumentProperty = Nothing
        Dim nTrackReference As Integer = 0

        If oCDP IsNot Nothing Then
            Dim nCount As Integer = oCDP.Count
            Try
                For nIndex As Integer = 1 To nCount
                    Try
                        oCDPDef = oCDP(nIndex)
                        If oCDPDef.Name = "EvlavelTrackReference" Then
                            nTrackReference = CInt(oCDPDef.Value)
                        End If
                    Catch
                    Finally
                        If oCDPDef IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                            Catch
                            End Try
                            oCDPDef = Nothing
                        End If
                    End Try
                Next
            Catch
            End Try
        End If

        Return nTrackReference

    End Function

    ''' <summary>
    ''' A single pass collects the five named properties and releases every other property at once.
    ''' Each of the five is then added or overwritten in its own Try, so one failure does not stop
    ''' the rest. Unlike UpdateDocFields, the values are written unconditionally, including zero and
    ''' empty values, and the file's saved flag is not changed.
    ''' </summary>
    Private Sub SaveEvlavelProperties(ByVal oCDP As Office.DocumentProperties, ByVal nTrackReference As Integer, ByVal sMatterCode As String, ByVal nCurrentVersion As Integer, ByVal sEvlavelFileLocation As String)

        Dim oCDPDef As Office.DocumentProperty = Nothing
        Dim oSiteID As Office.DocumentProperty = Nothing
        Dim oTrackReference As Office.DocumentProperty = Nothing
        Dim oVersionNumber As Office.DocumentProperty = Nothing
        Dim oMatterReference As Office.DocumentProperty = Nothing
        Dim oFileLocation As Office.DocumentProperty = Nothing

        If oCDP IsNot Nothing Then
            Dim nCount As Integer = oCDP.Count
            Try
                For nIndex As Integer = 1 To nCount
                    oCDPDef = oCDP(nIndex)
                    If oCDPDef.Name = "EvlavelSiteID" Then
                        oSiteID = oCDPDef
                    ElseIf oCDPDef.Name = "EvlavelTrackReference" Then
                        oTrackReference = oCDPDef
                    ElseIf oCDPDef.Name = "EvlavelVersionNumber" Then
                        oVersionNumber = oCDPDef
                    ElseIf oCDPDef.Name = "EvlavelMatterReference" Then
                        oMatterReference = oCDPDef
                    ElseIf oCDPDef.Name = "EvlavelFileLocation" Then
                        oFileLocation = oCDPDef
                    Else
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                        Catch
                        End Try
                    End If
                    ' Clearing the loop variable leaves only the five kept references alive. Those
                    ' are released later, in the Finally blocks below.
                    oCDPDef = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        Try
            If oSiteID Is Nothing Then
                ' The site identifier always comes from NetworkSecurity.SiteGuid rather than from
                ' a parameter.
                oSiteID = oCDP.Add("EvlavelSiteID", False, Core.MsoDocProperties.msoPropertyTypeString, NetworkSecurity.SiteGuid)
            Else
                oSiteID.Value = NetworkSecurity.SiteGuid
            End If
        Catch
        Finally
            If oSiteID IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSiteID)
            End If
            oSiteID = Nothing
        End Try

        Try
            If oTrackReference Is Nothing Then
                ' When oCDP is Nothing, each Add call here and below throws. The empty Catch
                ' ignores it and the Finally finds nothing to release.
                oTrackReference = oCDP.Add("EvlavelTrackReference", False, Core.MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString)
            Else
                oTrackReference.Value = nTrackReference.ToString
            End If
        Catch
        Finally
            If oTrackReference IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oTrackReference)
            End If
            oTrackReference = Nothing
        End Try

        Try
            If oVersionNumber Is Nothing Then
                oVersionNumber = oCDP.Add("EvlavelVersionNumber", False, Core.MsoDocProperties.msoPropertyTypeString, nCurrentVersion.ToString)
            Else
                oVersionNumber.Value = nCurrentVersion.ToString
            End If
        Catch
        Finally
            If oVersionNumber IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oVersionNumber)
            End If
            oVersionNumber = Nothing
        End Try

        Try
            If oMatterReference Is Nothing Then
                oMatterReference = oCDP.Add("EvlavelMatterReference", False, Core.MsoDocProperties.msoPropertyTypeString, sMatterCode)
            Else
                oMatterReference.Value = sMatterCode
            End If
        Catch
        Finally
            If oMatterReference IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oMatterReference)
            End If
            oMatterReference = Nothing
        End Try

        Try
            If oFileLocation Is Nothing Then
                oFileLocation = oCDP.Add("EvlavelFileLocation", False, Core.MsoDocProperties.msoPropertyTypeString, sEvlavelFileLocation)
            Else
                oFileLocation.Value = sEvlavelFileLocation
            End If
        Catch
        Finally
            If oFileLocation IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oFileLocation)
            End If
            oFileLocation = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches to the finder for the first host field that is set, using the same precedence as
    ''' UpdateDocFields, and returns NoValidApplication when none is set.
    ''' </summary>
    Public Function FindInCase() As FindInCaseReturnCodes

        If moWordApp IsNot Nothing Then
            Return FindWordInCase()
        ElseIf moExcelApp IsNot Nothing Then
            Return FindExcelInCase()
        ElseIf moPowerPointApp IsNot Nothing Then
            Return FindPowerPointInCase()
        End If

        Return FindInCaseReturnCodes.NoValidApplication

    End Function

    ''' <summary>
    ''' The checks run in this order: no Word application or no documents gives NoOpenDocument, a
    ''' failing document count gives DocumentError, and a missing or unreadable active document
    ''' gives NoActiveDocument. After those, the property is tried first and then the file name.
    ''' </summary>
    Private Function FindWordInCase() As FindInCaseReturnCodes

        ' IMPS 2023-0084
        Dim oCDP As Office.DocumentProperties = Nothing
        Dim nTrackRef As Integer = 0

        Try
            If moWordApp Is Nothing Then Return FindInCaseReturnCodes.NoOpenDocument
        Catch
        End Try

        Try
            If moWordApp.Documents.Count = 0 Then Return FindInCaseReturnCodes.NoOpenDocument
        Catch ex As Exception
            Return FindInCaseReturnCodes.DocumentError
        End Try

        Try
            If moWordApp.ActiveDocument Is Nothing Then Return FindInCaseReturnCodes.NoActiveDocument
        Catch ex As Exception
            Return FindInCaseReturnCodes.NoActiveDocument
        End Try
        Try
            oCDP = moWordApp.ActiveDocument.CustomDocumentProperties
        Catch
        End Try

        ' A missing property or a value that cannot be converted leaves nTrackRef at 0, which
        ' sends the method on to the file-name fallback below.
        If oCDP IsNot Nothing Then
            Dim oCDPDef As Office.DocumentProperty = Nothing
            If oCDP IsNot Nothing Then
                Try
                    oCDPDef = oCDP("EvlavelTrackReference")
                Catch
                End Try

                If oCDPDef IsNot Nothing Then
                    Try
                        nTrackRef = CType(oCDPDef.Value, Integer)
                    Catch ex As Exception
                    End Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDPDef)
                    oCDPDef = Nothing
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCDP)
                oCDP = Nothing
            End If
        End If

        ' The fallback drops the extension and keeps the text after the last underscore, for
        ' example "Letter_1234.docx" becomes "Letter_1234" and then 1234. A name with no
        ' underscore keeps its whole stem, so "5678.docx" gives 5678.
        If nTrackRef = 0 Then
            Dim sName As String = ""
            sName = moWordApp.ActiveDocument.Name
            Try
                If sName.LastIndexOf(".") > -1 Then
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                End If
                If sName.LastIndexOf("_") > -1 Then
                    sName = sName.Substring(sName.LastIndexOf("_") + 1)
                End If
                ' The number is accepted only if it round-trips to the same text. "12ab" is
                ' rejected because Val gives 12 and "12" is not "12ab"; "01234" is rejected
                ' because it comes back as "1234".
                If CInt(Val(sName)).ToString = sName Then
                    nTrackRef = CType(Val(sName), Integer)
                End If
            Catch ex As Exception
            End Try
        End If

        ' A parsed value of 0 counts the same as no reference at all.
        If nTrackRef = 0 Then
            Return FindInCaseReturnCodes.NotFound
        Else
            ' Found matterfile. let's set it visible!
            OpenFrameworkTrackReference(nTrackRef)
            Return FindInCaseReturnCodes.Success
        End If

    End Function

    ''' <summary>
    ''' Excel counterpart of FindWordInCase, same return codes and rules.
    ''' </summary>
    Private Function FindExcelInCase() As FindInCaseReturnCodes
        ' Same gates as the Word path; here one Try covers both the missing-application check and
        ' the workbook count.
        Dim oBook As Excel.Workbook = Nothing
        Try
            If moExcelApp Is Nothing OrElse moExcelApp.Workbooks.Count = 0 Then Return FindInCaseReturnCodes.NoOpenDocument
        Catch ex As Exception
            Return FindInCaseReturnCodes.DocumentError
        End Try
        Try
            oBook = moExcelApp.ActiveWorkbook
        Catch
        End Try
        If oBook Is Nothing Then Return FindInCaseReturnCodes.NoActiveDocument
        ' The workbook's properties are passed untyped and cast inside the shared helper.
        Return FindTrackReferenceInCase(oBook.CustomDocumentProperties, oBook.Name)
    End Function

    ''' <summary>
    ''' PowerPoint counterpart of FindWordInCase, same return codes and rules.
    ''' </summary>
    Private Function FindPowerPointInCase() As FindInCaseReturnCodes
        ' Mirrors the Excel method, using the presentation collection and the active presentation.
        Dim oPres As PowerPoint.Presentation = Nothing
        Try
            If moPowerPointApp Is Nothing OrElse moPowerPointApp.Presentations.Count = 0 Then Return FindInCaseReturnCodes.NoOpenDocument
        Catch ex As Exception
            Return FindInCaseReturnCodes.DocumentError
        End Try
        Try
            oPres = moPowerPointApp.ActivePresentation
        Catch
        End Try
        If oPres Is Nothing Then Return FindInCaseReturnCodes.NoActiveDocument
        Return FindTrackReferenceInCase(oPres.CustomDocumentProperties, oPres.Name)
    End Function

    ''' <summary>
    ''' The track reference is the EvlavelTrackReference property, else the digits after the last
    ''' "_" of the file name (as in FindWordInCase). 0 is NotFound; otherwise the host is asked to
    ''' open it.
    ''' </summary>
    Private Function FindTrackReferenceInCase(ByVal oProps As Object, ByVal sName As String) As FindInCaseReturnCodes
        ' The property is read and converted in one expression, so a missing property or a
        ' non-integer value throws and leaves 0.
        Dim nTrackRef As Integer = 0
        Try
            nTrackRef = CType(CType(oProps, Office.DocumentProperties)("EvlavelTrackReference").Value, Integer)
        Catch
        End Try
        If nTrackRef = 0 Then
            Try
                If sName.LastIndexOf(".") > -1 Then sName = sName.Substring(0, sName.LastIndexOf("."))
                ' When there is no underscore, LastIndexOf returns -1, so Substring(0) keeps the
                ' whole stem, which matches the Word path. The round-trip test on the next line
                ' then applies the same acceptance rule.
                sName = sName.Substring(sName.LastIndexOf("_") + 1)
                If CInt(Val(sName)).ToString = sName Then nTrackRef = CInt(Val(sName))
            Catch
            End Try
        End If
        If nTrackRef = 0 Then Return FindInCaseReturnCodes.NotFound
        OpenFrameworkTrackReference(nTrackRef)
        Return FindInCaseReturnCodes.Success
    End Function

    ''' <summary>
    ''' Asks the host to open a case document by raising the Open...FromTrackReference event that fits
    ''' the stored file's extension (GetExistingCaseDoc FILEPATH). When the file cannot be looked up or
    ''' its type is none of these, the event for the application this CaseDoc serves is raised.
    ''' </summary>
    Private Sub OpenFrameworkTrackReference(ByVal nTrackReference As Integer)
        ' The track reference replaces the {pTrackRef} placeholder in the GetExistingCaseDoc
        ' query. The extension of the first row's FILEPATH is upper-cased, so ".docx" matches
        ' ".DOCX". Any failure, such as no row being returned, leaves sExt empty and falls through
        ' to Case Else.
        Dim sExt As String = String.Empty
        Dim oKHData As KHData = Nothing
        Dim oDS As DataSet = Nothing
        Try
            oKHData = GetEvlavelDataObject()
            oDS = oKHData.FillDataSetFromStatementWithoutTransaction(New System.Resources.ResourceManager("IxdeRia.SQL", System.Reflection.Assembly.GetExecutingAssembly).GetString("GetExistingCaseDoc").Replace("{pTrackRef}", nTrackReference.ToString))
            sExt = Path.GetExtension(CStr(oDS.Tables(0).Rows(0)("FILEPATH"))).ToUpperInvariant
        Catch
        Finally
            If oDS IsNot Nothing Then oDS.Dispose()
            If oKHData IsNot Nothing Then oKHData.Dispose()
        End Try
        Select Case sExt
            Case ".PDF"
                RaiseEvent OpenPDFFromTrackReference(nTrackReference)
            Case ".DOC", ".DOCX", ".DOCM", ".DOT", ".DOTX", ".DOTM", ".RTF"
                RaiseEvent OpenWordDocumentFromTrackReference(nTrackReference)
            Case ".XLS", ".XLSX", ".XLSM", ".XLSB", ".XLT", ".XLTX", ".CSV"
                RaiseEvent OpenExcelDocumentFromTrackReference(nTrackReference)
            Case ".PPT", ".PPTX", ".PPTM", ".POT", ".POTX", ".PPS", ".PPSX"
                RaiseEvent OpenPowerpointDocumentFromTrackReference(nTrackReference)
            Case Else
                ' For an unknown or missing extension, the Word event is raised unless Word is
                ' absent and Excel or PowerPoint is set. For example, an Excel-only CaseDoc raises
                ' the Excel event, and a CaseDoc with no host set raises the Word event.
                If moWordApp Is Nothing AndAlso moExcelApp IsNot Nothing Then
                    RaiseEvent OpenExcelDocumentFromTrackReference(nTrackReference)
                ElseIf moWordApp Is Nothing AndAlso moPowerPointApp IsNot Nothing Then
                    RaiseEvent OpenPowerpointDocumentFromTrackReference(nTrackReference)
                Else
                    RaiseEvent OpenWordDocumentFromTrackReference(nTrackReference)
                End If
        End Select
    End Sub

End Class
