' Shows a modal dialog for a document that is already in a case, filling it from this object's
' properties and reading the user's choice back afterwards. The caller sets the properties, calls
' Show, and then reads nResult, VersionComment and DocumentName. nResult is left at 0 whenever the
' dialog cannot be created or shown, or its results cannot be read.
Imports System.Windows.Threading

Public Class DocAlreadyInCase
    Public Property TrackReference As Integer
    Public Property Version As Integer
    Public Property DocumentPath As String
    Public Property DocumentName As String
    Public Property DocumentClass As String
    Public Property Action As String
    Public Property MatterCode As String
    Public Property ClientName As String
    Public Property MatterDescription As String
    Public Property VersionComment As String
    Public Property nResult As Integer

    Public Sub Show()
        Dim bFailed As Boolean
        Dim frm As AlreadyInCaseDialog = Nothing

        Try
            frm = New AlreadyInCaseDialog
            ' The dialog is limited to saving as a new version when the network security setting
            ' requires it.
            frm.SaveAsOnly = KHNetworkSecurity.NetworkSecurity.AlwaysSaveNewVersion

            frm.txtTrackReference.Text = TrackReference.ToString
            frm.txtVersion.Text = Version.ToString
            frm.txtDocPath.Text = DocumentPath
            frm.DocumentName = DocumentName
            frm.txtDocumentName.Text = DocumentName
            frm.txtDocumentClass.Text = DocumentClass
            frm.txtAction.Text = Action
            frm.txtCaseCode.Text = MatterCode
            frm.txtClientName.Text = ClientName
            frm.txtCaseDescription.Text = MatterDescription

            ' When the dialog has a dispatcher, the modal call runs through it. Invoke blocks
            ' until the dialog closes, so the results read in Finally are ready.
            If (frm.Dispatcher Is Nothing) = True Then
                frm.ShowDialog()
            Else
                frm.Dispatcher.Invoke(Sub() frm.ShowDialog(), DispatcherPriority.Normal)
            End If
        Catch
            bFailed = True
        Finally
            If bFailed = False Then
                Try
                    Me.VersionComment = frm.VersionComment
                    ' A zero result leaves the caller's DocumentName unchanged. Any other result
                    ' takes the name the dialog holds after closing.
                    If frm.nResult = 0 Then

                    Else
                        Me.DocumentName = frm.DocumentName
                    End If
                    Me.nResult = frm.nResult
                Catch
                    Me.nResult = 0
                End Try
            Else
                Me.nResult = 0
            End If
            If (frm Is Nothing) = False Then
                Try
                    frm = Nothing
                Catch
                End Try
            End If
        End Try
        frm = Nothing
    End Sub
End Class
