' Holds process-wide state for the Office add-in and the helpers around it. It keeps file
' passwords, stored encrypted, in a shared dictionary, and builds data-access objects that log on
' first when no handler is set. It undoes a track reference's checkout by matching the local path
' against the current handler's checkouts on this host, using the CKName value. Several settings
' are resolved on first use and then cached in shared fields: the 32Bit folder, the local work
' folder and a registry logging flag.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Partial Public Class CaseDoc

    Public moWordApp As Microsoft.Office.Interop.Word.Application
    Public moExcelApp As Microsoft.Office.Interop.Excel.Application
    Public moPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application
    Public sKHDErrorString As String = ""

    Public Shared Event OpenWordDocumentFromTrackReference As OpenWordDocumentFromTrackReferenceEventHandler
    Public Shared Event OpenExcelDocumentFromTrackReference As OpenExcelDocumentFromTrackReferenceEventHandler
    Public Shared Event OpenPowerpointDocumentFromTrackReference As OpenPowerpointDocumentFromTrackReferenceEventHandler
    Public Shared Event OpenPDFFromTrackReference As OpenPDFFromTrackReferenceEventHandler
    Public Shared Event SetFileAsTrackReference As SetFileAsTrackReferenceEventHandler

    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
    Private Declare Function EnumThreadWindows Lib "User32.dll" (ByVal dwThreadId As UInteger, ByVal lpfn As EnumThreadDelegate, ByVal lParam As IntPtr) As Boolean
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Shared mnHasFramework As Integer = -1

    Private Shared msSCWPFolder As String = ""
    Private Shared msSTORAGEMETHOD As String = ""
    Private Shared msUNCDrivePath As String = ""
    Private Shared msUNCDrive As String = ""
    Private Shared msDatabaseVersion As String = ""
    Private Shared mnMajorVersion As Integer = 0
    Private Shared mnMinorVersion As Integer = 0
    Private Shared mnBuild As Integer = 0
    Private Shared mnRevision As Integer = 0
    Private Shared msEvlavelAppPath As String = Nothing
    Private Shared mnDoSaveDocumentToCaseLogging As Integer = 0
    Private Shared ms32BitPath As String = String.Empty
    Private Shared mnAutoSave As Integer = -1
    Private Shared mnAutoSaveInterval As Integer = -1
    Private Shared moTrackReferenceLastWriteTimeList As New Dictionary(Of Integer, LastChangedInfo)
    ''' <summary>
    ''' Index n holds the hexadecimal digit for n, so index 11 gives "B"; only indexes 0 to 15 are
    ''' valid.
    ''' </summary>
    Private Shared sHexDigits() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}

