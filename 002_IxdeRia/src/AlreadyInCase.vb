Public Class AlreadyInCase
    ''' <summary>
    ''' Closing with the title bar X leaves nResult at 0, so it reads as cancel.
    ''' </summary>
    Public nResult As Integer = 0 '0 = cancel, 1= new copy, 2 = existing doc, 3 = new version of existing doc
    Public sNewVersionComment As String


    Private Sub btnSaveNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveNew.Click
        nResult = 1
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If Not btnSaveNew.Enabled Then
            'By disabling this we are indicating we are somewhere in the 'New Version' wizard so let's bring the screen back to the original state
            btnSaveNew.Enabled = True
            btnSaveExisting.Enabled = True
            lblVersionComment.Visible = False
            btnNewVersionOK.Visible = False
            tbVersionComment.Visible = False
            ' Must match the collapsed height; the version panel sits below it.
            Me.Height = 286
            Exit Sub
        End If
        nResult = 0
        Me.Close()
    End Sub

    Private Sub btnSaveExisting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveExisting.Click
        nResult = 2
        Me.Close()
    End Sub

    Private Sub btnSaveNewVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveNewVersion.Click
        ' Tall enough to show the comment box and Ok button, which end at y 338.
        Me.Height = 384
        lblVersionComment.Visible = True
        tbVersionComment.Visible = True
        btnNewVersionOK.Visible = True
        btnSaveExisting.Enabled = False
        btnSaveNew.Enabled = False
    End Sub

    Private Sub btnNewVersionOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewVersionOK.Click
        ' A blank or whitespace-only comment is ignored and the dialog stays open; the stored
        ' comment keeps its untrimmed text.
        If tbVersionComment.Text.Trim = "" Then Exit Sub
        sNewVersionComment = tbVersionComment.Text
        nResult = 3
        Me.Close()
    End Sub
End Class
