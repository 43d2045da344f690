' Ties the active Word document to a stored case document record and writes the matching numbers
' into the document. DocumentVersionInfo signs on and finds the current handler. It then maps the
' document's path onto the storage root and reads or creates the EvlavelTrackReference and
' EvlavelVersionNumber custom properties. It takes a track reference from the property and another
' from the file name, checks each against the database by file path, and inserts DOCPROPERTY
' fields at the selection. ShowDocInfo takes matter, action, track and version values from
' DocumentVersionData, writes them into custom properties, refreshes every field, saves inside a
' folder access grant and shows the values in a DocProperties dialog. Both read the document's
' Saved flag first so that several exit paths can put it back after their own property edits.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports RalroRia
Imports ComponentLogon

Partial Public Class CaseDoc

    ''' <summary>
    ''' Returns True only after fields have been inserted at the selection. Each early exit, each
    ''' failed lookup, and a False from CheckVersions when the Saved flag could be read all return
    ''' False. bWithVersionNumber chooses between a track reference field alone and the track
    ''' reference field, a typed period and a version number field.
    ''' </summary>
    Public Function DocumentVersionInfo(bWithVersionNumber As Boolean) As Boolean
        Dim bReturnValue As Boolean = False

        ' Data access object for this call; it is closed and disposed before return, either in the
        ' error branch below or in the Finally block.
        Dim oHandlerData As EvlavelData.KHData = Nothing
        ' Starts at zero as an Integer; any nonzero value set below stops the remaining steps and
        ' leaves the result False.
        Dim lError As Integer

        Dim sError As String
        Dim sSQL As String
        Dim oResultData As DataSet = Nothing
        Dim sCode As String
        Dim sTeam As String
        Dim sWorkNetRoot As String
        Dim sClientCode As String
        ' Version read from the versioning procedure; it stays 0 when no stored record matches,
        ' and the inserted fields then carry 0.
        Dim lInternalVersionNumber As Integer
        ' Track reference read from the EvlavelTrackReference property; the database match on this
        ' value is tried first.
        Dim iTrackReference As Integer
        ' Track reference parsed from the file name; it is used only when the property gives 0 or
        ' its record's FILEPATH does not match the document.
        Dim iTestTrackReference As Integer
        ' Becomes 1 only when a looked-up record's FILEPATH equals the document's full name,
        ' ignoring case.
        Dim iRowCount As Integer
        Dim oDR As DataRow
        ' The Saved flag as found, and whether reading it succeeded; the flag is written back only
        ' if it was read.
        Dim bOriginallySaved As Boolean
        Dim bOriginallySavedGetOK As Boolean
        Dim oStrings As System.Resources.ResourceManager

        Dim oDPs As DocumentProperties
        Dim oDP As DocumentProperty

        ' Unmapped full name of the document, kept for the FILEPATH comparison while sDocFullPath
        ' is reshaped below.
        Dim sDocumentPath As String = ""
        Dim sWorkingNetwork As String
        Dim sDriveLetter As String
        Dim sDocFullPath As String
        Dim sDebug As String

        Dim oCurrentDocument As Microsoft.Office.Interop.Word.Document

        ' With no open document there is nothing to tag, so the method returns False before the
        ' data layer is touched.
        Try
            If moWordApp.Documents.Count = 0 Then Return False
        Catch ex As System.Exception
            Return False
        End Try

        Try
            ' Reading FullName checks that the active document is reachable; a failure here ends
            ' the call with False.
            oCurrentDocument = moWordApp.ActiveDocument
            sDebug = oCurrentDocument.FullName
        Catch ex As System.Exception
            Return False
        End Try

        bOriginallySavedGetOK = False
        bOriginallySaved = False
        ' Reading Saved can throw; the flag then counts as unknown and is never written back.
        Try
            bOriginallySaved = oCurrentDocument.Saved
            bOriginallySavedGetOK = True
        Catch ex As System.Exception
        End Try
        lInternalVersionNumber = 0
        ' The named SQL statements used below come from the assembly's IxdeRia.SQL resources.
        oStrings = New System.Resources.ResourceManager("IxdeRia.SQL", System.Reflection.Assembly.GetExecutingAssembly)

        sKHDErrorString = ""
        ' Under the framework the logon runs before the data object is requested.
        If HasFramework Then
            LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
        End If

        oHandlerData = GetEvlavelDataObject()
        ' A positive error code means no usable connection: the message is shown, the object is
        ' released, CheckConnection is raised and False is returned.
        If oHandlerData.KHErrorCode > 0 Then
            lError = oHandlerData.KHErrorCode
            sError = CStr(oHandlerData.KHErrorCode) & " - " & oHandlerData.KHError
            sKHDErrorString = sError
            If Not oHandlerData Is Nothing Then
                Try
                    oHandlerData.CloseConnection()
                Catch
                End Try
                Try
                    oHandlerData.Dispose()
                Catch
                End Try
            End If
            oHandlerData = Nothing
            MsgBox(sError)
            RaiseEvent CheckConnection()
            Return False
        End If

        ' No Return sits inside this block; control always falls through to the single Return
        ' after the Finally.
        Try
        If HasFramework Then
            ' The handler is looked up by its code under the framework, otherwise by the current
            ' logon. Single quotes in the value are doubled before substitution, so a value
            ' containing ' stays one string literal.
            sSQL = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[code] = '{pCode}'"
            sSQL = sSQL.Replace("{pCode}", ComponentLogon.LogonHandler.sHandler.Replace("'", "''"))
        Else
            sSQL = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[logon] = '{pLogon}'"
            sSQL = sSQL.Replace("{pLogon}", oHandlerData.CurrentLogon.Replace("'", "''"))
        End If
        sKHDErrorString = ""
        Try
            ' A failed query leaves oResultData as Nothing, which the next check turns into lError
            ' = 1.
            oResultData = oHandlerData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch ex As System.Exception
        End Try
        If oResultData Is Nothing Then
            lError = 1
            sError = String.Empty
            sKHDErrorString = sError
        Else
            sKHDErrorString = ""
            Try
                ' Only the first row is used; an empty table throws here and is turned into lError
                ' = 1 with no message.
                oDR = oResultData.Tables(0).Rows(0)
                sCode = ""
                sCode = CStr(oDR("code"))
                sTeam = CStr(oDR("team"))
            Catch ex As System.Exception
                lError = 1
                sError = String.Empty
                sKHDErrorString = sError
            End Try

            If lError = 0 Then
                Try
                    oResultData.Dispose()
                Catch ex As System.Exception
                End Try
                oResultData = Nothing
                ' An empty code means a handler row exists but its code is blank (ISNULL turns
                ' NULL into ''). The user is told to sign in, the connection is killed and
                ' CheckConnection is raised.
                If String.IsNullOrEmpty(sCode) Then
                    KillConnection(oHandlerData)
                    MsgBox("Login to Evlavel failed." & vbNewLine & vbNewLine & "Please log on the the main Evlavel application before you use this functionality." & vbNewLine & vbNewLine & "Please Note: If Evlavel gives you the option to link your login to your Windows ID, please check this option before using the Outlook Integration.", MsgBoxStyle.Exclamation, "Cannot login to Evlavel")
                    RaiseEvent CheckConnection()
                Else
                    ' The handler code is set on the data object before the template action
                    ' statement runs; a failure of that statement is ignored.
                    oHandlerData.CurrentHandlerCode = LogonHandler.sHandler
                    Try
                        sSQL = oStrings.GetString("CreateSaveDocumentTemplateAction")
                        oHandlerData.ExecuteStatement(sSQL, True)
                    Catch ex As System.Exception
                    End Try

                    '---------------------------------------------------------------------------------------
                    ' Patch 342758
                    ' Unclear as to when the useHandlerCache column was added but this line may not have
                    ' worked before it existed. For now default to not using HandlerCache
                    '---------------------------------------------------------------------------------------
                    lError = 0
                    sError = ""
                    ' The outputs of GetStorageValues start empty, so an unset value cannot carry
                    ' anything over into the path checks.
                    sWorkNetRoot = ""
                    sClientCode = ""
                    sWorkingNetwork = ""
                    sDriveLetter = ""
                    ' The path checks below depend on sWorkNetRoot, sWorkingNetwork and sDriveLetter as
                    ' set here. A nonzero lError skips straight to cleanup.
                    GetStorageValues(oHandlerData, lError, sError, sWorkNetRoot, sClientCode, sWorkingNetwork, sDriveLetter, False)

                    If lError = 0 Then
                        oHandlerData.CurrentHandlerCode = LogonHandler.sHandler
                        ' Both reference sources start empty or zero, so a document without usable
                        ' properties or name yields no reference.
                        sDocFullPath = ""
                        iTrackReference = 0
                        ' oDPs starts as Nothing so the release steps below can tell whether the
                        ' properties collection was obtained.
                        oDPs = Nothing

                        Try
                            If Not oCurrentDocument Is Nothing Then
                                Try
                                    sDocFullPath = oCurrentDocument.FullName
                                    sDocumentPath = sDocFullPath
                                Catch
                                    sDocumentPath = ""
                                End Try
                                If Not String.IsNullOrEmpty(sDocFullPath) Then
                                    ' A one-character path is dropped, because Substring(0, 2)
                                    ' needs at least two characters.
                                    If sDocFullPath.Length > 1 Then
                                        ' A path on the mapped drive is rewritten to its network
                                        ' form so that it can be compared with sWorkNetRoot. For
                                        ' example, with drive letter W and working network
                                        ' \\srv\share, W:\Cases\A_12.docx becomes
                                        ' \\srv\share\Cases\A_12.docx.
                                        If sDocFullPath.Substring(0, 2).ToLower = sDriveLetter.ToLower & ":" Then
                                            sDocFullPath = sWorkingNetwork & sDocFullPath.Substring(2)
                                        End If
                                    Else
                                        sDocFullPath = ""
                                    End If
                                Else
                                    sDocFullPath = ""
                                End If
                                'Must be longer than 'W:\Storage'
                                If Not String.IsNullOrEmpty(sDocFullPath) Then
                                    ' A path shorter than the root is cleared here, which also
                                    ' keeps the Substring in the root check below within range.
                                    If sDocFullPath.Length < sWorkNetRoot.Length Then
                                        sDocFullPath = ""
                                    End If
                                End If
                                If Not String.IsNullOrEmpty(sDocFullPath) Then
                                    ' Any path not starting with sWorkNetRoot (ignoring case) is
                                    ' cleared, so no version number is parsed from its name.
                                    If Not sDocFullPath.Substring(0, sWorkNetRoot.Length).ToLower = sWorkNetRoot.ToLower Then
                                        sDocFullPath = ""
                                    End If
                                End If
                                ' A path under the root is replaced by the bare file name, which
                                ' is all the parsing below needs; a rejected path stays empty and
                                ' nothing is parsed.
                                If Not sDocFullPath = "" Then
                                    sDocFullPath = oCurrentDocument.Name
                                End If
                                Try
                                    ' Custom properties are read even when the path was rejected,
                                    ' so the property reference still works for documents stored
                                    ' elsewhere.
                                    oDPs = oCurrentDocument.CustomDocumentProperties
                                Catch
                                End Try
                            End If
                        Catch ex As System.Exception
                            ' Any error above leaves no file name to parse.
                            sDocFullPath = ""
                            iTrackReference = 0

                        End Try
                        Try
                            If Not oDPs Is Nothing Then
                                ' When the collection is empty, both properties are created with
                                ' the value "0" and the document is marked unsaved; otherwise each
                                ' one is added only if missing.
                                If oDPs.Count > 0 Then
                                    oDP = Nothing
                                    Try
                                        ' Indexing a missing name throws, which leaves oDP as
                                        ' Nothing and leads to the Add below.
                                        oDP = oDPs("EvlavelVersionNumber")
                                    Catch
                                    End Try
                                    If oDP Is Nothing Then
                                        oDPs.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, "0")
                                        oCurrentDocument.Saved = False
                                    End If
                                    oDP = Nothing

                                    Try
                                        oDP = oDPs("EvlavelTrackReference")
                                    Catch
                                    End Try
                                    If Not oDP Is Nothing Then
                                        Try
                                            ' A value that is not a whole number leaves
                                            ' iTrackReference at 0, so only the file name can
                                            ' supply a reference.
                                            iTrackReference = CInt(oDP.Value)
                                        Catch
                                        End Try
                                    Else
                                        oDPs.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, "0")
                                        oCurrentDocument.Saved = False

                                    End If
                                    If Not oDP Is Nothing Then
                                        Marshal.ReleaseComObject(oDP)
                                        oDP = Nothing
                                    End If
                                Else
                                    oDPs.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, "0")
                                    oDPs.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, "0")
                                    oCurrentDocument.Saved = False

                                End If
                            End If
                            ' The reference is the last underscore-separated part of the name
                            ' without its extension, e.g. Letter_1234.docx gives 1234.
                            If sDocFullPath.LastIndexOf(".") > -1 Then
                                sDocFullPath = sDocFullPath.Substring(0, sDocFullPath.LastIndexOf("."))
                            End If
                            If sDocFullPath.LastIndexOf("_") > -1 Then
                                sDocFullPath = sDocFullPath.Substring(sDocFullPath.LastIndexOf("_") + 1)
                            End If

                            If Not String.IsNullOrEmpty(sDocFullPath) Then
                                ' A part starting with V is treated as a suffix, so the reference
                                ' is the part before it. For example, Letter_1234_V2.docx becomes
                                ' Letter_1234_V2, then Letter_1234, then 1234; Letter_V2.docx
                                ' leaves no part and yields nothing.
                                If sDocFullPath.Substring(0, 1) = "V" Then

                                    If oCurrentDocument Is Nothing = False Then
                                        sDocFullPath = oCurrentDocument.Name
                                    End If
                                    If sDocFullPath.LastIndexOf(".") > -1 Then
                                        sDocFullPath = sDocFullPath.Substring(0, sDocFullPath.LastIndexOf("."))
                                    End If
                                    If sDocFullPath.LastIndexOf("_") > -1 Then
                                        sDocFullPath = sDocFullPath.Substring(0, sDocFullPath.LastIndexOf("_"))
                                    End If
                                    If sDocFullPath.LastIndexOf("_") > -1 Then
                                        sDocFullPath = sDocFullPath.Substring(sDocFullPath.LastIndexOf("_") + 1)
                                        ' Round-tripping through Val and CInt accepts only plain
                                        ' integers: 1234 passes, while 0123, 12a or an empty part
                                        ' do not. A number too large for Integer throws and lands
                                        ' in the Catch below.
                                        If CInt(Val(sDocFullPath)).ToString = sDocFullPath Then
                                            iTestTrackReference = CInt(Val(sDocFullPath))
                                        End If
                                    End If
                                Else
                                    If CInt(Val(sDocFullPath)).ToString = sDocFullPath Then
                                        iTestTrackReference = CInt(Val(sDocFullPath))
                                    End If
                                End If

                            End If

                        Catch ex As System.Exception
                            ' On any parse or property error the properties object is released.
                            ' iTestTrackReference keeps whatever it had reached.
                            If Not oDPs Is Nothing Then
                                Marshal.ReleaseComObject(oDPs)
                                oDPs = Nothing
                            End If

                        End Try

                        ' On the normal path the properties collection is released here; the Catch
                        ' above handles the error path.
                        If Not oDPs Is Nothing Then
                            Marshal.ReleaseComObject(oDPs)
                            oDPs = Nothing
                        End If
                        iRowCount = 0
                        ' The property reference is checked first with GetExistingCaseDoc. Its
                        ' record counts only if the record's FILEPATH equals the document's full
                        ' name, so a stored reference that points at another file fails the test.
                        If Not iTrackReference = 0 Then
                            'Get the track reference as stored in Version number and see if the doc path matches.
                            sSQL = oStrings.GetString("GetExistingCaseDoc")
                            sSQL = sSQL.Replace("{pTrackRef}", iTrackReference.ToString)
                            Try
                                oResultData = oHandlerData.FillDataSetFromStatementWithoutTransaction(sSQL)
                            Catch
                            End Try

                            Try
                                ' A missing table, row or column throws and leaves iRowCount at 0.
                                If oResultData.Tables(0).Rows(0)("FILEPATH").ToString.ToLower = sDocumentPath.ToLower Then
                                    iRowCount = 1
                                End If
                            Catch
                            End Try
                        End If
                        If iRowCount = 0 Then
                            ' The file name reference is tried only when the property gave no
                            ' match, and it replaces iTrackReference even if this lookup fails as
                            ' well.
                            If Not iTestTrackReference = 0 Then
                                iTrackReference = iTestTrackReference
                                sSQL = oStrings.GetString("GetExistingCaseDoc")
                                sSQL = sSQL.Replace("{pTrackRef}", iTrackReference.ToString)
                                Try
                                    oResultData.Dispose()
                                Catch
                                End Try
                                oResultData = Nothing
                                Try
                                    oResultData = oHandlerData.FillDataSetFromStatementWithoutTransaction(sSQL)
                                Catch
                                End Try
                                Try
                                    If oResultData.Tables(0).Rows(0)("FILEPATH").ToString.ToLower = sDocumentPath.ToLower Then
                                        iRowCount = 1
                                    End If
                                Catch ex As System.Exception
                                End Try
                            End If
                        End If

                        ' Not binds after the comparison, so the second test equals
                        ' bOriginallySavedGetOK. If CheckVersions is False and Saved was read,
                        ' Saved is restored to hide the property edits and nothing is inserted. If
                        ' Saved could not be read, fields are inserted even when CheckVersions is
                        ' False.
                        If Not CheckVersions(iTrackReference, False) AndAlso Not bOriginallySavedGetOK = False Then
                            oCurrentDocument.Saved = bOriginallySaved
                        Else
                            Dim oDocLinkData As DocAlreadyInCase

                            Dim sDocName As String
                            Dim sDocClass As String
                            Dim sMatterCode As String
                            Dim lActionID As Integer
                            '
                            If Not iRowCount = 0 Then
                                ' moAlreadyInCase refers to the same object before it is filled,
                                ' so if a column read fails it holds only the values set up to
                                ' that point.
                                oDocLinkData = New DocAlreadyInCase : moAlreadyInCase = oDocLinkData
                                Try
                                    oDR = oResultData.Tables(0).Rows(0)
                                    oDocLinkData.TrackReference = iTrackReference
                                    oDocLinkData.DocumentPath = CStr(oDR("FilePath"))
                                    oDocLinkData.DocumentName = CStr(oDR("DocumentName"))
                                    oDocLinkData.DocumentClass = CStr(oDR("DocumentClass"))
                                    oDocLinkData.Action = CStr(oDR("Action"))
                                    oDocLinkData.MatterCode = CStr(oDR("MatterCode"))
                                    oDocLinkData.ClientName = CStr(oDR("ClientName"))
                                    oDocLinkData.MatterDescription = CStr(oDR("MatterDescription"))
                                    sDocName = CStr(oDR("DocumentName"))
                                    sDocClass = CStr(oDR("DOCCLASS"))
                                    sMatterCode = CStr(oDR("MatterCode"))
                                    ' sClientCode is overwritten here with the client code from
                                    ' the matched record.
                                    sClientCode = CStr(oDR("ClientCode"))
                                    Try
                                        lActionID = CInt(oDR("ActionID"))
                                    Catch
                                    End Try
                                    oDR = Nothing
                                    Try
                                        oResultData.Dispose()
                                    Catch
                                    End Try
                                    oResultData = Nothing
                                    ' The procedure is called with the track reference and an
                                    ' empty second argument; the Version column of its first row
                                    ' gives the version number, otherwise it stays 0.
                                    sSQL = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] " + iTrackReference.ToString + ", ''"
                                    Try
                                        oResultData = oHandlerData.FillDataSetFromStatementWithoutTransaction(sSQL)
                                        oDR = oResultData.Tables(0).Rows(0)
                                        Try
                                            lInternalVersionNumber = CInt(oDR("Version"))
                                        Catch
                                        End Try
                                        oDR = Nothing
                                    Catch
                                    End Try
                                    Try
                                        oResultData.Dispose()
                                    Catch
                                    End Try
                                    oResultData = Nothing

                                Catch ex As System.Exception
                                End Try

                                ' Fields go in at the current selection, replacing nothing outside
                                ' it; the two branches differ only in whether the version part
                                ' follows.
                                If Not bWithVersionNumber Then
                                    Dim oFields As Fields
                                    Dim oFieldRange As Microsoft.Office.Interop.Word.Range
                                    Dim oFieldType, oFieldText As Object
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    ' The number follows the property name inside the field code
                                    ' text, e.g. DOCPROPERTY EvlavelTrackReference 1234.
                                    oFieldText = "DOCPROPERTY EvlavelTrackReference " + iTrackReference.ToString
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                Else
                                    Dim oFields As Fields
                                    Dim oFieldRange As Microsoft.Office.Interop.Word.Range
                                    Dim oFieldType, oFieldText As Object
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    oFieldText = "DOCPROPERTY EvlavelTrackReference " + iTrackReference.ToString
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                    ' TypeText places the period at the selection, and the
                                    ' selection is read again so the version field follows the
                                    ' period.
                                    oCurrentDocument.Application.Selection.TypeText(".")
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    oFieldText = "DOCPROPERTY EvlavelVersionNumber " + lInternalVersionNumber.ToString
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                End If
                                'END Of DocLink
                            Else
                                ' Without a matched record the same layout is inserted with 0 in
                                ' place of both numbers.
                                If Not bWithVersionNumber Then
                                    Dim oFields As Fields
                                    Dim oFieldRange As Microsoft.Office.Interop.Word.Range
                                    Dim oFieldType, oFieldText As Object
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    oFieldText = "DOCPROPERTY EvlavelTrackReference 0"
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                Else
                                    Dim oFields As Fields
                                    Dim oFieldRange As Microsoft.Office.Interop.Word.Range
                                    Dim oFieldType, oFieldText As Object
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    oFieldText = "DOCPROPERTY EvlavelTrackReference 0"
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                    oCurrentDocument.Application.Selection.TypeText(".")
                                    oFields = oCurrentDocument.Application.Selection.Fields
                                    oFieldRange = oCurrentDocument.Application.Selection.Range
                                    oFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty
                                    oFieldText = "DOCPROPERTY EvlavelVersionNumber 0"
                                    oFields.Add(oFieldRange, oFieldType, oFieldText, True)
                                End If

                            End If
                            '--------------------------------------------------------
                            bReturnValue = True

                        End If
                    End If
                End If
            End If
        End If

        ' Runs on every path past the data object check, also when Word refuses a field, so the
        ' DataSet and connection are always released here.
        Finally
        If Not oResultData Is Nothing Then
            Try
                oResultData.Dispose()
            Catch
            End Try
            oResultData = Nothing
        End If

        If Not oHandlerData Is Nothing Then
            Try
                oHandlerData.CloseConnection()
            Catch
            End Try
            Try
                oHandlerData.Dispose()
            Catch
            End Try
        End If
        oHandlerData = Nothing
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Does nothing when no document is open or the active one cannot be read. Otherwise it writes
    ''' the values from DocumentVersionData into custom properties, refreshes fields, saves and
    ''' shows the values in DocProperties. The dialog appears only when a matter reference came back
    ''' and the properties collection could be read.
    ''' </summary>
    Public Sub ShowDocInfo()
        Dim oCurrentDocument As Microsoft.Office.Interop.Word.Document
        Dim oRange As Microsoft.Office.Interop.Word.Range
        Dim sMatterRef As String

        Try
            If moWordApp.Documents.Count = 0 Then Exit Sub
        Catch ex As System.Exception
            Exit Sub
        End Try

        Try
            oCurrentDocument = moWordApp.ActiveDocument
        Catch ex As System.Exception
            Exit Sub
        End Try

        'THE NEW BIT START =====================================================
        If Not oCurrentDocument Is Nothing Then
            sMatterRef = ""
            Dim iVersion As Integer
            Dim iTrackReference As Integer
            Dim iActionID As Integer
            Dim sError As String
            iVersion = 0
            iTrackReference = 0
            iActionID = 0
            sError = String.Empty
            Dim bOriginalSaveStatus As Boolean
            Dim bSaveStatusGetOK As Boolean
            ' Saved defaults to True but is written back only when reading it succeeded.
            bOriginalSaveStatus = True
            bSaveStatusGetOK = False
            Try
                bOriginalSaveStatus = oCurrentDocument.Saved
                bSaveStatusGetOK = True
            Catch
            End Try

            ' The four values start empty or 0 and are read after this call, so they hold whatever
            ' DocumentVersionData leaves in them.
            DocumentVersionData(sMatterRef, iActionID, iTrackReference, iVersion, sError)
            ' An empty matter reference ends the routine with the Saved flag put back and no
            ' dialog.
            If String.IsNullOrEmpty(sMatterRef) Then
                If bSaveStatusGetOK Then
                    oCurrentDocument.Saved = bOriginalSaveStatus
                End If
            Else
                Dim oDPs As DocumentProperties = Nothing
                Try
                    If Not oCurrentDocument Is Nothing Then
                        Try
                            oDPs = CType(oCurrentDocument.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)
                        Catch
                        End Try
                    End If
                Catch
                End Try
                ' Without a properties collection nothing is written, the flag is restored and no
                ' dialog is shown.
                If oDPs Is Nothing Then
                    If bSaveStatusGetOK Then
                        oCurrentDocument.Saved = bOriginalSaveStatus
                    End If
                Else
                    ' Each property is added if missing, otherwise overwritten, and each change
                    ' marks the document unsaved. Track reference and version are written only
                    ' when nonzero, so a 0 leaves any stored value untouched.
                    If Not sMatterRef = "" Then
                        Dim oDP As DocumentProperty
                        oDP = Nothing
                        Try
                            oDP = oDPs("EvlavelMatterReference")
                        Catch
                        End Try
                        If oDP Is Nothing Then
                            oDPs.Add("EvlavelMatterReference", False, MsoDocProperties.msoPropertyTypeString, sMatterRef)
                        Else
                            oDP.Value = sMatterRef
                        End If
                        oCurrentDocument.Saved = False
                        If Not oDP Is Nothing Then
                            Marshal.ReleaseComObject(oDP)
                            oDP = Nothing
                        End If
                    End If
                    If Not iTrackReference = 0 Then
                        Dim oDP As DocumentProperty
                        oDP = Nothing
                        Try
                            oDP = oDPs("EvlavelTrackReference")
                        Catch
                        End Try
                        If oDP Is Nothing Then
                            oDPs.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, iTrackReference.ToString)
                        Else
                            oDP.Value = iTrackReference.ToString
                        End If
                        oCurrentDocument.Saved = False
                        If Not oDP Is Nothing Then
                            Marshal.ReleaseComObject(oDP)
                            oDP = Nothing
                        End If
                    End If
                    If Not iVersion = 0 Then
                        Dim oDP As DocumentProperty
                        oDP = Nothing
                        Try
                            oDP = oDPs("EvlavelVersionNumber")
                        Catch
                        End Try
                        If oDP Is Nothing Then
                            oDPs.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, iVersion.ToString)
                        Else
                            oDP.Value = iVersion.ToString
                        End If
                        oCurrentDocument.Saved = False
                        If Not oDP Is Nothing Then
                            Marshal.ReleaseComObject(oDP)
                            oDP = Nothing

                        End If
                    End If
                    oRange = Nothing
                    Try
                        ' Fields are updated in the first range of each story type. For stories
                        ' other than the main text, the NextStoryRange chain reaches that type's
                        ' further ranges, such as headers of later sections. An error anywhere
                        ' stops the remaining updates without notice.
                        For Each oRange In oCurrentDocument.StoryRanges
                            'for all the stories in the document
                            oRange.Fields.Update()
                            If oRange.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory Then
                                While Not oRange.NextStoryRange Is Nothing
                                    oRange = oRange.NextStoryRange
                                    oRange.Fields.Update()
                                    ' Only updates in these chained ranges mark the document
                                    ' unsaved here; the update of each first range does not set
                                    ' the flag.
                                    oCurrentDocument.Saved = False
                                End While
                            End If
                        Next
                    Catch
                    End Try
                    oRange = Nothing
                    Try
                        ' Folder access is requested around the save and revoked afterwards; a
                        ' failure of either call is ignored.
                        KHNetworkSecurity.NetworkSecurity.FileGetFolderAccess(oCurrentDocument.FullName)
                    Catch ex As System.Exception
                    End Try
                    Try
                        ' A read-only document is not saved; its flag is restored, or forced to
                        ' True if unknown, so the property edits do not leave it marked as
                        ' changed.
                        If oCurrentDocument.ReadOnly = True Then
                            If bSaveStatusGetOK Then
                                oCurrentDocument.Saved = bOriginalSaveStatus
                            Else
                                oCurrentDocument.Saved = True
                            End If
                        Else
                            ' After the save the original flag is restored, so a document that was
                            ' unsaved beforehand still shows as changed.
                            oCurrentDocument.Save()
                            If bSaveStatusGetOK Then
                                oCurrentDocument.Saved = bOriginalSaveStatus
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        KHNetworkSecurity.NetworkSecurity.FileRevokeFolderAccess(oCurrentDocument.FullName)
                    Catch
                    End Try

                    'THE NEW BIT END =====================================================
                    Dim oDocProperties As DocProperties
                    ' The dialog gets the same four values that were written into the properties;
                    ' it is modal and is disposed once closed.
                    oDocProperties = New DocProperties(sMatterRef, iActionID, iTrackReference, iVersion)
                    oDocProperties.ShowDialog()
                    oDocProperties.Dispose()
                End If
            End If
        End If
    End Sub

End Class
