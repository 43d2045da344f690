' Saves the active Office document into the case store and handles the version checks and database
' bookkeeping around such saves. The save entry points pick whichever of the Word, Excel or
' PowerPoint application fields is set, fetch that application's active document and pass it to
' SaveDocumentToCase with a type label and a version flag. When no document can be reached they
' return small integer codes instead. CheckVersions guards against saving over a newer version: it
' compares the opened and last saved version numbers and, through CompareVersions, the stored
' files themselves. The shared routines write through a KHData object, recording template field
' cross-references, document text, access history and diary attachment flags.
Imports Microsoft.Office.Interop
Imports EvlavelData

Partial Public Class CaseDoc

#Region "Save Document"

    ''' <summary>
    ''' Delegates to the three-argument overload, passing False for its last parameter.
    ''' </summary>
    Private Function SavePowerPointDocument(ByRef nNewAzureTrackReference As Integer, _
                                        sNewVersionComment As String) As Boolean

        Return SavePowerPointDocument(nNewAzureTrackReference, _
                                  sNewVersionComment, _
                                  False)

    End Function

    ''' <summary>
    ''' Thin public entry point; nNewAzureTrackReference is ByRef so the track reference produced by
    ''' the save reaches the caller.
    ''' </summary>
    Public Function SaveToCase(bAsPDF As Boolean, _
                           ByRef nNewAzureTrackReference As Integer) As Integer

        Return SaveToCase2(bAsPDF, nNewAzureTrackReference)

    End Function

    ''' <summary>
    ''' Public entry point for saving the open document as a new version rather than to the case.
    ''' </summary>
    Public Function SaveAsVersion(ByRef nNewAzureTrackReference As Integer) As Integer

        Return SaveAsVersion2(nNewAzureTrackReference)

    End Function

    ''' <summary>
    ''' bAsPDF is forwarded, but the version flag is always False here, so this path saves to the
    ''' case and not as a version.
    ''' </summary>
    Friend Function SaveToCase2(bAsPDF As Boolean, _
                           ByRef nNewAzureTrackReference As Integer) As Integer

        ' Word is checked first, then Excel, then PowerPoint, and only the first open
        ' application is saved. The result is 6 when none is set.
        If moWordApp IsNot Nothing Then

            Return SaveWordToCase(False, _
                                  bAsPDF, _
                                  nNewAzureTrackReference)

        ElseIf moExcelApp IsNot Nothing Then

            Return SaveExcelToCase(False, _
                                   bAsPDF, _
                                   nNewAzureTrackReference)

        ElseIf moPowerPointApp IsNot Nothing Then

            Return SavePowerpointToCase(False, _
                                        bAsPDF, _
                                        nNewAzureTrackReference)
        Else

            Return 6

        End If

    End Function

    ''' <summary>
    ''' Mirrors SaveToCase2 in its application order and its code 6, but always passes bAsVersion
    ''' True and bAsPDF False, so a version is never saved as PDF.
    ''' </summary>
    Friend Function SaveAsVersion2(ByRef nNewAzureTrackReference As Integer) As Integer

        If moWordApp IsNot Nothing Then

            Return SaveWordToCase(True, _
                                  False, _
                                  nNewAzureTrackReference)

        ElseIf moExcelApp IsNot Nothing Then

            Return SaveExcelToCase(True, _
                                   False, _
                                   nNewAzureTrackReference)

        ElseIf moPowerPointApp IsNot Nothing Then

            Return SavePowerpointToCase(True, _
                                        False, _
                                        nNewAzureTrackReference)
        Else

            Return 6

        End If

    End Function

    ''' <summary>
    ''' Returns 3 when Word has no open documents, 4 when reading the document count throws, and 5
    ''' when the active document cannot be read; otherwise it returns the result of
    ''' SaveDocumentToCase.
    ''' </summary>
    Private Function SaveWordToCase(bAsVersion As Boolean, _
                                bAsPDF As Boolean, _
                                ByRef nNewAzureTrackReference As Integer) As Integer

        Dim wdoDoc As Word.Document
        Dim sDocName As String

        Try

            ' Reading Documents.Count can throw when the automation connection to Word is broken,
            ' which is why it sits in its own Try.
            If moWordApp.Documents.Count = 0 Then

                Return 3

            End If

        Catch ex As Exception

            Return 4

        End Try

        Try

            wdoDoc = moWordApp.ActiveDocument

        Catch ex As Exception

            Return 5

        End Try

        ' "Document1" is Word's default name for a new unsaved document and is passed to
        ' GetDocName as the second argument.
        sDocName = GetDocName(wdoDoc.Name, "Document1")

        ' A PDF save uses the four-argument SaveDocumentToCase call, so bAsVersion is not passed
        ' on that path.
        If bAsPDF Then

            Return SaveDocumentToCase(wdoDoc, sDocName, "PDF", nNewAzureTrackReference)

        Else

            Return SaveDocumentToCase(wdoDoc, sDocName, "Word", nNewAzureTrackReference, bAsVersion)

        End If

    End Function

    ''' <summary>
    ''' Same shape and return codes as SaveWordToCase, applied to the active Excel workbook with
    ''' "Book1" as the second argument to GetDocName.
    ''' </summary>
    Private Function SaveExcelToCase(bAsVersion As Boolean, _
                                 bAsPDF As Boolean, _
                                 ByRef nNewAzureTrackReference As Integer) As Integer

        Dim objWorkbook As Excel.Workbook
        Dim sDocName As String

        Try

            If moExcelApp.Workbooks.Count = 0 Then

                Return 3

            End If

        Catch ex As Exception

            Return 4

        End Try

        Try

            objWorkbook = moExcelApp.ActiveWorkbook

        Catch ex As Exception

            Return 5

        End Try

        sDocName = GetDocName(objWorkbook.Name, "Book1")

        If bAsPDF Then

            Return SaveDocumentToCase(objWorkbook, sDocName, "PDF", nNewAzureTrackReference)

        Else

            Return SaveDocumentToCase(objWorkbook, sDocName, "Excel", nNewAzureTrackReference, bAsVersion)

        End If

    End Function

    ''' <summary>
    ''' Same shape and return codes as SaveWordToCase, applied to the active PowerPoint presentation
    ''' with "Presentation1" as the second argument to GetDocName.
    ''' </summary>
    Private Function SavePowerpointToCase(bAsVersion As Boolean, _
                                      bAsPDF As Boolean, _
                                      ByRef nNewAzureTrackReference As Integer) As Integer

        Dim pptPresentation As PowerPoint.Presentation
        Dim sDocName As String

        Try

            If moPowerPointApp.Presentations.Count = 0 Then

                Return 3

            End If

        Catch ex As Exception

            Return 4

        End Try

        Try

            pptPresentation = moPowerPointApp.ActivePresentation

        Catch ex As Exception

            Return 5

        End Try

        sDocName = GetDocName(pptPresentation.Name, "Presentation1")

        If bAsPDF Then

            Return SaveDocumentToCase(pptPresentation, sDocName, "PDF", nNewAzureTrackReference)

        Else

            Return SaveDocumentToCase(pptPresentation, sDocName, "PowerPoint", nNewAzureTrackReference, bAsVersion)

        End If

    End Function

#End Region

#Region " Process Document Field "

    ''' <summary>
    ''' Splits a template field name into prefix, name, type and aggregate, then records the result
    ''' through ky_NETSPCreateSUFDocumentXRef. Example: "aud:Client.Date#Sum" gives prefix "aud:",
    ''' name "Client", type "Date" and aggregate "#Sum". The aggregate keeps its leading "#".
    ''' </summary>
    Public Shared Sub ProcessDocumentField(oKHD As KHData,
                                       sDocumentCode As String,
                                       sFieldName As String)


        Dim sPrefix As String = String.Empty
        Dim sFullName As String = String.Empty
        Dim sType As String = String.Empty
        Dim sAggregate As String = String.Empty

        ' The prefix tests are case-insensitive, but the prefix is cut from the original string,
        ' so "SYS:Name" is stored with prefix "SYS:".
        If sFieldName.IndexOf("sys:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            ' For "sys:", "date:" and "udf:" only the prefix is split off; type and aggregate stay
            ' empty.
            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)


        ElseIf sFieldName.IndexOf("date:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            sPrefix = sFieldName.Substring(0, 5)

            sFullName = sFieldName.Substring(5)


        ElseIf sFieldName.IndexOf("udf:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)


        ElseIf sFieldName.IndexOf("aud:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            ' For "aud:": with "Client.Date#Sum", sFullName starts as "Client.Date#Sum". The first
            ' "." is at index 6, so sType becomes "Date#Sum" and sFullName becomes "Client".
            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)

            If sFullName.IndexOf(".") > -1 Then

                sType = sFullName.Substring(sFullName.IndexOf(".") + 1)

                sFullName = sFullName.Substring(0, sFullName.IndexOf("."))

            Else

                sType = String.Empty

                sAggregate = String.Empty

            End If

            ' The "#" split runs on sType, so an aggregate is found only after a ".";
            ' "aud:Client#Sum" keeps "#Sum" inside the name.
            If sType.IndexOf("#") > -1 Then

                sAggregate = sType.Substring(sType.IndexOf("#"))

                sType = sType.Substring(0, sType.IndexOf("#"))

            Else

                sAggregate = String.Empty

            End If

        ElseIf sFieldName.IndexOf("can:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            ' "can:" fields are split in exactly the same way as "aud:" fields.
            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)

            If sFullName.IndexOf(".") > -1 Then

                sType = sFullName.Substring(sFullName.IndexOf(".") + 1)

                sFullName = sFullName.Substring(0, sFullName.IndexOf("."))

            Else

                sType = String.Empty

                sAggregate = String.Empty

            End If

            If sType.IndexOf("#") > -1 Then

                sAggregate = sType.Substring(sType.IndexOf("#"))

                sType = sType.Substring(0, sType.IndexOf("#"))

            Else

                sAggregate = String.Empty

            End If

        ElseIf sFieldName.IndexOf("lcn:", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then

            ' "lcn:" fields carry no type part: the type is fixed to "N/A", and the aggregate is
            ' split straight from the name, so "lcn:Matter#Count" gives "Matter" and "#Count".
            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)

            sType = "N/A"

            If sFullName.IndexOf("#") > -1 Then

                sAggregate = sFullName.Substring(sFullName.IndexOf("#"))

                sFullName = sFullName.Substring(0, sFullName.IndexOf("#"))

            End If

        ElseIf sFieldName.IndexOf(">") > -1 Then

            sFieldName = sFieldName.Substring(sFieldName.IndexOf(">") + 1).Trim

            ProcessDocumentField _
            (oKHD:=oKHD,
             sDocumentCode:=sDocumentCode,
             sFieldName:=sFieldName)

            Exit Sub


        Else

            ' The fallback takes the first four characters as the prefix and records nothing
            ' unless the fourth is ":". This lets other three-letter prefixes through, such as
            ' "abc:Field". A name shorter than four characters is not recorded either.
            If sFieldName.Length < 4 Then Exit Sub

            sPrefix = sFieldName.Substring(0, 4)

            sFullName = sFieldName.Substring(4)

            If sFieldName.Substring(3, 1) <> ":" Then

                Exit Sub

            End If

        End If

        If sPrefix = "aud:" Then

            sPrefix = "aud:"

        End If


        ' A bare prefix such as "sys:" leaves sFullName empty, so nothing is recorded.
        If Not String.IsNullOrEmpty(sPrefix) AndAlso
        Not String.IsNullOrEmpty(sFullName) Then

            ' The sizes are 5 for the prefix, wide enough for "date:", 12 for the type, 50 for the
            ' aggregate and 10 for the template code; the name parameter uses -1.
            Dim oPrefix As New OleDb.OleDbParameter _
            ("Prefix", OleDb.OleDbType.VarChar, 5)
            oPrefix.Value = sPrefix

            Dim oFullName As New OleDb.OleDbParameter _
            ("FullName", OleDb.OleDbType.VarChar, -1)
            oFullName.Value = sFullName

            Dim oType As New OleDb.OleDbParameter _
            ("Type", OleDb.OleDbType.VarChar, 12)
            oType.Value = sType

            Dim oAggregate As New OleDb.OleDbParameter _
            ("Aggregate", OleDb.OleDbType.VarChar, 50)
            oAggregate.Value = sAggregate

            Dim oDocCode As New OleDb.OleDbParameter _
            ("TemplateCode", OleDb.OleDbType.VarChar, 10)
            oDocCode.Value = sDocumentCode

            ' OleDb matches parameters by position rather than by name, so this array order must
            ' stay in step with the procedure's parameter order.
            Dim oParams(4) As OleDb.OleDbParameter
            oParams(0) = oPrefix
            oParams(1) = oFullName
            oParams(2) = oType
            oParams(3) = oAggregate
            oParams(4) = oDocCode


            oKHD.ExecuteNonQuery _
            (NonQueryText:="[dbo].[ky_NETSPCreateSUFDocumentXRef]",
             Params:=oParams)

        End If

    End Sub

#End Region

#Region " Dealing with Logging "
    ''' <summary>
    ''' Appends sText as given, with no line ending added, so callers must include their own
    ''' newlines. Any write failure is ignored so that logging never interrupts the caller.
    ''' </summary>
    Private Sub DoLog(bDoLogging As Boolean, _
                  sLogFile As String, _
                  sText As String)

        If bDoLogging Then

            Try

                System.IO.File.AppendAllText(sLogFile, sText)

            Catch ex As System.Exception

            End Try

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Convenience overload that passes True for bAllowToProceed, so the user is offered the choice
    ''' to continue instead of being refused outright.
    ''' </summary>
    Private Shared Function CheckVersions(nTrackRef As Integer) As Boolean

        Return CheckVersions(nTrackRef, True)

    End Function

    ''' <summary>
    ''' Copies both versions into separate temp folders, then compares them by length and, only when
    ''' the lengths match, by hash. If the files differ, it returns nRecovery when the versioning
    ''' comment on nVersion2 is "Recovered File". Any other outcome, including any exception, falls
    ''' through to nDifferent.
    ''' </summary>
    Private Shared Function CompareVersions(nTrackRef As Integer, _
                                            nVersion1 As Integer, _
                                            nVersion2 As Integer) As CompareVersionResult

        Dim strTempFile1 As String = String.Empty
        Dim strTempFile2 As String = String.Empty

        Dim strTempFolder As String = String.Empty
        Dim strTempFolder1 As String = String.Empty
        Dim strTempFolder2 As String = String.Empty

        Dim strSQL As String

        Try

            strTempFolder = System.IO.Path.GetTempPath()

            ' Make a sub folder within GetTempPath so that for example 
            ' a *.xls file can be renamed without damaging anything
            strTempFolder = System.IO.Path.Combine(path1:=strTempFolder, _
                            path2:=Date.Now.ToString("yyyyMMddHHmmssfff"))

            If System.IO.Directory.Exists(path:=strTempFolder) = False Then

                ' Create directory
                System.IO.Directory.CreateDirectory(path:=strTempFolder)

            End If

            ' Separate subfolders "1" and "2" let both copies keep the same file name without
            ' overwriting each other.
            strTempFolder1 = System.IO.Path.Combine(path1:=strTempFolder, path2:="1")

            If System.IO.Directory.Exists(path:=strTempFolder1) = False Then

                ' Create directory
                System.IO.Directory.CreateDirectory(path:=strTempFolder1)

            End If

            strTempFolder2 = System.IO.Path.Combine(path1:=strTempFolder, path2:="2")

            If System.IO.Directory.Exists(path:=strTempFolder2) = False Then

                ' Create directory
                System.IO.Directory.CreateDirectory(path:=strTempFolder2)

            End If

            strTempFile1 = KHNetworkSecurity.NetworkSecurity.FileCopyToFolder2(nTrackRef:=nTrackRef, _
                                                                             nVersion:=nVersion1, _
                                                                             strTempFolder:=strTempFolder1)

            strTempFile2 = KHNetworkSecurity.NetworkSecurity.FileCopyToFolder2(nTrackRef:=nTrackRef, _
                                                                             nVersion:=nVersion2, _
                                                                             strTempFolder:=strTempFolder2)

            ' The length check comes first so that hashing only runs on files that could be
            ' identical.
            If KHNetworkSecurity.NetworkSecurity.GetLength(strTempFile1) = KHNetworkSecurity.NetworkSecurity.GetLength(strTempFile2) Then

                If KHNetworkSecurity.NetworkSecurity.GetHash(strTempFile1) = KHNetworkSecurity.NetworkSecurity.GetHash(strTempFile2) Then

                    ' Returning here still runs the outer Finally, so the temp copies and folders
                    ' are removed on this path too.
                    Return CompareVersionResult.nIdentical

                End If

            End If

            ' The trackreference placeholder is replaced with the integer's text, so only digits
            ' reach the statement.
            strSQL = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] {trackreference}, ''"
            strSQL = strSQL.Replace(oldValue:="{trackreference}", _
                                    newValue:=nTrackRef.ToString)

            Dim oKHD As KHData = Nothing
            Dim dstWorking As DataSet = Nothing
            Dim strMessage As String = String.Empty


            Try

                oKHD = GetEvlavelDataObject()

                dstWorking = oKHD.FillDataSetFromStatementWithoutTransaction(StatementText:=strSQL)

                For Each oRow As Object In dstWorking.Tables(0).Rows

                    ' The rows are read late-bound, so the Version column is compared loosely with
                    ' the integer version numbers.
                    If oRow.item("Version") = nVersion1 Then

                        Try

                            Dim strComment As String = oRow.item("ShortComments").ToString

                        Catch ex As Exception

                        End Try

                    End If

                    ' Only the comment on nVersion2, the last saved version, decides the recovery
                    ' result; strMessage holds the last matching row's value.
                    If oRow.item("Version") = nVersion2 Then

                        Try

                            strMessage = oRow.item("ShortComments").ToString

                        Catch ex As Exception

                        End Try

                    End If

                Next


            Catch ex As System.Exception

            Finally

                If dstWorking IsNot Nothing Then

                    Try

                        dstWorking.Dispose()

                    Catch ex As Exception

                    End Try

                    dstWorking = Nothing

                End If

                If oKHD IsNot Nothing Then

                    Try

                        oKHD.Dispose()

                    Catch ex As Exception

                    End Try

                    oKHD = Nothing
                End If

            End Try


            If strMessage = "Recovered File" Then

                Return CompareVersionResult.nRecovery

            End If

        Catch ex As Exception

        Finally

            'Delete Temp File
            If Not String.IsNullOrEmpty(value:=strTempFile1) Then

                Try

                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(strFileName:=strTempFile1)

                Catch ex As System.Exception

                End Try

            End If

            If Not String.IsNullOrEmpty(value:=strTempFile2) Then

                Try

                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(strFileName:=strTempFile2)

                Catch ex As System.Exception

                End Try

            End If

            If Not String.IsNullOrEmpty(value:=strTempFolder1) Then

                Try

                    ' Guards against removing the system temp folder itself in case a path was
                    ' never extended.
                    If strTempFolder1 <> System.IO.Path.GetTempPath() AndAlso
                    System.IO.Directory.Exists(path:=strTempFolder1) Then

                        System.IO.Directory.Delete(path:=strTempFolder1)

                    End If

                Catch ex As System.Exception

                End Try

            End If

            If Not String.IsNullOrEmpty(value:=strTempFolder2) Then

                Try

                    If strTempFolder2 <> System.IO.Path.GetTempPath() AndAlso
                    System.IO.Directory.Exists(path:=strTempFolder2) Then

                        System.IO.Directory.Delete(path:=strTempFolder2)

                    End If

                Catch ex As System.Exception

                End Try

            End If

            If Not String.IsNullOrEmpty(value:=strTempFolder) Then

                Try

                    If strTempFolder <> System.IO.Path.GetTempPath() AndAlso
                    System.IO.Directory.Exists(path:=strTempFolder) Then

                        System.IO.Directory.Delete(path:=strTempFolder)

                    End If

                Catch ex As System.Exception

                End Try

            End If

        End Try

        Return CompareVersionResult.nDifferent

    End Function

    ''' <summary>
    ''' Returns True when saving may go ahead. Example: with version 3 opened and version 5 last
    ''' saved, the user is warned that the save becomes version 6. If the files of 3 and 5 are
    ''' identical, or 5 is marked as recovered, the save goes ahead without asking.
    ''' </summary>
    Private Shared Function CheckVersions(nTrackRef As Integer, _
                                          bAllowToProceed As Boolean) As Boolean

        Dim nLastOpened As Integer
        Dim nLastSaved As Integer
        Dim strHandler As String = String.Empty
        Dim strName As String = String.Empty

        ' When the opened version is not older than the last saved one, the method skips every
        ' check and returns True.
        nLastOpened = LastOpenedVersion(nTrackRef)


        nLastSaved = LastSavedVersion(nTrackRef)


        ' If you've opened an earlier version than the most recent one then you are going to
        ' save it the next version number (ie Version x has been opened out of version y so you 
        ' will save as version y plus one, even though y was by someone else
        If nLastOpened < nLastSaved Then

            strHandler = String.Empty

            strName = String.Empty

            Try

                ' LastUpdater fills strHandler and strName through ByRef parameters; a failure
                ' leaves them empty, which leads to the "yourself" wording below.
                LastUpdater(nTrackRef, _
                            strHandler, _
                            strName)

            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(value:=strName) Then

                strName = "yourself"

            End If

            ' In strict mode the user is told to save a new version first, and the method refuses
            ' without comparing the files.
            If bAllowToProceed = False Then

                MsgBox(Prompt:="This action can only be performed against the current version (" &
                            nLastSaved.ToString &
                            ") of this document" &
                            vbNewLine &
                            vbNewLine &
                           "You opened version " &
                           nLastOpened.ToString &
                           " of this document" &
                           vbNewLine &
                           vbNewLine &
                           "To make this the current version, please save the document as a New Version first",
                        Buttons:=vbExclamation,
                        Title:="Cannot perform this action")

                ' The CheckConnection event is raised on both refusal paths before returning
                ' False.
                RaiseEvent CheckConnection()

                Return False

            End If

            Select Case CompareVersions(nTrackRef:=nTrackRef, _
                                        nVersion1:=nLastOpened, _
                                        nVersion2:=nLastSaved)

                Case CompareVersionResult.nIdentical

                    Return True

                Case CompareVersionResult.nRecovery

                    Return True

                Case Else

                    ' The Yes/No prompt defaults to No, so pressing Enter cancels the save.
                    If MsgBox(Prompt:="You opened Version " &
                          nLastOpened.ToString() &
                          " of this document and you are about to save your changes as a New Version (" &
                          (nLastSaved + 1).ToString() &
                          ")" &
                          vbNewLine &
                           vbNewLine &
                          "The new version you're about to save may not include the changes between the version you opened and the last version that was saved to CaseVault by " &
                           strName &
                           vbNewLine &
                           vbNewLine &
                           "Are you sure you want to proceed?",
                      Buttons:=vbQuestion + vbYesNo + vbDefaultButton2,
                       Title:="This may undo some previous changes") = vbNo Then

                        RaiseEvent CheckConnection()

                        Return False

                    End If

            End Select

        End If

        Return True

    End Function

    ''' <summary>
    ''' Stores the text only when the data object reports error code 0 and the text is not empty;
    ''' all failures are swallowed.
    ''' </summary>
    Private Sub SetDocumentText(nTrackRef As Integer, _
                                sDocumentText As String)


        Dim oKHD As KHData = Nothing

        ' The existence check on sys.objects means the inner EXEC string only runs on databases
        ' that have ky_NETSPSetDocumentText.
        Dim strSQL As String = "IF EXISTS" & vbNewLine &
                                "  (SELECT TOP 1 1" & vbNewLine &
                                "     FROM sys.objects [SO]" & vbNewLine &
                                "    WHERE [SO].[name] = 'ky_NETSPSetDocumentText'" & vbNewLine &
                                "      AND [SO].[type] = 'P')" & vbNewLine &
                                "  BEGIN" & vbNewLine &
                                "    EXEC ('EXEC [dbo].[ky_NETSPSetDocumentText] %01, ''%02''')" & vbNewLine &
                                "  END"

        Try


            oKHD = GetEvlavelDataObject()

            If oKHD.KHErrorCode() = 0 Then

                If String.IsNullOrEmpty _
                    (sDocumentText) = False Then


                    ' The text sits inside a literal nested in another literal, so each quote is
                    ' doubled twice. For example, O'Neil becomes O''''Neil in the batch, O''Neil
                    ' inside the EXEC string, and O'Neil at the procedure.
                    strSQL = strSQL.Replace _
                        ("%01", nTrackRef.ToString).Replace _
                            ("%02", sDocumentText.Replace("'", "''''"))


                    oKHD.ExecuteStatement(strSQL, True)

                End If

            End If

        Catch ex As System.Exception

        Finally

            If oKHD IsNot Nothing Then

                Try
                    oKHD.Dispose()
                Catch

                End Try
                oKHD = Nothing

            End If
        End Try

    End Sub


    ''' <summary>
    ''' Adds an 'Updated' row to DiaryAttachmentAccess and sets the last access date and user on the
    ''' matching DiaryAttachments row, using the logged-on handler. StoreLastWriteTime then runs
    ''' even when the SQL step failed.
    ''' </summary>
    Private Shared Sub SetUpdated(nTrackReference As Integer, dDate As Date)

        Dim strSQL As String = "DECLARE @Handler        VARCHAR(10)" & vbNewLine &
        "DECLARE @TrackReference INT" & vbNewLine &
        "DECLARE @AccessDate     VARCHAR(17)" & vbNewLine &
        "DECLARE @COMMENT        VARCHAR(20)" & vbNewLine &
        vbNewLine &
         "SET @COMMENT = 'Updated'" & vbNewLine &
         "SET @Handler = '{handler}'" & vbNewLine &
        "SET @TrackReference = {trackreference}" & vbNewLine &
        "SET @AccessDate = '{date}'" & vbNewLine &
        vbNewLine &
        "INSERT" & vbNewLine &
        "  INTO [dbo].[DiaryAttachmentAccess]" & vbNewLine &
        "      ([TrackReference]," & vbNewLine &
        "       [Handler]," & vbNewLine &
        "       [AccessDate]," & vbNewLine &
        "       [Comment])" & vbNewLine &
        "VALUES(@TrackReference," & vbNewLine &
        "       @Handler," & vbNewLine &
        "       CONVERT(DATETIME, @AccessDate)," & vbNewLine &
        "       @COMMENT)" & vbNewLine &
        vbNewLine &
        "UPDATE [DAT]" & vbNewLine &
        "   SET [DAT].[LASTACCESSDATE] = CONVERT(DATETIME, @AccessDate)," & vbNewLine &
        "       [DAT].[LASTACCESSBY] = @Handler" & vbNewLine &
        "  FROM [dbo].[DiaryAttachments] [DAT]" & vbNewLine &
        " WHERE [DAT].[TrackReference] = @TrackReference"

        Dim oKHD As KHData = Nothing

        Try

            strSQL = strSQL.Replace(oldValue:="{handler}", _
                            newValue:=ComponentLogon.LogonHandler.sHandler.Replace("'", "''"))

            strSQL = strSQL.Replace(oldValue:="{trackreference}", _
                            newValue:=nTrackReference.ToString)

            ' The "yyyyMMdd HH:mm:ss" form is 17 characters, matching @AccessDate's VARCHAR(17).
            ' SQL Server reads the yyyyMMdd date form the same way whatever the session language
            ' is.
            strSQL = strSQL.Replace(oldValue:="{date}", _
                            newValue:=dDate.ToString(format:="yyyyMMdd HH:mm:ss"))


            oKHD = GetEvlavelDataObject()

            oKHD.ExecuteStatement(strSQL, True)

        Catch ex As System.Exception

        Finally

            If oKHD IsNot Nothing Then

                Try
                    oKHD.Dispose()
                Catch

                End Try
                oKHD = Nothing

            End If

        End Try

        Try

            ' Runs outside the database Try, so a failed insert or update does not stop the last
            ' write time from being stored.
            StoreLastWriteTime(nTrackReference, 0, dDate)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks the diary entry as having attachments when an entry with nActionID exists, then runs
    ''' the caller's strCDA statement. Returns True only when strCDA runs without throwing.
    ''' </summary>
    Private Shared Function CreateDiaryAttachmentFromStatement _
        (oKHD As KHData,
         nActionID As Integer,
         strCDA As String) As Boolean

        Dim bActionUpdated As Boolean = False
        Dim bInsertCDA As Boolean = False
        Dim strSQL As String

        Try

            strSQL = "SELECT COUNT(1) AS [TOTAL] " &
                               "FROM [dbo].[diary] WITH (NOLOCK) " &
                               "WHERE [ACTIONID] = %01"

            strSQL = strSQL.Replace(oldValue:="%01", _
                                  newValue:=nActionID.ToString)

            ' Handle the null value if the query has no results
            Dim dstCount As DataSet = Nothing

            Try

                dstCount = oKHD.FillDataSetFromStatementWithoutTransaction(strSQL)

                ' If the count query throws, bInsertCDA stays False: the flag is left unchanged,
                ' but strCDA still runs below.
                If dstCount.Tables(0).Rows(0).Item("TOTAL") > 0 Then

                    bInsertCDA = True

                End If

            Catch ex As Exception

            Finally

                If dstCount IsNot Nothing Then

                    Try

                        dstCount.Dispose()

                    Catch ex2 As Exception

                    End Try

                    dstCount = Nothing

                End If

            End Try

            If bInsertCDA = True Then

                strSQL = "UPDATE [DIA]" &
                         " SET [DIA].[ATTACHMENTS] = 'Y'" &
                         " FROM [dbo].[diary] [DIA]" &
                         " WHERE [DIA].[ACTIONID] = %01"

                strSQL = strSQL.Replace(oldValue:="%01",
                                      newValue:=nActionID.ToString)


                oKHD.ExecuteStatement(StatementText:=strSQL,
                                      WithTransaction:=True)

                bActionUpdated = True

            End If

            Dim bSucceeded As Boolean = False

            Dim dstResult As DataSet = Nothing
            ' A failure of strCDA is handled by this inner Try and returns False directly, so the
            ' outer handler's reset to 'N' is not reached on that path.
            Try

                oKHD.ExecuteStatement(StatementText:=strCDA,
                                      WithTransaction:=True)

                bSucceeded = True

            Catch ex As Exception

                bSucceeded = False

            Finally

                If dstResult IsNot Nothing Then

                    Try

                        dstResult.Dispose()

                    Catch ex2 As Exception

                    End Try

                    dstResult = Nothing

                End If

            End Try

            Return bSucceeded

        Catch ex As Exception

            ' The flag is reset only when an exception reaches this outer handler after the 'Y'
            ' update has run.
            If bActionUpdated = True Then

                Try

                    strSQL = "UPDATE [DIA]" &
                             " SET [DIA].[ATTACHMENTS] = 'N'" &
                             " FROM [dbo].[diary] [DIA]" &
                             " WHERE [DIA].[ACTIONID] = %01"

                    strSQL = strSQL.Replace(oldValue:="%01",
                                            newValue:=nActionID.ToString)

                    oKHD.ExecuteStatement(StatementText:=strSQL,
                                            WithTransaction:=True)

                Catch ex2 As Exception

                End Try

            End If

            Return False

        End Try


    End Function

End Class
