Imports System.Windows.Forms

''' <summary>
''' Answers the modal dialogs (MsgBox, forms) that code run inside Answer shows on the test's thread: a timer of that
''' thread, which ticks inside the dialog's own message loop, closes each with the given result and keeps its text.
''' </summary>
Public Class Dialogs
    Public ReadOnly Texts As New List(Of String)

    ''' <summary>All the dialogs' titles and texts, as one string.</summary>
    Public ReadOnly Property Text As String
        Get
            Return String.Join(" | ", Texts)
        End Get
    End Property

    Public Shared Function Answer(ByVal oResult As DialogResult, ByVal oAction As Action) As Dialogs
        Dim oDialogs As New Dialogs
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick,
                Sub()
                    For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                        If oForm.Modal Then
                            ' Mono's message box draws its text itself and keeps it in a field.
                            Dim oField = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            oDialogs.Texts.Add(oForm.Text & ": " & If(oField Is Nothing, String.Join(" ", oForm.Controls.Cast(Of Control).Select(Function(o) o.Text)), oField.GetValue(oForm)))
                            oForm.DialogResult = oResult
                        End If
                    Next
                End Sub
            oTimer.Start()
            oAction()
        End Using
        Return oDialogs
    End Function
End Class