#Region "Password Management"
    ''' <summary>
    ''' Keys are encrypted file names and values are encrypted passwords. Lookups succeed only if
    ''' Encrypt returns the same text for the same file name on each call.
    ''' </summary>
    Private Shared moPasswords As New Dictionary(Of String, String)

    ''' <summary>
    ''' Saving again for the same file overwrites the earlier password instead of adding a duplicate
    ''' key.
    ''' </summary>
    Public Shared Sub SavePassword(ByVal sFile As String, ByVal sPassword As String)
        sFile = Encryption.Encrypt(sFile)
        sPassword = Encryption.Encrypt(sPassword)

        If moPasswords.ContainsKey(sFile) Then
            moPasswords.Item(sFile) = sPassword
        Else
            moPasswords.Add(sFile, sPassword)
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string both when no password was saved for the file and when encryption or
    ''' decryption throws, so callers cannot tell these cases apart.
    ''' </summary>
    Private Shared Function GetPassword(ByVal sFile As String) As String
        Try
            sFile = Encryption.Encrypt(sFile)

            If moPasswords.ContainsKey(sFile) Then
                Return Encryption.Decrypt(moPasswords.Item(sFile))
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Logon is attempted only when no handler code is set, and a failed logon is swallowed, so the
    ''' returned object can carry an empty CurrentHandlerCode. The caller owns the object and must
    ''' Dispose it, as UndoCheckout and S32BitPath do in their Finally blocks.
    ''' </summary>
    Friend Shared Function GetEvlavelDataObject() As EvlavelData.KHData
        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHDesktop_OfficeAddin")
            Catch ex As Exception

            End Try
        End If
        Dim oKHData As New EvlavelData.KHData
        oKHData.ApplicationName("KHDesktop_OfficeAddin")
        oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        Return oKHData
    End Function
#End Region

#Region "UndoCheckout for a TrackReference"
    ''' <summary>
    ''' A track reference below 1 or an empty path makes this do nothing. The undo procedure
    ''' receives only the track reference and handler, so the path tests below only decide whether
    ''' it is called.
    ''' </summary>
    Public Shared Sub UndoCheckout(ByVal nTrackReference As Integer, ByVal sLocalPath As String)
        If nTrackReference >= 1 _
                AndAlso Not String.IsNullOrEmpty(sLocalPath) Then
            Dim oKHData As EvlavelData.KHData = Nothing
            Dim odsTable As DataSet = Nothing
            Try
                oKHData = GetEvlavelDataObject()
                Dim pTrackReference As New OleDbParameter("TrackReference", OleDbType.Integer)
                pTrackReference.Value = nTrackReference
                'get a list of all my checked out documents
                Dim pHandler As New OleDbParameter("Handler", OleDbType.VarChar, 10)
                pHandler.Value = ComponentLogon.LogonHandler.sHandler
                Dim pLocalHost As New OleDbParameter("LocalHost", OleDbType.VarChar, 100)
                ' Must be the same host name used when the checkout was recorded, or the procedure
                ' returns none of this machine's rows.
                pLocalHost.Value = CKName()
                Dim pParams() As OleDbParameter = New OleDbParameter() {pHandler, pLocalHost}
                odsTable = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPMyLocalCheckouts]", pParams)

                'remove this specific checkout - compare filename, trackreference, handler, checkhost
                For Each odrRow As DataRow In odsTable.Tables(0).Rows
                    ' Any exception, for example comparing a DBNull column, leaves the loop at
                    ' once; the empty Catch hides it and the Finally block still disposes both
                    ' objects.
                    If odrRow.Item("TrackReference") = nTrackReference Then
                        If odrRow.Item("LocalPath") = sLocalPath Then
                            'better exact match
                            pParams = New OleDbParameter() {pTrackReference, pHandler}
                            oKHData.ExecuteNonQuery _
                                ("[dbo].[ky_NETSPUndoCheckoutTrackReference]", pParams, True)
                        ElseIf sLocalPath.IndexOf(Path.Combine(Path.GetDirectoryName(EvlavelAppPath), Process.GetCurrentProcess.ProcessName), 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                            ' For such paths the recorded checkout is the copy in
                            ' KHFramework\Temp\MoveActionTemp with the same file name.
                            If odrRow.Item("LocalPath") = Path.Combine(EvlavelAppPath, "Temp", "MoveActionTemp", Path.GetFileName(sLocalPath)) Then
                                'MATCH
                                pParams = New OleDbParameter() {pTrackReference, pHandler}
                                oKHData.ExecuteNonQuery _
                                    ("[dbo].[ky_NETSPUndoCheckoutTrackReference]", pParams, True)
                            End If
                        ElseIf sLocalPath.IndexOf(Path.Combine(Path.GetTempPath, "CaseDocTemp")) = 0 Then
                            If Path.GetFileName(CStr(odrRow.Item("LocalPath"))) = Path.GetFileName(sLocalPath) Then
                                pParams = New OleDbParameter() {pTrackReference, pHandler}
                                oKHData.ExecuteNonQuery _
                                    ("[dbo].[ky_NETSPUndoCheckoutTrackReference]", pParams, True)
                            End If
                        End If
                    End If
                Next
            Catch
            Finally
                If odsTable IsNot Nothing Then
                    Try
                        odsTable.Dispose()
                    Catch
                    End Try
                    odsTable = Nothing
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
    End Sub
#End Region

#Region "Checkconnection"
    Public Shared Event CheckConnection As CheckConnectionEventHandler
    Public Shared Sub RaiseCheckConnection()
        RaiseEvent CheckConnection()
    End Sub
#End Region

#Region "Setting Changed"
    Public Shared Event AutoSaveSettingChanged As AutoSaveSettingChangedEventHandler
#End Region

#Region "CKName"
    ''' <summary>
    ''' Builds "domain-machine", for example "CORP-PC01". If reading the domain throws, it falls
    ''' back to the machine name alone, and if that also fails it returns "unknown".
    ''' </summary>
    Public Shared Function CKName() As String
        CKName = "unknown"
        Try
            CKName = Environment.UserDomainName & "-" _
                & Environment.MachineName
        Catch
            Try
                CKName = Environment.MachineName
            Catch
            End Try
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Looks first for a 32Bit subfolder beside the executing assembly, then under EvlavelExePath.
    ''' The result is cached only when a folder was found, so an empty result is searched for again
    ''' on the next read.
    ''' </summary>
    Public Shared ReadOnly Property S32BitPath() As String
        Get
            Dim oKHData As EvlavelData.KHData = Nothing
            If String.IsNullOrEmpty(ms32BitPath) Then
                'Find path
                Dim sLoc As String = String.Empty
                Try
                    ' Created before the first search, so a logon can happen even when the
                    ' assembly folder already has a 32Bit subfolder.
                    oKHData = GetEvlavelDataObject()

                    sLoc = System.Reflection.Assembly.GetExecutingAssembly.Location
                    If Not String.IsNullOrEmpty(sLoc) Then
                        sLoc = Path.GetDirectoryName(sLoc)
                        If Directory.Exists(sLoc) Then
                            sLoc = Path.Combine(sLoc, "32Bit")
                        End If
                        ' Also covers a missing assembly folder: the unchanged path then fails
                        ' this test and is cleared, which moves the search to the second location.
                        If Not Directory.Exists(sLoc) Then
                            sLoc = String.Empty
                        End If
                    End If

                    If String.IsNullOrEmpty(sLoc) Then
                        sLoc = oKHData.EvlavelExePath()
                        If Directory.Exists(sLoc) Then
                            sLoc = Path.Combine(sLoc, "32Bit")
                            If Not Directory.Exists(sLoc) Then
                                sLoc = String.Empty
                            End If
                        End If
                    End If

                    ' If EvlavelExePath itself does not exist, sLoc still holds that path at this
                    ' point, and this test keeps it from being cached.
                    If Directory.Exists(sLoc) Then
                        ms32BitPath = sLoc
                    End If
                Catch
                Finally
                    If oKHData IsNot Nothing Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
            End If
            Return ms32BitPath
        End Get
    End Property

    ''' <summary>
    ''' The add-in's local work folder, %LOCALAPPDATA%\Evlavel\KHFramework. Callers derive the other
    ''' Office work folders from it by replacing "KHFramework" (WINWORD, EXCEL, POWERPOINT,
    ''' AzurePrecedents) and use its Temp\MoveActionTemp subfolder (as SaveToRecoveryBackupAndWarn does).
    ''' </summary>
    Public Shared ReadOnly Property EvlavelAppPath() As String
        Get
            ' Computed once per process and not re-read if LocalApplicationData changes later.
            If String.IsNullOrEmpty(msEvlavelAppPath) Then
                msEvlavelAppPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework")
            End If
            Return msEvlavelAppPath
        End Get
    End Property

    ''' <summary>
    ''' The backing field has three states: 0 means not yet read, 1 means enabled and 2 means
    ''' disabled.
    ''' </summary>
    Private Shared ReadOnly Property DoSaveDocumentToCaseLogging() As Boolean
        Get
            If mnDoSaveDocumentToCaseLogging = 0 Then
                ' Set to disabled before the registry is touched, so each early Return False below
                ' leaves the flag cached as disabled and the registry is not read again.
                mnDoSaveDocumentToCaseLogging = 2

                'Check Registry for setting
                Dim oSoftwareKey As Microsoft.Win32.RegistryKey = Nothing
                Try
                    ' Opened with write access because a missing Evlavel key is created below; a
                    ' failed open falls through to CreateSubKey.
                    oSoftwareKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software",
                                                                                   Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                End Try
                If oSoftwareKey Is Nothing Then
                    '	no key - Create a new one then
                    Try
                        oSoftwareKey =
                            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software",
                                                                              Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                        Return False
                    End Try
                End If
                If oSoftwareKey Is Nothing Then
                    Return False
                End If

                Dim oEvlavelKey As Microsoft.Win32.RegistryKey = Nothing
                Try
                    oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel",
                                                          Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                End Try
                If oEvlavelKey Is Nothing Then
                    '	no key - Create a new one then
                    Try
                        oEvlavelKey =
                            oSoftwareKey.CreateSubKey("Evlavel",
                                                      Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                        oSoftwareKey.Close()
                        Return False
                    End Try
                End If
                If oEvlavelKey Is Nothing Then
                    oSoftwareKey.Close()
                    Return False
                End If

                Dim sLogSaveAs As String = String.Empty
                Try
                    ' A missing value reads as "False". The test below is case-sensitive, so only
                    ' the exact text "True" enables logging, and "true" leaves it disabled.
                    sLogSaveAs = CStr(oEvlavelKey.GetValue("DoSaveDocumentToCaseLogging", "False"))
                Catch
                End Try
                oEvlavelKey.Close()
                oSoftwareKey.Close()
                If sLogSaveAs = "True" Then
                    mnDoSaveDocumentToCaseLogging = 1
                End If
            End If
            If mnDoSaveDocumentToCaseLogging = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

End Class
