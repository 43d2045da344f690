' Finds out whether the Word document or Excel workbook open in the host application is already
' filed as a case document, and if so returns its matter code, action ID, track reference and
' version number through ByRef parameters. It first checks that a document is open, then connects
' to the data layer and confirms the handler exists. It reads the storage roots and tries two
' candidate track references: one from the document's custom properties and one parsed from the
' file name. A candidate counts only if the database has a row for it and the file it points to
' exists. Along the way it records the file's last write time in moTrackReferenceLastWriteTimeList
' and fills moAlreadyInCase, and the connection is closed at the CleanUp label on every path after
' it is opened.
Imports System.Collections.Generic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports EvlavelData
Imports System.Resources
Imports System.Reflection

Partial Public Class CaseDoc

#Region "Office Versioning Methods"

    ''' <summary>
    ''' All four outputs are reset to empty or zero first, and are only overwritten once a track
    ''' reference is confirmed, so a caller can test nTrackReference = 0 for "not filed". sError is
    ''' set only when the data object reports an error code on creation.
    ''' </summary>
    Private Sub DocumentVersionData(ByRef sMatterCode As String, ByRef nActionID As Integer, ByRef nTrackReference As Integer, ByRef nVersionNumber As Integer _
                                    , ByRef sError As String)
        Dim oKeyhouse As EvlavelData.KHData = Nothing
        Dim oDS As DataSet = Nothing
        Dim sSQL As String
        Dim sCode As String
        Dim sTeam As String
        sError = String.Empty
        Dim nError As Integer
        Dim sErrorText As String
        Dim nTestTrackReference As Integer = 0
        Dim oActiveDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oActiveWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim nDocActionID As Integer
        Dim sDocMatterCode As String = ""
        Dim nDocVersionNumber As Integer
        Dim sKHDFilePath As String = String.Empty

        sMatterCode = ""
        nActionID = 0
        nTrackReference = 0
        nVersionNumber = 0

        ' First check that we have a selection in Word.
        If Not Me.moWordApp Is Nothing Then
            ' Word is preferred over Excel when both references are set. A COM failure while
            ' counting documents, for example from a closed host, is treated like having no
            ' documents. These early exits come before any connection exists, so skipping CleanUp
            ' loses nothing.
            Try
                If Me.moWordApp.Documents.Count = 0 Then
                    Exit Sub
                End If
            Catch ex As Exception
                Exit Sub
            End Try
        ElseIf Not Me.moExcelApp Is Nothing Then
            Try
                If Me.moExcelApp.Workbooks.Count = 0 Then
                    Exit Sub
                End If
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        If Not Me.moWordApp Is Nothing Then
            Try
                ' Reading FullName here only probes that the active document is usable. If it
                ' throws, the method returns before any connection is made.
                oActiveDoc = moWordApp.ActiveDocument
                Dim sFullName As String = oActiveDoc.FullName
            Catch ex As Exception
                Return
            End Try
        ElseIf Not Me.moExcelApp Is Nothing Then
            Try
                oActiveWorkbook = moExcelApp.ActiveWorkbook
                Dim sFullName As String = oActiveWorkbook.FullName
            Catch ex As Exception
                Exit Sub
            End Try
        Else
            Exit Sub
        End If

        nDocVersionNumber = 0

        ' Named SQL texts (CreateSaveDocumentTemplateAction, GetExistingCaseDoc) are read from the
        ' embedded resource set of this assembly rather than written inline.
        Dim oResManager As ResourceManager = New ResourceManager("IxdeRia.SQL", Assembly.GetExecutingAssembly())
        sKHDErrorString = ""
        If Me.HasFramework = True Then
            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
        End If
        oKeyhouse = GetEvlavelDataObject()
        ' A positive KHErrorCode means the data object could not be used. The text is formatted as
        ' "code - message" and goes to both sKHDErrorString and sError, and control then falls
        ' through to CleanUp.
        If (oKeyhouse.KHErrorCode > 0) Then
            nError = oKeyhouse.KHErrorCode
            sErrorText = oKeyhouse.KHErrorCode().ToString() & " - " & oKeyhouse.KHError()
            sKHDErrorString = sErrorText
            KillConnection(oKeyhouse)
            sError = sErrorText
        Else
            If Me.HasFramework = True Then
                ' With the framework, the handler is looked up by the code the framework logon
                ' supplied. Without it, the lookup uses the data object's current logon name. In
                ' both cases single quotes are doubled before the value is spliced into the text.
                sSQL = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[code] = '{pCode}'"
                sSQL = sSQL.Replace("{pCode}", ComponentLogon.LogonHandler.sHandler.Replace("'", "''"))
            Else
                sSQL = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[logon] = '{pLogon}'"
                sSQL = sSQL.Replace("{pLogon}", oKeyhouse.CurrentLogon.Replace("'", "''"))
            End If
            sKHDErrorString = ""

            Try
                ' A failed query leaves oDS as Nothing. The whole document lookup is then skipped
                ' and only cleanup runs.
                oDS = oKeyhouse.FillDataSetFromStatementWithoutTransaction(sSQL)
            Catch ex As Exception
                'Do nothing
            End Try

            If oDS IsNot Nothing Then
                sKHDErrorString = ""
                Dim oDR As DataRow
                Try
                    ' When the handler query returns no row, Rows(0) throws and the GoTo jumps
                    ' straight to CleanUp without showing the login message.
                    oDR = oDS.Tables(0).Rows(0)
                    sCode = ""
                    sCode = CStr(oDR("code"))
                    sTeam = CStr(oDR("team"))

                Catch ex As Exception
                    GoTo CleanUp
                End Try

                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing

                ' An empty handler code, from a row whose code column is blank, is treated as a
                ' failed login. The user is told to log on in the main application and
                ' CheckConnection is raised for listeners.
                If String.IsNullOrEmpty(sCode) Then
                    ' Failed to log on to Keyhouse.

                    KillConnection(oKeyhouse)
                    MsgBox("Login to Keyhouse failed." & vbNewLine & vbNewLine & _
                            "Please log on the the main Keyhouse application before you use this functionality." & _
                            vbNewLine & vbNewLine & "Please Note: If Keyhouse gives you the option to link your login to your Windows ID, please check this option before using the Outlook Integration.", MsgBoxStyle.Exclamation, "Cannot login to Keyhouse")

                    RaiseEvent CheckConnection()
                Else
                    oKeyhouse.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                    Try
                        ' This statement's outcome does not affect the lookup. Any exception from
                        ' fetching or running it is swallowed.
                        sSQL = oResManager.GetString("CreateSaveDocumentTemplateAction")
                        oKeyhouse.ExecuteStatement(sSQL, True)
                    Catch
                    End Try

                    Dim nStorageError As Integer
                    Dim sStorageError As String
                    Dim sWorkNetRoot As String
                    Dim sCaseDocsRoot As String
                    Dim sWorkingNetwork As String
                    Dim sWorkingDrive As String

                    nStorageError = 0
                    sStorageError = ""
                    sWorkNetRoot = ""
                    sCaseDocsRoot = ""
                    sWorkingNetwork = ""
                    sWorkingDrive = ""
                    ' GetStorageValues fills the working drive letter, its network equivalent and
                    ' the network root used below to decide whether the open file lives in case
                    ' storage.
                    GetStorageValues(oKeyhouse, nStorageError, sStorageError, sWorkNetRoot, sCaseDocsRoot, sWorkingNetwork, sWorkingDrive, False)

                    ' The document is only looked up when GetStorageValues leaves nStorageError at 0.
                    ' Otherwise the outputs stay zero.
                    If nStorageError = 0 Then
                        oKeyhouse.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                        Dim sFullPath As String = ""
                        Dim nDocTrackReference As Integer = 0
                        Dim oDocProperties As Microsoft.Office.Core.DocumentProperties = Nothing
                        Dim oProperty As Microsoft.Office.Core.DocumentProperty

                        ' This block reduces the document's location to its bare file name, but
                        ' only when the file sits under sWorkNetRoot. Otherwise sFullPath ends up
                        ' empty and no track reference can be parsed from the name.
                        Try
                            If Not oActiveDoc Is Nothing Then
                                Try
                                    sFullPath = oActiveDoc.FullName
                                Catch

                                End Try
                            Else
                                If Not oActiveWorkbook Is Nothing Then
                                    Try
                                        sFullPath = oActiveWorkbook.FullName
                                    Catch

                                    End Try
                                End If
                            End If
                            If Not String.IsNullOrEmpty(sFullPath) Then
                                If sFullPath.Length > 1 Then
                                    ' A path on the mapped working drive is rewritten to its
                                    ' network form so it can be compared with sWorkNetRoot. For
                                    ' example, with sWorkingDrive "W", a path starting "w:" has
                                    ' those two characters replaced by sWorkingNetwork. The
                                    ' comparison ignores case.
                                    If sFullPath.Substring(0, 2).ToLower = (sWorkingDrive.ToLower & ":") Then
                                        sFullPath = sWorkingNetwork & sFullPath.Substring(2)
                                    End If
                                Else
                                    sFullPath = ""
                                End If
                            Else
                                sFullPath = ""
                            End If
                            If Not String.IsNullOrEmpty(sFullPath) Then
                                ' The length test guards the Substring below, which would throw if
                                ' the path were shorter than the root.
                                If sFullPath.Length < sWorkNetRoot.Length Then
                                    sFullPath = ""
                                End If
                            End If
                            If Not String.IsNullOrEmpty(sFullPath) Then
                                If sFullPath.Substring(0, sWorkNetRoot.Length).ToLower <> sWorkNetRoot.ToLower Then
                                    sFullPath = ""
                                End If
                            End If

                            ' Only a path that passed the root check is replaced by the document's
                            ' Name, which has no folder. The custom properties are read either
                            ' way, so the property-based track reference still works for files
                            ' outside storage.
                            If Not oActiveDoc Is Nothing Then
                                If Not sFullPath = "" Then
                                    sFullPath = oActiveDoc.Name
                                End If
                                Try
                                    oDocProperties = CType(oActiveDoc.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)
                                Catch
                                End Try
                            Else
                                If Not oActiveWorkbook Is Nothing Then
                                    If Not sFullPath = "" Then
                                        sFullPath = oActiveWorkbook.Name
                                    End If
                                    Try
                                        oDocProperties = CType(oActiveWorkbook.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)
                                    Catch
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            sFullPath = ""
                            nDocTrackReference = 0
                        End Try

                        Try
                            If Not oDocProperties Is Nothing Then
                                If oDocProperties.Count > 0 Then
                                    ' See if our property exists.
                                    oProperty = Nothing
                                    Try
                                        ' Item throws for a missing property name. The Catch turns
                                        ' that into Nothing, which the next test uses as "absent".
                                        oProperty = oDocProperties.Item("EvlavelVersionNumber")
                                    Catch

                                    End Try

                                    If oProperty Is Nothing Then
                                        ' Not present. Set as 0
                                        oDocProperties.Add("EvlavelVersionNumber", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "0")
                                        If Not oActiveDoc Is Nothing Then
                                            oActiveDoc.Saved = False
                                        Else
                                            If Not oActiveWorkbook Is Nothing Then
                                                oActiveWorkbook.Saved = False
                                            End If
                                        End If
                                    End If

                                    ' See if our property exists.
                                    If Not oProperty Is Nothing Then
                                        Marshal.ReleaseComObject(oProperty)
                                    End If
                                    oProperty = Nothing
                                    Try
                                        oProperty = oDocProperties.Item("EvlavelTrackReference")
                                    Catch

                                    End Try

                                    If Not oProperty Is Nothing Then
                                        Try
                                            ' A property value that cannot be converted to Integer
                                            ' leaves nDocTrackReference at 0, as if no property
                                            ' had been set.
                                            nDocTrackReference = CInt(oProperty.Value)
                                        Catch

                                        End Try
                                    Else
                                        ' Not present. Set as 0
                                        oDocProperties.Add("EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "0")
                                        If Not oActiveDoc Is Nothing Then
                                            oActiveDoc.Saved = False
                                        Else
                                            If Not oActiveWorkbook Is Nothing Then
                                                oActiveWorkbook.Saved = False
                                            End If
                                        End If
                                    End If
                                    If Not oProperty Is Nothing Then
                                        Marshal.ReleaseComObject(oProperty)
                                        oProperty = Nothing
                                    End If
                                Else
                                    ' Create Track Reference and Version Number Action properties.
                                    oDocProperties.Add("EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "0")
                                    oDocProperties.Add("EvlavelVersionNumber", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "0")

                                    If Not oActiveDoc Is Nothing Then
                                        oActiveDoc.Saved = False
                                    Else
                                        If Not oActiveWorkbook Is Nothing Then
                                            oActiveWorkbook.Saved = False
                                        End If
                                    End If
                                End If
                            End If
                            ' Get the track reference - assuming we were version specific.
                            If sFullPath.LastIndexOf(".") > -1 Then
                                sFullPath = sFullPath.Substring(0, sFullPath.LastIndexOf("."))
                            End If
                            If sFullPath.LastIndexOf("_") > -1 Then
                                sFullPath = sFullPath.Substring(sFullPath.LastIndexOf("_") + 1)
                                If Not String.IsNullOrEmpty(sFullPath) Then
                                    If sFullPath.Substring(0, 1) = "V" Then
                                        ' We have a version number. Slice that off the end.
                                        If Not oActiveDoc Is Nothing Then
                                            sFullPath = oActiveDoc.Name
                                        Else
                                            If Not oActiveWorkbook Is Nothing Then
                                                sFullPath = oActiveWorkbook.Name
                                            End If
                                        End If
                                        If sFullPath.LastIndexOf(".") > -1 Then
                                            sFullPath = sFullPath.Substring(0, sFullPath.LastIndexOf("."))
                                        End If
                                        If sFullPath.LastIndexOf("_") > -1 Then
                                            sFullPath = sFullPath.Substring(0, sFullPath.LastIndexOf("_"))
                                        End If

                                        If sFullPath.LastIndexOf("_") > -1 Then
                                            sFullPath = sFullPath.Substring(sFullPath.LastIndexOf("_") + 1)
                                            ' A segment is accepted only if it round-trips exactly
                                            ' through Val and CInt. "12345" passes, while "007"
                                            ' becomes "7" and "Letter" becomes "0", so both are
                                            ' rejected. An empty sFullPath gives "0" <> "" and is
                                            ' rejected too. A number too large for Integer throws
                                            ' in CInt before assignment, so the outer Catch leaves
                                            ' nTestTrackReference at 0.
                                            If CInt(Val(sFullPath)).ToString = sFullPath Then
                                                nTestTrackReference = CInt(Val(sFullPath))
                                            End If

                                        Else
                                            If CInt(Val(sFullPath)).ToString = sFullPath Then
                                                nTestTrackReference = CInt(Val(sFullPath))
                                            End If
                                        End If
                                    Else
                                        If CInt(Val(sFullPath)).ToString = sFullPath Then
                                            nTestTrackReference = CInt(Val(sFullPath))
                                        End If

                                    End If
                                End If
                            Else
                                If CInt(Val(sFullPath)).ToString = sFullPath Then
                                    nTestTrackReference = CInt(Val(sFullPath))
                                End If

                            End If

                        Catch ex As Exception
                            ' On any failure in the property or parsing work, the properties COM
                            ' object is released here. On success it is released just below.
                            ' Either way it does not outlive this block.
                            If Not oDocProperties Is Nothing Then
                                Marshal.ReleaseComObject(oDocProperties)
                                oDocProperties = Nothing
                            End If
                        End Try
                        If Not oDocProperties Is Nothing Then
                            Marshal.ReleaseComObject(oDocProperties)
                            oDocProperties = Nothing
                        End If
                        Dim nFound As Integer = 0

                        ' The track reference stored in the document properties is tried first. It
                        ' is confirmed only if GetExistingCaseDoc returns a row and the FILEPATH
                        ' in that row exists on storage according to FileExists.
                        If nDocTrackReference <> 0 Then
                            sSQL = oResManager.GetString("GetExistingCaseDoc")
                            sSQL = sSQL.Replace("{pTrackRef}", nDocTrackReference.ToString)
                            Try
                                oDS = oKeyhouse.FillDataSetFromStatementWithoutTransaction(sSQL)
                            Catch

                            End Try

                            If oDS IsNot Nothing Then
                                Try
                                    sKHDFilePath = CStr(oDS.Tables(0).Rows(0)("FILEPATH"))
                                    If KHNetworkSecurity.NetworkSecurity.FileExists(nDocTrackReference, 0, sKHDFilePath) = True Then
                                        nFound = 1
                                    End If
                                Catch ex As Exception
                                    'Do nothing
                                End Try
                            End If
                        End If
                        ' The number parsed from the file name is tried only when the property did
                        ' not confirm a filed document. It then replaces nDocTrackReference, so
                        ' the outputs reflect whichever candidate was confirmed.
                        If nFound = 0 Then
                            If Not nTestTrackReference = 0 Then
                                ' We have a track reference. Check it out,
                                nDocTrackReference = nTestTrackReference

                                sSQL = oResManager.GetString("GetExistingCaseDoc")
                                sSQL = sSQL.Replace("{pTrackRef}", nDocTrackReference.ToString)
                                Try
                                    ' The dataset from the first lookup may still be held, or it
                                    ' may be Nothing, in which case the Dispose call throws and
                                    ' the Catch ignores it.
                                    oDS.Dispose()
                                Catch

                                End Try
                                oDS = Nothing
                                Try
                                    oDS = oKeyhouse.FillDataSetFromStatementWithoutTransaction(sSQL)
                                Catch

                                End Try

                                If oDS IsNot Nothing Then
                                    Try
                                        sKHDFilePath = CStr(oDS.Tables(0).Rows(0)("FILEPATH"))
                                        If KHNetworkSecurity.NetworkSecurity.FileExists(nDocTrackReference, 0, sKHDFilePath) = True Then
                                            nFound = 1
                                        End If
                                    Catch

                                    End Try
                                End If

                            End If
                        End If

                        nDocActionID = 0

                        ' Once a document is confirmed, oDS still holds the GetExistingCaseDoc
                        ' result for the confirmed reference. Its first row fills the
                        ' DocAlreadyInCase object kept in moAlreadyInCase and supplies the matter
                        ' code and action ID.
                        If nFound > 0 Then
                            ' load it.
                            Dim oAlreadyInCase As New RalroRia.DocAlreadyInCase : moAlreadyInCase = oAlreadyInCase
                            Dim oCaseDR As DataRow

                            Try
                                oCaseDR = oDS.Tables(0).Rows(0)
                                With oAlreadyInCase
                                    .TrackReference = nDocTrackReference
                                    .DocumentPath = CStr(oCaseDR("FilePath"))
                                    .DocumentName = CStr(oCaseDR("DocumentName"))
                                    .DocumentClass = CStr(oCaseDR("DocumentClass"))
                                    .Action = CStr(oCaseDR("Action"))
                                    .MatterCode = CStr(oCaseDR("MatterCode"))
                                    .ClientName = CStr(oCaseDR("ClientName"))
                                    .MatterDescription = CStr(oCaseDR("MatterDescription"))
                                    Dim sDocumentName = CStr(oCaseDR("DocumentName"))
                                    Dim sDocClass = CStr(oCaseDR("DOCCLASS"))
                                    sDocMatterCode = CStr(oCaseDR("MatterCode"))
                                    Dim sClientCode = CStr(oCaseDR("ClientCode"))
                                    Try
                                        ' An ActionID that cannot be converted, such as a null
                                        ' column, leaves nDocActionID at 0 without abandoning the
                                        ' rest of the row.
                                        nDocActionID = CInt(oCaseDR("ActionID"))
                                    Catch

                                    End Try
                                End With
                                oCaseDR = Nothing
                                Try
                                    oDS.Dispose()
                                Catch

                                End Try
                                oDS = Nothing

                                ' The current version comes from a stored procedure keyed by the
                                ' track reference. If it returns no usable Version,
                                ' nDocVersionNumber stays 0.
                                sSQL = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] " & nDocTrackReference.ToString & ", ''"

                                Try
                                    oDS = oKeyhouse.FillDataSetFromStatementWithoutTransaction(sSQL)
                                Catch

                                End Try


                                If oDS IsNot Nothing Then
                                    Try
                                        nDocVersionNumber = CInt(oDS.Tables(0).Rows(0)("Version"))
                                    Catch ex As Exception
                                        ' Do nothing
                                    End Try
                                End If


                            Catch

                            End Try

                            Try
                                If Not oDS Is Nothing Then
                                    Try
                                        oDS.Dispose()
                                    Catch

                                    End Try
                                    oDS = Nothing
                                End If
                            Catch

                            End Try

                            ' The outputs are assigned even if reading the case row failed part
                            ' way. The track reference is then still returned, with whatever
                            ' matter code, action ID and version were read before the failure.
                            sMatterCode = sDocMatterCode
                            nActionID = nDocActionID
                            nTrackReference = nDocTrackReference
                            nVersionNumber = nDocVersionNumber

                            Dim oLastWriteTime As LastChangedInfo = Nothing

                            ' Item throws when the key is absent, or when the list has not been
                            ' created. Either way the Catch leaves oLastWriteTime as Nothing.
                            Try
                                ' The last-write cache is keyed by track reference. An existing
                                ' entry is updated in place, while a missing one is created
                                ' through StoreLastWriteTime.
                                oLastWriteTime = moTrackReferenceLastWriteTimeList.Item(nTrackReference)
                            Catch

                            End Try

                            If oLastWriteTime Is Nothing Then
                                Dim dWriteTime As Date
                                Try
                                    dWriteTime = KHNetworkSecurity.NetworkSecurity.FileGetLastWriteTime(nTrackReference, 0, sKHDFilePath)
                                    ' No cache entry is stored for a track reference of 0. In this
                                    ' branch that cannot occur, since only a non-zero reference
                                    ' can be confirmed.
                                    If Not nTrackReference = 0 Then
                                        StoreLastWriteTime(nTrackReference, nVersionNumber, dWriteTime)
                                    End If

                                Catch

                                End Try
                            Else
                                oLastWriteTime.VersionNumber = nVersionNumber
                                Try
                                    ' If reading the write time fails, the cached entry keeps its
                                    ' previous date but already carries the new version number.
                                    oLastWriteTime.LastWriteDate = KHNetworkSecurity.NetworkSecurity.FileGetLastWriteTime(nTrackReference, 0, sKHDFilePath)

                                Catch

                                End Try
                            End If

                        End If
                    End If
                End If
            End If
        End If

' CleanUp is reached by fall-through from every path after the data object is created, and by the
' GoTo when the handler row is missing. It disposes any leftover dataset and then closes and
' disposes the connection, ignoring failures in each step.
CleanUp:
        Try
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
            End If
        Catch

        End Try

        If Not oKeyhouse Is Nothing Then
            Try
                oKeyhouse.CloseConnection()
            Catch

            End Try

            Try
                oKeyhouse.Dispose()
            Catch

            End Try
        End If
        oKeyhouse = Nothing
    End Sub

#End Region

End Class
