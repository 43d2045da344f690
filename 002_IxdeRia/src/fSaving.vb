' On first activation, the form starts a timer whose one tick saves moCaseDoc (either as a version
' or to the case), keeps the returned code in nResult and closes the form.
Option Strict On

Imports System.Windows.Forms

Public Class fSaving

    Public Sub SetValue(ByVal nValue As Integer)

        ' Keeps the value within 0 to Maximum; for example, -5 becomes 0.
        If nValue < 1 Then nValue = 0
        If nValue > Me.ProgressBar1.Maximum Then nValue = Me.ProgressBar1.Maximum
        Me.ProgressBar1.Value = nValue
        ' Lets the bar repaint while the save holds the UI thread.
        Application.DoEvents()

    End Sub

    Private bShown As Boolean
    Private Sub fSaving_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' Activated fires each time the form regains focus, so the flag makes sure the save starts
        ' only once.
        If bShown = True Then Exit Sub
        bShown = True
        Me.tmrDoSave.Interval = 10
        Me.tmrDoSave.Enabled = True

    End Sub

    Public nResult As Integer
    Public nNewAzureTrackReference As Integer

    Private Sub tmrDoSave_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDoSave.Tick

        ' The timer is stopped before saving, so a later tick cannot start a second save.
        Me.tmrDoSave.Enabled = False

        If Me.SaveAsVersion = True Then
            Me.nResult = moCaseDoc.SaveAsVersion2(nNewAzureTrackReference)
        Else
            Me.nResult = moCaseDoc.SaveToCase2(False, nNewAzureTrackReference)
        End If

        Me.Close()

    End Sub

    Public moCaseDoc As CaseDoc

    Public Property SaveAsVersion As Boolean = False

End Class
