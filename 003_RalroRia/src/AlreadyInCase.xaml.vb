' A WPF dialog that asks how to save a document and reports the choice back through public
' properties after it closes. Each button validates the name field, sets nResult, DocumentName and
' VersionComment, then closes. The caller should set DocumentName before showing the dialog,
' because the text-changed handler and Cancel compare the edited name with it to decide which
' buttons stay enabled. The "****" placeholders in the title and text are replaced with CaseLabel.
Imports System.Windows

''' <summary>
''' Interaction logic for AlreadyInCase.xaml
''' </summary>
Partial Public Class AlreadyInCaseDialog
    Inherits Window


    Public Property VersionComment As String
    Public Property DocumentName As String
    ''' <summary>
    ''' Set when the dialog closes: 0 means cancelled, 1 Save As, 2 Save, 3 Save As Version.
    ''' </summary>
    Public Property nResult As Integer

    Private Property mbSaveAsOnly As Boolean = False

    ''' <summary>
    ''' Setting True collapses the Save button, leaving only the other save options visible.
    ''' </summary>
    Public Property SaveAsOnly As Boolean
        Get

            Return mbSaveAsOnly
        End Get
        Set(value As Boolean)
            mbSaveAsOnly = value
            If mbSaveAsOnly Then
                btnSave.Visibility = Windows.Visibility.Collapsed
            Else
                btnSave.Visibility = Windows.Visibility.Visible
            End If

        End Set
    End Property

    ''' <summary>
    ''' Shared by both version buttons and works in two steps: the first click opens the comment
    ''' panel prefilled with "Modified by" and the handler name, and disables the other buttons; a
    ''' second click needs a non-blank comment and returns 3.
    ''' </summary>
    Private Sub btnSaveAsVersion_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAsVersion.Click, btnSaveAsVersion2.Click
        If txtDocumentName.Text.Trim = "" Then
            MsgBox("Please enter a valid Document Name", MsgBoxStyle.Information, "Cannot save")
            Exit Sub
        Else
            ' The panel's visibility records which step of the two-click flow the user is in.
            If gVersionComment.Visibility <> Windows.Visibility.Visible Then
                btnSave.IsEnabled = False
                btnSaveAs.IsEnabled = False
                btnSaveAsVersion.IsEnabled = False
                gVersionComment.Visibility = Windows.Visibility.Visible
                txtVersionComment.Text = "Modified by " & ComponentLogon.LogonHandler.sHandler
                txtVersionComment.SelectAll()
                txtVersionComment.Focus()

                Exit Sub
            Else
                If txtVersionComment.Text.Trim = "" Then
                    MsgBox("Please enter a comment for this version", MsgBoxStyle.Information, "Cannot save")
                    Exit Sub
                End If

                VersionComment = txtVersionComment.Text
                DocumentName = txtDocumentName.Text
                nResult = 3
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the comment panel is open, Cancel only closes the panel and restores the buttons; a
    ''' second Cancel closes the dialog with result 0.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If gVersionComment.Visibility = Windows.Visibility.Visible Then
            gVersionComment.Visibility = Windows.Visibility.Collapsed
            ' Save and version stay disabled if the name was edited, matching the rule in the
            ' text-changed handler.
            btnSave.IsEnabled = (txtDocumentName.Text = Me.DocumentName)
            btnSaveAs.IsEnabled = True
            btnSaveAsVersion.IsEnabled = (txtDocumentName.Text = Me.DocumentName)
            txtVersionComment.Text = ""
            Exit Sub
        End If


        nResult = 0
        VersionComment = ""
        Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If txtDocumentName.Text.Trim = "" Then
            MsgBox("Please enter a valid Document Name", MsgBoxStyle.Information, "Cannot save")
            Exit Sub
        Else
            nResult = 2
            VersionComment = ""
            DocumentName = txtDocumentName.Text
            Close()
        End If

    End Sub

    Private Sub btnSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAs.Click
        If txtDocumentName.Text.Trim = "" Then
            MsgBox("Please enter a valid Document Name", MsgBoxStyle.Information, "Cannot save")
            Exit Sub
        Else
            nResult = 1
            VersionComment = ""
            DocumentName = txtDocumentName.Text
            Close()
        End If

    End Sub

    ''' <summary>
    ''' Save and the version buttons apply only to the original name: with DocumentName "Report",
    ''' typing "Report2" disables them and leaves only Save As enabled.
    ''' </summary>
    Private Sub txtDocumentName_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtDocumentName.TextChanged
        If txtDocumentName.Text <> Me.DocumentName Then
            btnSave.IsEnabled = False
            btnSaveAsVersion.IsEnabled = False
            btnSaveAsVersion2.IsEnabled = False
        Else
            btnSave.IsEnabled = True
            btnSaveAsVersion.IsEnabled = True
            btnSaveAsVersion2.IsEnabled = True
        End If
    End Sub

    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = Me.Title.Replace("****", CaseLabel)
        btnSaveAs.ToolTip = "Creates a new document on the same " & CaseLabel & " or a different " & CaseLabel
        tbFoundInCase.Text = tbFoundInCase.Text.Replace("****", CaseLabel)
        tbCaseLabel.Text = CaseLabel & ":"


    End Sub
    
End Class
