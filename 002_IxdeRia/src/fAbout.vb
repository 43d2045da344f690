''' <summary>
''' Shows a diagnostic About dialog: the constructor fills its labels once and the OK button closes
''' it. One KHData object is given the application name and handler code first, then asked for the
''' console, install path, server, database and, through a resource-held SQL statement, the save-to
''' path. Each lookup sits in its own Try, so a failure leaves only that label blank. The host
''' application's version comes from oApp, and the add-in name and version come from the arguments.
''' The dataset and KHData object are disposed in Finally whether or not the lookups succeed.
''' </summary>
Public Class fAbout
    Public Sub New(ByVal oApp As Object, _
                   ByVal sAddin As String, _
                   ByVal sAddinVersion As String)
        
        ' This call is required by the designer.
        InitializeComponent()
        
        ' Add any initialization after the InitializeComponent() call.
        Dim oKHData As EvlavelData.KHData = Nothing
        Dim oRst As System.Data.DataSet = Nothing
        Dim sExePath As String, sSamPath As String
        
        ' The query text is read from the IxdeRia.SQL resources by key, so the statement can
        ' change without touching this code.
        Dim rmSQL As System.Resources.ResourceManager = _
            New System.Resources.ResourceManager("IxdeRia.SQL", _
                                                 System.Reflection.Assembly.GetExecutingAssembly())

        oKHData = New EvlavelData.KHData
        Try
            Try
                oKHData.ApplicationName("WelvaNia_OfficeAddin")
            Catch ex As Exception

            End Try
            Try
                oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
            Catch
            End Try
            
            lblConsoleData.Text = ""
            Try
                lblConsoleData.Text = oKHData.EvlavelConsole()
            Catch ex As Exception

            End Try
            
            
            'Find the sam.ini
            lblSAM.Text = ""
            sSamPath = ""
            Try
                sExePath = oKHData.EvlavelExePath()
                ' A trailing backslash is added so "C:\App" joins to "C:\App\sam.ini"; an empty
                ' path is left as is, so only a bare "sam.ini" is checked.
                If sExePath <> "" AndAlso sExePath.Substring(sExePath.Length - 1) <> "\" Then sExePath = sExePath & "\"
                If KHNetworkSecurity.NetworkSecurity.FileExists(sExePath & "sam.ini") Then
                    lblSAM.Text = sExePath & "sam.ini"
                    sSamPath = lblSAM.Text
                End If
                
            Catch ex As Exception

            End Try

            lblServer.Text = ""
            lblDatabase.Text = ""
            ' Server and database are asked for only when sam.ini was found; otherwise both labels
            ' stay empty.
            If sSamPath <> "" Then
                Try
                    lblServer.Text = oKHData.EvlavelServer()
                Catch ex As Exception

                End Try
                Try
                    lblDatabase.Text = oKHData.EvlavelDatabase()
                Catch ex As Exception

                End Try
            End If
            
            lblSaveToPath.Text = ""
            lblUNCEquivalent.Text = ""
            Try
                oRst = oKHData.FillDataSetFromStatementWithoutTransaction(rmSQL.GetString("SaveToPath"), True)
                ' Only the first row of the first table is read; an empty result throws here, is
                ' swallowed, and leaves both labels blank.
                With oRst.Tables(0).Rows(0)
                    lblSaveToPath.Text = CStr(.Item("SaveToPath"))
                    If .Item("UNCPath") <> "" Then
                        ' The first two characters are taken as the drive, so "S:\Docs" with
                        ' UNCPath "\\srv\share" shows "S: = \\srv\share".
                        lblUNCEquivalent.Text = lblSaveToPath.Text.Substring(0, 2) + " = " + .Item("UNCPath")
                    End If
                End With

            Catch
            End Try
            
            lblOfficeVersion.Text = ""
            Try
                ' oApp is typed Object, so Version is resolved at run time; a host without it
                ' throws and the label stays blank.
                lblOfficeVersion.Text = oApp.Version
            Catch ex As Exception

            End Try
            
            lblAddin.Text = sAddin
            lblAddinVersion.Text = sAddinVersion
            
            Try
                lblDLLVersion.Text = ""
                lblDLLVersion.Text = My.Application.Info.Version.ToString
            Catch ex As Exception

            End Try
            
        Catch ex As Exception

        Finally
            If oRst IsNot Nothing Then
                Try
                    oRst.Dispose()
                Catch
                End Try
                oRst = Nothing
            End If
            If oKHData IsNot Nothing Then
                Try
                    oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing
            End If
        End Try

    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
