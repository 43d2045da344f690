' Stand-in for the maker's KHCommonControls library: the site's label for a fee earner (handler) that the
' search windows show, and ResetSettings, which the add-in calls so that the label is read again. The label
' is a per-user setting: value FeeEarnerLabel under HKCU\Software\Evlavel, "Fee Earner" when it is not set.
Namespace KHCommonControls
    Public Class SharedProc
        Private Shared msFeeEarnerLabel As String = Nothing

        ' e.g. "Fee Earner", read once and kept until ResetSettings.
        Public Shared ReadOnly Property FeeEarnerLabel As String
            Get
                If msFeeEarnerLabel Is Nothing Then
                    Dim sLabel As String = Nothing
                    Try
                        Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evlavel")
                            If oKey IsNot Nothing Then sLabel = CStr(oKey.GetValue("FeeEarnerLabel", Nothing))
                        End Using
                    Catch
                    End Try
                    msFeeEarnerLabel = If(String.IsNullOrWhiteSpace(sLabel), "Fee Earner", sLabel.Trim)
                End If
                Return msFeeEarnerLabel
            End Get
        End Property

        ' The short form of the label, its initials joined by "/": "Fee Earner" gives "F/E".
        Public Shared ReadOnly Property FSlashELabel As String
            Get
                Dim sInitials As New List(Of String)
                For Each sWord As String In FeeEarnerLabel.Split(New Char() {" "c, "-"c}, StringSplitOptions.RemoveEmptyEntries)
                    sInitials.Add(sWord.Substring(0, 1).ToUpper)
                Next
                Return String.Join("/", sInitials)
            End Get
        End Property

        ' Forgets the label read so far; the next use reads the setting again.
        Public Shared Sub ResetSettings()
            msFeeEarnerLabel = Nothing
        End Sub
    End Class
End Namespace
