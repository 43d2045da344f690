' Holds the add-in's shared settings and helper routines. The auto-save mode and interval are read
' once from the current user's KHFramework registry key and cached in shared fields, where a
' negative value means not yet read. The setters update the cache, attempt the registry write and
' then raise AutoSaveSettingChanged. Registry keys are only opened and never created, so missing
' keys quietly fall back to defaults. The database version is read once through a KHData object
' and a resource query, cached, and checked by IsDBCompatible against a fixed minimum. The
' remaining helpers build temp folders and file names, and SaveDocument passes the save to the
' routine for whichever Office application object is set.
Imports System.IO
Imports KHNetworkSecurity
Imports System.Resources
Imports EvlavelData
Imports KHNetDocGen
Imports Microsoft.Office.Interop
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports RalroRia

Partial Public Class CaseDoc

    ''' <summary>
    ''' Reads the mode once from the OfficeAddinAutoSave value and caches it in mnAutoSave, where -1
    ''' means not yet read. Only the exact strings Never and Evlavel select those modes. Standard,
    ''' any other text, a missing value and any registry failure all end as Standard, and that
    ''' result is cached, so the registry is not read again in this process.
    ''' </summary>
    Public Shared Property AutoSave() As AutoSaveSettings
        Get
            If mnAutoSave = -1 Then
                Dim oSoftwareKey As RegistryKey = Nothing
                Dim oEvlavelKey As RegistryKey = Nothing
                Dim oKHFrameworkKey As RegistryKey = Nothing
                Try
                    Try
                        ' A failure here leaves oSoftwareKey Nothing, so the next line throws and the
                        ' outer Catch leads to the default below.
                        oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch
                    End Try
                    ' The keys are only opened, never created. If Evlavel or KHFramework is
                    ' absent, OpenSubKey returns Nothing and the following call throws into the
                    ' Catch.
                    oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", True)
                    oKHFrameworkKey = oEvlavelKey.OpenSubKey("KHFramework", True)
                    Dim oValue As Object = oKHFrameworkKey.GetValue("OfficeAddinAutoSave", "Standard")
                    ' oValue is an Object, so each Case compares it with a string at run time. A
                    ' value stored under another registry type either matches neither case or
                    ' throws into the Catch, and so also ends as Standard.
                    Select Case oValue
                        Case "Never"
                            mnAutoSave = AutoSaveSettings.Never
                        Case "Evlavel"
                            mnAutoSave = AutoSaveSettings.Evlavel
                        Case Else
                            ' Leave mnAutoSave = -1
                    End Select

                Catch
                Finally
                    If oKHFrameworkKey IsNot Nothing Then
                        Try
                            oKHFrameworkKey.Dispose()
                        Catch
                        End Try
                        oKHFrameworkKey = Nothing
                    End If
                    If oEvlavelKey IsNot Nothing Then
                        Try
                            oEvlavelKey.Dispose()
                        Catch
                        End Try
                        oEvlavelKey = Nothing
                    End If
                    If oSoftwareKey IsNot Nothing Then
                        Try
                            oSoftwareKey.Dispose()
                        Catch
                        End Try
                        oSoftwareKey = Nothing
                    End If
                End Try
                If mnAutoSave = -1 Then
                    ' Set deafult if AutoSave setting failed
                    mnAutoSave = AutoSaveSettings.Standard
                End If
            End If
            ' Maps the cached integer back to the enum, so any stored number other than Never or
            ' Evlavel is reported as Standard.
            If mnAutoSave = AutoSaveSettings.Never Then
                Return AutoSaveSettings.Never
            ElseIf mnAutoSave = AutoSaveSettings.Evlavel Then
                Return AutoSaveSettings.Evlavel
            Else
                Return AutoSaveSettings.Standard
            End If
        End Get
        Set(value As AutoSaveSettings)
            ' The cache is updated before the registry write. The new mode therefore takes effect
            ' in this process even when the write fails. Values outside the enum are normalised to
            ' Standard.
            Select Case value
                Case AutoSaveSettings.Never
                    mnAutoSave = AutoSaveSettings.Never
                Case AutoSaveSettings.Evlavel
                    mnAutoSave = AutoSaveSettings.Evlavel
                Case Else
                    mnAutoSave = AutoSaveSettings.Standard
            End Select
            Dim oSoftwareKey As RegistryKey = Nothing
            Dim oEvlavelKey As RegistryKey = Nothing
            Dim oKHFrameworkKey As RegistryKey = Nothing
            Try
                Try
                    oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
                ' As in the getter, missing Evlavel or KHFramework keys are not created. The write
                ' is then skipped through the Catch, and the setting does not survive a restart.
                oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", True)
                oKHFrameworkKey = oEvlavelKey.OpenSubKey("KHFramework", True)

                Select Case mnAutoSave
                    Case AutoSaveSettings.Never
                        oKHFrameworkKey.SetValue("OfficeAddinAutoSave", "Never")
                    Case AutoSaveSettings.Evlavel
                        oKHFrameworkKey.SetValue("OfficeAddinAutoSave", "Evlavel")
                    Case Else
                        oKHFrameworkKey.SetValue("OfficeAddinAutoSave", "Standard")
                End Select
            Catch
            Finally
                If oKHFrameworkKey IsNot Nothing Then
                    Try
                        oKHFrameworkKey.Dispose()
                    Catch
                    End Try
                    oKHFrameworkKey = Nothing
                End If
                If oEvlavelKey IsNot Nothing Then
                    Try
                        oEvlavelKey.Dispose()
                    Catch
                    End Try
                    oEvlavelKey = Nothing
                End If
                If oSoftwareKey IsNot Nothing Then
                    Try
                        oSoftwareKey.Dispose()
                    Catch
                    End Try
                    oSoftwareKey = Nothing
                End If
            End Try
            ' Raised after the write attempt whether or not it succeeded, so handlers see the
            ' cached value rather than proof that it was stored.
            RaiseEvent AutoSaveSettingChanged()
        End Set
    End Property

    ''' <summary>
    ''' Cached in mnAutoSaveInterval, where a negative value means not yet read. The registry text
    ''' goes through CInt, so a non-numeric entry throws into the Catch and the default of 60 is
    ''' used. The stored value is not clamped here: an entry of 1000 is returned as 1000, although
    ''' the setter would store 720.
    ''' </summary>
    Public Shared Property AutoSaveInterval As Integer
        Get
            If mnAutoSaveInterval < 0 Then
                Dim oSoftwareKey As RegistryKey = Nothing
                Dim oEvlavelKey As RegistryKey = Nothing
                Dim oKHFrameworkKey As RegistryKey = Nothing
                Try
                    ' Unlike in AutoSave, the Software key is opened without its own Try, so every
                    ' failure here goes straight to the outer Catch.
                    oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", True)
                    oKHFrameworkKey = oEvlavelKey.OpenSubKey("KHFramework", True)
                    mnAutoSaveInterval = CInt(oKHFrameworkKey.GetValue("OfficeAddinAutoSaveInterval", "60"))
                Catch
                Finally
                    If oKHFrameworkKey IsNot Nothing Then
                        Try
                            oKHFrameworkKey.Dispose()
                        Catch
                        End Try
                        oKHFrameworkKey = Nothing
                    End If
                    If oEvlavelKey IsNot Nothing Then
                        Try
                            oEvlavelKey.Dispose()
                        Catch
                        End Try
                        oEvlavelKey = Nothing
                    End If
                    If oSoftwareKey IsNot Nothing Then
                        Try
                            oSoftwareKey.Dispose()
                        Catch
                        End Try
                        oSoftwareKey = Nothing
                    End If
                End Try
                If mnAutoSaveInterval = -1 Then
                    mnAutoSaveInterval = 60 ' default
                End If
            End If
            Return mnAutoSaveInterval
        End Get
        Set(value As Integer)
            Dim oSoftwareKey As RegistryKey = Nothing
            Dim oEvlavelKey As RegistryKey = Nothing
            Dim oKHFrameworkKey As RegistryKey = Nothing
            ' A negative input falls back to 60 rather than 0, anything above 720 becomes 720, and
            ' 0 is kept. So -5 stores 60, 1000 stores 720 and 30 stores 30.
            If value < 0 Then
                mnAutoSaveInterval = 60
            ElseIf value > 720 Then
                mnAutoSaveInterval = 720
            Else
                mnAutoSaveInterval = value
            End If
            Try
                oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", True)
                oKHFrameworkKey = oEvlavelKey.OpenSubKey("KHFramework", True)
                ' Stored as a string, matching the string default that the getter reads back
                ' through CInt.
                oKHFrameworkKey.SetValue("OfficeAddinAutoSaveInterval", mnAutoSaveInterval.ToString)
                ' HKEY_CURRENT_USER\Software\Evlavel\KHFramework\OfficeAddinAutoSaveInterval
            Catch
            Finally
                If oKHFrameworkKey IsNot Nothing Then
                    Try
                        oKHFrameworkKey.Dispose()
                    Catch
                    End Try
                    oKHFrameworkKey = Nothing
                End If
                If oEvlavelKey IsNot Nothing Then
                    Try
                        oEvlavelKey.Dispose()
                    Catch
                    End Try
                    oEvlavelKey = Nothing
                End If
                If oSoftwareKey IsNot Nothing Then
                    Try
                        oSoftwareKey.Dispose()
                    Catch
                    End Try
                    oSoftwareKey = Nothing
                End If
            End Try
            ' Raised even if the registry write failed, as in the AutoSave setter.
            RaiseEvent AutoSaveSettingChanged()
        End Set
    End Property

