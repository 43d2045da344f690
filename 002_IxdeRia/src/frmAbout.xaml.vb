' A WPF About window shows runtime, server, storage path and version details, and lets the user
' change the auto-save mode and interval. The constructor copies its arguments into shared fields,
' shows the target framework, and mirrors CaseDoc's auto-save mode in the radio buttons. Each time
' the window is activated, a new STA thread runs LoadData. LoadData queries the data object and
' writes every label through the shared dispatcher, so the UI thread does the control updates. The
' radio buttons and interval box write their changes straight back into CaseDoc, and Closing
' clears the shared references.
Imports System.Data
Imports System.ComponentModel
Imports System.Threading
Imports System.Reflection
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports EvlavelData
Imports KHNetworkSecurity

Public Class frmAbout
    ''' <summary>
    ''' These fields are Shared, so every instance of the form uses the same values, and LoadData
    ''' reads them from its background thread.
    ''' </summary>
    Private Shared moApp As Object
    Private Shared msAddin As String
    Private Shared msAddinVersion As String
    Private Shared oDispatcher As Dispatcher = Nothing

    Public Sub New(ByVal oApp As Object, ByVal sAddin As String, ByVal sAddinVersion As String)

        moApp = oApp
        msAddin = sAddin
        msAddinVersion = sAddinVersion

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        oDispatcher = Me.Dispatcher

        ' Scans the executing assembly's custom attributes for TargetFrameworkAttribute and shows
        ' its display name; if more than one matched, the last one would win.
        Dim oAttribs() As Object = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(False)
        For Each oAttrib In oAttribs
            Dim version As System.Runtime.Versioning.TargetFrameworkAttribute = Nothing
            Try
                version = TryCast(oAttrib, System.Runtime.Versioning.TargetFrameworkAttribute)
            Catch
            End Try
            If version IsNot Nothing Then
                ' ReSharper disable once PossibleNullReferenceException
                lblDotNetVersion.Text = version.FrameworkDisplayName
            End If
        Next

        ' Only Never hides the interval grid. An AutoSave value matching none of the cases leaves
        ' all the radio buttons unchecked.
        Select Case CaseDoc.AutoSave
            Case CaseDoc.AutoSaveSettings.Never
                gInterval.Visibility = Visibility.Hidden
                rbAutoSaveNever.IsChecked = True
            Case CaseDoc.AutoSaveSettings.Evlavel
                gInterval.Visibility = Visibility.Visible
                tbInterval.Text = CaseDoc.AutoSaveInterval.ToString
                rbAutoSaveEvlavel.IsChecked = True
            Case CaseDoc.AutoSaveSettings.Standard
                gInterval.Visibility = Visibility.Visible
                tbInterval.Text = CaseDoc.AutoSaveInterval.ToString
                rbAutoSaveStandard.IsChecked = True
        End Select

        ' The handler is attached after tbInterval is filled, so loading the stored interval does
        ' not run validation or write AutoSaveInterval back.
        AddHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged

    End Sub

    Private Sub LoadData()

        Dim oKD As KHData = Nothing
        Dim oDS As DataSet = Nothing

        ' Reads named SQL statements from the embedded resources; the "SaveToPath" entry is used
        ' below.
        Dim oRM As New ResourceManager("IxdeRia.SQL", Assembly.GetExecutingAssembly)

        oKD = CaseDoc.GetEvlavelDataObject

        Try

            'Evlavel console
            Dim sMsg As String = String.Empty
            Try
                sMsg = oKD.EvlavelConsole()
            Catch ex As Exception
                sMsg = String.Empty
            End Try
            Try
                ' Invoke runs the lambda, including the EvlavelConsole call, on the UI thread and
                ' blocks this thread until it finishes; a failure only leaves the label unset.
                oDispatcher.Invoke(Sub() lblConsoleData.Text = oKD.EvlavelConsole(), DispatcherPriority.Render)
            Catch ex As Exception
                'just ignore
            End Try

            'Sam
            oDispatcher.Invoke(Sub() lblSAM.Text = "", DispatcherPriority.Render)
            Dim sSamPath As String = ""
            Try
                Dim sPath As String = oKD.EvlavelExePath
                ' Adds a missing trailing backslash, so "C:\App" becomes "C:\App\sam.ini". An
                ' empty path gets no separator, so the check is for a bare "sam.ini".
                If sPath <> "" AndAlso Not sPath.Substring(sPath.Length - 1) = "\" Then
                    sPath = sPath & "\"
                End If
                If NetworkSecurity.FileExists(sPath & "sam.ini") Then
                    sSamPath = sPath & "sam.ini"
                    oDispatcher.Invoke(Sub() lblSAM.Text = sSamPath, DispatcherPriority.Render)
                End If
            Catch ex As Exception
                'just ignore
            End Try

            'server and database from sam.ini
            oDispatcher.Invoke(Sub() lblServer.Text = "", DispatcherPriority.Render)
            oDispatcher.Invoke(Sub() lblDatabase.Text = "", DispatcherPriority.Render)
            ' Server and database are shown only when sam.ini was found. An empty or failing
            ' lookup is shown as "(Azure)".
            If sSamPath <> "" Then
                Dim sServer As String = String.Empty
                Try
                    sServer = oKD.EvlavelServer()
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sServer) Then
                    sServer = "(Azure)"
                End If
                oDispatcher.Invoke(Sub() lblServer.Text = sServer, DispatcherPriority.Render)
                Dim sDatabase As String = String.Empty
                Try
                    sDatabase = oKD.EvlavelDatabase()
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sDatabase) Then
                    sDatabase = "(Azure)"
                End If
                oDispatcher.Invoke(Sub() lblDatabase.Text = sDatabase, DispatcherPriority.Render)
            End If

            'path
            oDispatcher.Invoke(Sub() lblSaveToPath.Text = "", DispatcherPriority.Render)
            oDispatcher.Invoke(Sub() lblUNCEquivalent.Text = "", DispatcherPriority.Render)

            ' With blob storage on, both path labels show "(Azure)" and the SaveToPath query is
            ' skipped.
            If NetworkSecurity.UseAzureBlobStorage Then
                oDispatcher.Invoke(Sub() lblSaveToPath.Text = "(Azure)", DispatcherPriority.Render)
                oDispatcher.Invoke(Sub() lblUNCEquivalent.Text = "(Azure)", DispatcherPriority.Render)
            Else
                oDS = Nothing
                Try
                    ' Only the first row of the first table is used, via its SaveToPath and
                    ' UNCPath columns; an empty result leaves both labels blank.
                    oDS = oKD.FillDataSetFromStatementWithoutTransaction(oRM.GetString("SaveToPath"))
                    If oDS IsNot Nothing Then
                        If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso
                           oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then

                            Dim oRow As DataRow = oDS.Tables(0).Rows(0)

                            oDispatcher.Invoke(Sub() lblSaveToPath.Text = CStr(oRow("SaveToPath")), DispatcherPriority.Render)

                            ' The UNC label joins the first two characters of the save path with
                            ' UNCPath, e.g. "S:\Cases" and "\\server\share" give "S: =
                            ' \\server\share". The label is read inside the lambda, so it is read
                            ' on the UI thread.
                            If oRow("UNCPath") <> "" Then
                                oDispatcher.Invoke(Sub() lblUNCEquivalent.Text = CStr(lblSaveToPath.Text.Substring(0, 2) + " = " + oRow("UNCPath")), DispatcherPriority.Render)
                            End If

                        End If
                    Else
                        ' Called only when the statement returns no DataSet at all, not when it
                        ' returns empty tables.
                        CommonMethods.ResetValues()
                    End If
                Catch
                Finally
                    ' Setting oDS to Nothing here keeps the outer Finally from disposing the same
                    ' DataSet again.
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                        oDS = Nothing
                    End If
                End Try
            End If

            'office version
            oDispatcher.Invoke(Sub() lblOfficeVersion.Text = "", DispatcherPriority.Render)
            Try
                ' moApp is typed Object, so Version is resolved late-bound at run time; if it
                ' fails, the label stays empty.
                oDispatcher.Invoke(Sub() lblOfficeVersion.Text = moApp.Version, DispatcherPriority.Render)
            Catch ex As Exception
                'just ignore
            End Try

            'add-in
            oDispatcher.Invoke(Sub() lblAddin.Text = msAddin, DispatcherPriority.Render)
            oDispatcher.Invoke(Sub() lblAddinVersion.Text = msAddinVersion, DispatcherPriority.Render)

            Try
                'cad-DLL
                oDispatcher.Invoke(Sub() lblDLLVersion.Text = "", DispatcherPriority.Render)
                ' Shows the version of this assembly as reported by My.Application.Info.
                oDispatcher.Invoke(Sub() lblDLLVersion.Text = My.Application.Info.Version.ToString, DispatcherPriority.Render)
            Catch ex As Exception
                'just ignore
            End Try

        Catch ex As Exception
            'just ignore
        Finally
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            ' The data object is disposed at the end of every LoadData run, even when a step above
            ' threw.
            If oKD IsNot Nothing Then
                Try
                    oKD.Dispose()
                Catch
                End Try
                oKD = Nothing
            End If
        End Try

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

    Private Sub frmAbout_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' If a LoadData thread is still running after close, its next Invoke meets a null
        ' dispatcher, and the outer Catch swallows the exception.
        moApp = Nothing
        oDispatcher = Nothing

    End Sub

    Private Sub frmAbout_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        'offload all this activity to a separate thread to avoid blocking the UI elements on this form
        Dim oThread As New Thread(New ThreadStart(Sub() LoadData()))
        ' The apartment state must be set before Start. Each activation starts another thread.
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()

    End Sub

    ''' <summary>
    ''' Maps the radio buttons onto CaseDoc.AutoSave. Any state that is neither Never nor Evlavel is
    ''' saved as Standard. Only Never hides the interval grid.
    ''' </summary>
    Private Sub AutoSaveCheck(sender As Object, e As RoutedEventArgs)

        If rbAutoSaveNever.IsChecked = True Then
            gInterval.Visibility = Visibility.Hidden
            CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Never
        Else
            gInterval.Visibility = Visibility.Visible
            If rbAutoSaveEvlavel.IsChecked = True Then
                CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Evlavel
            Else
                CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.Standard
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks each edit against the range 1 to 720 and falls back to 60 otherwise. For example,
    ''' "abc", "", "0" and "721" all become 60, while "720" is kept. Around each reset the handler
    ''' is removed, so writing "60" into the box does not re-enter this method.
    ''' </summary>
    Private Sub tbInterval_TextChanged(sender As Object, e As TextChangedEventArgs)

        'just in case
        Dim sVal As String = String.Empty
        Try
            sVal = tbInterval.Text
        Catch
            RemoveHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
            tbInterval.Text = "60"
            sVal = "60"
            AddHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
        End Try

        'check for valid range for the interval value
        Dim nVal As Integer = 60
        ' On failure TryParse sets nVal to 0, which is why 60 is assigned again here.
        If Not Integer.TryParse(sVal, nVal) Then
            RemoveHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
            tbInterval.Text = "60"
            sVal = "60"
            nVal = 60
            AddHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
        End If
        If nVal < 1 Then
            RemoveHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
            tbInterval.Text = "60"
            sVal = "60"
            nVal = 60
            AddHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
        End If
        If nVal > 720 Then
            RemoveHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
            tbInterval.Text = "60"
            sVal = "60"
            nVal = 60
            AddHandler tbInterval.TextChanged, AddressOf tbInterval_TextChanged
        End If

        ' Runs on every text change, so every valid keystroke updates the stored interval at once.
        CaseDoc.AutoSaveInterval = nVal

    End Sub

End Class
