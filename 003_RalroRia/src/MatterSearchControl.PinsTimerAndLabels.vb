' Handles the pin buttons of the document-folder tree and the one-shot timer that starts filling
' the matter list. It also supplies label and tooltip text built from the configured matter and
' client labels. Each pin button shows its counterpart and stores the choice in the registry as
' "True" or "False", mirrored in mbPinDocFolders. The timer tick removes the timer before asking
' ThreadedData to fill the list from msMatterListSQL.
Imports EvlavelData
Imports System.Windows.Input

Partial Public Class MatterSearchControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Shared, so one timer serves every instance of the control; the tick handler sets it back to
    ''' Nothing after it fires.
    ''' </summary>
    Private Shared WithEvents mdtFillMatterList As System.Windows.Forms.Timer

    ''' <summary>
    ''' Only one of the two pin images is visible at a time, and clicking one swaps in the other.
    ''' When no registry key comes back, the write is skipped but the field is still set, so the
    ''' choice lasts only for this session.
    ''' </summary>
    Private Sub iDocFolderTreePinSet_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles iDocFolderTreePinSet.MouseLeftButtonUp
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Collapsed
        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing Then
            oReg.SetValue("PinDocFolders", "True") ' note don't want to write REG_EXPAND_SZ
            oReg.Close()
        End If
        Me.mbPinDocFolders = True
    End Sub

    Private Sub iDocFolderTreeUnPin_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles iDocFolderTreeUnPin.MouseLeftButtonUp
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Collapsed
        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing Then
            oReg.SetValue("PinDocFolders", "False") ' note don't want to write REG_EXPAND_SZ
            oReg.Close()
        End If
        Me.mbPinDocFolders = False
    End Sub

#Region "Timers"

    ''' <summary>
    ''' Stopping and disposing the timer first makes it fire once. Errors from either call are
    ''' swallowed, so the list is still filled.
    ''' </summary>
    Private Shared Sub mdtFillMatterList_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtFillMatterList.Tick
        If Not mdtFillMatterList Is Nothing Then
            Try
                mdtFillMatterList.Stop()
            Catch
            End Try
            Try
                mdtFillMatterList.Dispose()
            Catch
            End Try
            mdtFillMatterList = Nothing
        End If
        ' want here to allow time for the StoreTiles Timer to fire first

        MatterSearchControl.mbFirstTimeFillMatterList = False

        ThreadedData.FillMatterList(msMatterListSQL)
    End Sub
#End Region

    Public ReadOnly Property MatterLabel() As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property

    Public ReadOnly Property ClientLabel() As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property

    Public ReadOnly Property ClientNameLabel() As String
        Get
            ' Adds a fixed suffix to the client label, so a label of "Client" gives "Client Name";
            ' the address and email properties work the same way.
            Return Globals.ClientLabel + " Name"
        End Get
    End Property

    Public ReadOnly Property ClientAddressLabel() As String
        Get
            Return Globals.ClientLabel + " Address"
        End Get
    End Property

    Public ReadOnly Property ClientEmailLabel() As String
        Get
            Return Globals.ClientLabel + " Email"
        End Get
    End Property

    ' tooltips added 08.02.05
    Public ReadOnly Property AlwaysExpandTooltip() As String
        Get
            AlwaysExpandTooltip = "Always show the advanced " + Globals.MatterLabel + " search options immediately when a " + Globals.MatterLabel + " code was found in the Subject"
        End Get
    End Property

    Public ReadOnly Property AcceptTooltip() As String
        Get
            ' The doubled quotes are Visual Basic escapes and show as "Change" in the tooltip,
            ' which has a blank line after the first sentence.
            AcceptTooltip = "Assign this e-mail to the " + Globals.MatterLabel + " that was found in the Subject Line." _
                + vbNewLine + vbNewLine _
                 + "Click ""Change""; to pick a different " + Globals.MatterLabel + vbNewLine + "or to change how you Save the email."

        End Get
    End Property

    Public ReadOnly Property ChangeTooltip() As String
        Get
            ChangeTooltip = "Expands this dialog to show the " + Globals.MatterLabel + " list," + vbNewLine + _
                    "and/or lets you choose whether to ""Save"" or ""save with options"""

        End Get
    End Property

End Class