#Region " Window List Declarations "

    ''' <summary>
    ''' Collects the handles of the non-child windows of every thread in the given process by
    ''' calling EnumThreadWindows once per thread. Process.GetProcessById throws if no process has
    ''' that ID, and that exception is not caught here. The list is empty if no thread owns a
    ''' window.
    ''' </summary>
    Private Shared Function EnumerateProcessWindowHandles(ByVal processID As Integer) As IEnumerable(Of IntPtr)
        Dim [handles] As New List(Of IntPtr)()

        For Each thread As ProcessThread In Process.GetProcessById(processID).Threads
            ' The callback returns True so that enumeration continues through every window of the
            ' thread. The lambda appends to the local list, which works because EnumThreadWindows
            ' calls it before returning.
            EnumThreadWindows(CUInt(thread.Id), Function(hWnd As IntPtr, lParam As IntPtr)
                                                    [handles].Add(hWnd)
                                                    Return True
                                                End Function, IntPtr.Zero)
        Next

        Return [handles]
    End Function

#End Region

    ''' <summary>
    ''' Passes RalroRia.Globals.CaseLabel straight through, without caching it.
    ''' </summary>
    Public Shared ReadOnly Property CaseLabel() As String
        Get
            Return RalroRia.Globals.CaseLabel
        End Get
    End Property

    ''' <summary>
    ''' Turns the detailed check into a user-facing result. An empty current version means
    ''' DatabaseVersion could not read it. In that case DatabaseVersion has already reported the
    ''' error itself or stayed silent, so False is returned without a second prompt.
    ''' </summary>
    Public Shared Function IsDBCompatible() As Boolean
        Dim sNeeded As String = ""
        Dim sHas As String = ""
        If Not IsDBCompatible(sNeeded, sHas) Then
            If String.IsNullOrEmpty(sHas) Then
                Return False
            Else
                MsgBox("WARNING: Your database is not compatible with this add-in." & vbNewLine & vbNewLine & _
                        "Your database is at version: " & sHas & vbNewLine & _
                        "It needs to be upgraded to version " & sNeeded & " or later", _
                        MsgBoxStyle.Exclamation, _
                        "You cannot use this add-in")
                ' This is the same event that DatabaseVersion raises on a connection error, so
                ' listeners can react to an unusable database in one place.
                RaiseEvent CheckConnection()
                Return False
            End If
        Else
            Return True
        End If
    End Function
    Public Shared Function IsDBCompatible(ByRef sCompatibleDB As String, ByRef sCurrentDB As String) As Boolean
        Dim nMajorVe As Integer = 5
        Dim nMinorVe As Integer = 4
        Dim nBuild As Integer = 2
        Dim nRevision As Integer = 58
        sCompatibleDB = nMajorVe.ToString & _
                        "." & nMinorVe.ToString & _
                        "." & nBuild.ToString & _
                        "." & nRevision.ToString

        Dim nCurMajor As Integer = 0
        Dim nCurMinor As Integer = 0
        Dim nCurBuild As Integer = 0
        Dim nCurRevision As Integer = 0
        sCurrentDB = DatabaseVersion(nCurMajor, nCurMinor, nCurBuild, nCurRevision)
        If nCurMajor < nMajorVe Then
            Return False
        ElseIf nCurMajor > nMajorVe Then
            Return True
        Else
            If nCurMinor < nMinorVe Then
                Return False
            ElseIf nCurMinor > nMinorVe Then
                Return True
            Else
                If nCurBuild < nBuild Then
                    Return False
                ElseIf nCurBuild > nBuild Then
                    Return True
                Else
                    If System.Diagnostics.Debugger.IsAttached Then
                        If nCurRevision < nRevision - 1 Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        If nCurRevision < nRevision Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the version text and fills the four components, reading them from the database only
    ''' once. After a read, the values are cached in msDatabaseVersion and the mn fields, and later
    ''' calls return them without connecting again.
    ''' </summary>
    Public Shared Function DatabaseVersion(ByRef MajorVersion As Integer, ByRef MinorVersion As Integer, ByRef Build As Integer, ByRef Revision As Integer) As String
        Dim oRow As System.Data.DataRow = Nothing

        If msDatabaseVersion <> "" Then
            MajorVersion = mnMajorVersion
            MinorVersion = mnMinorVersion
            Build = mnBuild
            Revision = mnRevision
            Return msDatabaseVersion
        End If

        ' The logon runs before the data object is obtained. Its handler code is copied onto that
        ' object only after the error checks below pass.
        If HasFramework Then ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")

        Dim oKHData As KHData
        Dim oDs As DataSet = Nothing
        oKHData = GetEvlavelDataObject()

        ' Error code 6 is treated as a quiet failure. The object is disposed and an empty string
        ' is returned, with no message or event. The ByRef components keep the values the caller
        ' passed in.
        If oKHData.KHErrorCode() = 6 Then
            Try
                oKHData.Dispose()
            Catch
            End Try
            Return String.Empty
        End If
        ' Any other positive code closes and disposes the connection and shows the code, a dash
        ' and the error text. It then raises CheckConnection and returns an empty string, again
        ' leaving the ByRef components untouched.
        If oKHData.KHErrorCode() > 0 Then
            Dim nError As Integer = oKHData.KHErrorCode()
            Dim sError As String = oKHData.KHErrorCode.ToString() & " - " & oKHData.KHError()
            If oKHData IsNot Nothing Then
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try
            End If
            oKHData = Nothing
            MsgBox(sError)
            RaiseEvent CheckConnection()
            Return String.Empty
        End If
        If HasFramework Then oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler

        ' The query text comes from the embedded resource IxdeRia.SQL under GetDatabaseVersion.
        ' Its first row must hold CurrentDBVersion, MajorVersion, MinorVersion, Build and
        ' Revision.
        Dim oRM As ResourceManager = New ResourceManager( _
                    "IxdeRia.SQL", _
                    System.Reflection.Assembly.GetExecutingAssembly())
        Dim sQuery As String = oRM.GetString("GetDatabaseVersion")

        Try
            ' Only the first row of the first table is used. An empty result or a missing column
            ' throws into the Catch, which swallows it, and the method then returns whatever is
            ' cached. The version text is assigned before the numbers are parsed, so if a
            ' component fails to convert, msDatabaseVersion is already set and is returned from
            ' the cache on later calls.
            oDs = oKHData.FillDataSetFromStatementWithoutTransaction(sQuery)
            oRow = oDs.Tables(0).Rows(0)
            msDatabaseVersion = oRow("CurrentDBVersion").ToString
            mnMajorVersion = CInt(oRow("MajorVersion").ToString)
            mnMinorVersion = CInt(oRow("MinorVersion").ToString)
            mnBuild = CInt(oRow("Build").ToString)
            mnRevision = CInt(oRow("Revision").ToString)
        Catch
        Finally
            If oDs IsNot Nothing Then
                Try
                    oDs.Dispose()
                Catch
                End Try
                oDs = Nothing
            End If
        End Try
        ' The data object is disposed on this path whether the query succeeded or not.
        If oKHData IsNot Nothing Then
            Try
                oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
        End If
        MajorVersion = mnMajorVersion
        MinorVersion = mnMinorVersion
        Build = mnBuild
        Revision = mnRevision
        Return msDatabaseVersion

    End Function
    ''' <summary>
    ''' Discards the numeric components and returns only the version text, with the same caching and
    ''' error handling.
    ''' </summary>
    Public Shared Function DatabaseVersion() As String
        Dim nMajor, nMinor, nBuild, nRevision As Integer
        Return DatabaseVersion(nMajor, nMinor, nBuild, nRevision)
    End Function
    ''' <summary>
    ''' Returns a name for file saving - no extension.
    ''' </summary>
    ''' <param name="sDocName">Name given by From the user or from the template file.</param>
    ''' <param name="sDefaultDocName">Name if sDocName is null or empty.</param>
    ''' <returns>sDocName without the extension.</returns>
    ''' <remarks>sDocName is truncated to the last ".". If this returns an empty
    ''' string then the value from sDefaultDocName is used.</remarks>
    Private Function GetDocName(ByVal sDocName As String, _
                                ByVal sDefaultDocName As String) As String
        Dim sTrunc As String
        If String.IsNullOrEmpty(sDocName) Then sDocName = sDefaultDocName
        If sDocName = "" Then sDocName = sDefaultDocName
        sTrunc = sDocName
        Try
            ' Only the part after the last dot is removed. Report.v2.docx gives Report.v2, and a
            ' name without a dot is kept whole. .docx gives an empty string, which the checks
            ' below replace with sDefaultDocName. If both names are Nothing, LastIndexOf throws,
            ' the Catch swallows it and Nothing is returned.
            If sTrunc.LastIndexOf(".") > -1 Then
                sTrunc = sTrunc.Substring(0, sTrunc.LastIndexOf("."))
            End If
        Catch ex As Exception

        End Try
        If String.IsNullOrEmpty(sTrunc) Then sTrunc = sDefaultDocName
        If sTrunc = "" Then sTrunc = sDefaultDocName
        Return sTrunc
    End Function


    ''' <summary>
    ''' Returns 0 on success and 1 on failure. sSavePath is set only on success, but sTempPath
    ''' already points at the IxdeRia folder once that folder exists.
    ''' </summary>
    Private Function GetTempFolder(ByRef sTempPath As String, ByRef sSavePath As String) As Integer
        sTempPath = Path.GetTempPath

        If sTempPath = "" Then Return 1

        ' Ensures a trailing backslash so that the folder names below can be appended directly.
        If Right(sTempPath, 1) <> "\" Then
            sTempPath = sTempPath & "\"
        End If

        ' Any earlier IxdeRia folder is deleted with its contents. If a file in it is in use,
        ' the delete fails quietly and the existing folder is reused.
        If NetworkSecurity.DirectoryExists(sTempPath & "IxdeRia") Then
            Try
                NetworkSecurity.DirectoryDelete(sTempPath & "IxdeRia", True)
            Catch ex As Exception
                ' directory was in use so couldn't delete
            End Try
        End If

        ' Unlike the Save folder below, creating the IxdeRia folder is not wrapped in a Try. A
        ' failure here therefore reaches the caller as an exception instead of returning 1.
        If Not NetworkSecurity.DirectoryExists(sTempPath & "IxdeRia") Then
            NetworkSecurity.DirectoryCreate(sTempPath & "IxdeRia")
        End If

        sTempPath = sTempPath & "IxdeRia\"

        ' Save is cleared on every call, so files left there by an earlier call do not survive. If
        ' the delete fails because a file is in use, the folder is reused with its old contents.
        If NetworkSecurity.DirectoryExists(sTempPath & "Save") Then
            Try
                NetworkSecurity.DirectoryDelete(sTempPath & "Save", True)
            Catch ex As Exception
                ' directory was in use so couldn't delete
            End Try
        End If

        If Not NetworkSecurity.DirectoryExists(sTempPath & "Save") Then
            Try
                NetworkSecurity.DirectoryCreate(sTempPath & "Save")
            Catch ex As Exception

            End Try
        End If
        If Not NetworkSecurity.DirectoryExists(sTempPath & "Save") Then Return 1
        sSavePath = sTempPath & "Save\"
        Return 0
    End Function

    ''' <summary>
    ''' Returns string with any charavter removed that is not
    ''' allowed in a file name in a file path.
    ''' </summary>
    ''' <param name="sOrg">For example a directory name</param>
    ''' <returns>A directory or file name made safe for use in a path</returns>
    ''' <remarks>Only takes out single characters, not ".." sequences, and fails on Nothing.</remarks>
    Private Function MakeFilePathSafe(ByVal sOrg As String) As String
        ' Works one character at a time, replacing each of the nine listed characters with an
        ' underscore, so A/B:C? becomes A_B_C_. The output always has the same length as the
        ' input, and an empty input gives an empty string.
        Dim nLen As Integer = sOrg.Length
        Dim i As Integer
        Dim sTmp As String = ""
        For i = 1 To nLen
            Select Case sOrg.Substring(i - 1, 1)
                Case "\", "/", "?", ":", "*", """", "<", ">", "|"
                    sTmp = sTmp & "_"
                Case Else
                    sTmp = sTmp & sOrg.Substring(i - 1, 1)
            End Select
        Next

        Return sTmp
    End Function

    ''' <summary>
    ''' Stricter form of MakeFilePathSafe, for a second attempt when a name was refused: only ASCII
    ''' letters and digits, space and - _ ( ) . are kept, any other character becomes "_", and
    ''' trailing dots and spaces are dropped. "Smith, J & Co #2" gives "Smith_ J _ Co _2".
    ''' </summary>
    Private Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        ' Nothing and an empty string both give an empty string, so this overload does not throw
        ' where MakeFilePathSafe would.
        If String.IsNullOrEmpty(sOrg) Then Return String.Empty
        Dim oSB As New System.Text.StringBuilder(sOrg.Length)
        For Each c As Char In sOrg
            ' The AscW check limits IsLetterOrDigit to A-Z, a-z and 0-9, so an accented letter
            ' such as é becomes an underscore.
            If (AscW(c) < 128 AndAlso Char.IsLetterOrDigit(c)) OrElse " -_().".IndexOf(c) > -1 Then
                oSB.Append(c)
            Else
                oSB.Append("_"c)
            End If
        Next
        ' Trailing dots and spaces are removed after replacement, so a name made only of them,
        ' such as ..., comes back empty.
        Return oSB.ToString.TrimEnd("."c, " "c)
    End Function

    ''' <summary>
    ''' Checks Word, then Excel, then PowerPoint, and uses only the first application object that is
    ''' set. The ByRef reference is passed on to that save routine. With no application object set,
    ''' the method returns False and leaves the reference unchanged.
    ''' </summary>
    Public Function SaveDocument(ByRef nNewAzureTrackReference As Integer, ByVal sNewVersionComment As String, ByVal bForceSaveToEvlavel As Boolean) As Boolean
        If moWordApp IsNot Nothing Then
            Return SaveWordDocument(nNewAzureTrackReference, sNewVersionComment, bForceSaveToEvlavel)
        ElseIf moExcelApp IsNot Nothing Then
            Return SaveExcelDocument(nNewAzureTrackReference, sNewVersionComment, bForceSaveToEvlavel)
        ElseIf moPowerPointApp IsNot Nothing Then
            Return SavePowerPointDocument(nNewAzureTrackReference, sNewVersionComment, bForceSaveToEvlavel)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops any directory and strips a trailing _V&lt;number&gt; version suffix. Plan_V3.docx and
    ''' C:\Cases\Plan_V3.docx both give Plan.docx. Plan_V0.docx, Plan_Vx.docx and Plan_V2_final.docx
    ''' are returned unchanged, because the text after the last _V is not an integer of at least 1.
    ''' The match is case-sensitive, so Plan_v3.docx keeps its suffix. A path that Path rejects
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function GetUnversionedFilename(sPath As String) As String
        Dim sFileWithoutExtension As String = String.Empty
        Dim sExtension As String = String.Empty

        Try
            sFileWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(sPath)
        Catch ex As Exception
            Return String.Empty
        End Try
        Try
            sExtension = System.IO.Path.GetExtension(sPath)
        Catch ex As Exception
            Return String.Empty
        End Try

        If sFileWithoutExtension.LastIndexOf("_V") < 0 Then
            Return sFileWithoutExtension & sExtension
        Else
            Dim sVer As String = String.Empty
            Try
                sVer = sFileWithoutExtension.Substring(sFileWithoutExtension.LastIndexOf("_V") + 2)
            Catch ex As Exception
                Return sFileWithoutExtension & sExtension
            End Try
            Dim nVer As Integer = 0
            Try
                ' CInt follows VB conversion rules, so a decimal suffix such as 2.6 is rounded to
                ' 3 and still counts as a version.
                nVer = CInt(sVer)
            Catch ex As Exception
                Return sFileWithoutExtension & sExtension
            End Try
            ' Zero and negative numbers such as _V-1 are not treated as versions, and the name is
            ' returned with its suffix.
            If nVer < 1 Then
                Return sFileWithoutExtension & sExtension
            Else
                Return sFileWithoutExtension.Substring(0, sFileWithoutExtension.LastIndexOf("_V")) & sExtension
            End If
        End If
    End Function

    ''' <summary>
    ''' Same as the three-argument overload with bForceSaveToEvlavel set to False.
    ''' </summary>
    Public Function SaveDocument(ByRef nNewAzureTrackReference As Integer, ByVal sNewVersionComment As String) As Boolean
        Return SaveDocument(nNewAzureTrackReference, sNewVersionComment, False)
    End Function
End Class
