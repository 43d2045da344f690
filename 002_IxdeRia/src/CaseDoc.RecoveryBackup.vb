' Moves an Office document that is open from the local MoveActionTemp or ReadOnlyTemp folder into
' a recovery folder, then tells the user where it went. The document is saved under its own file
' name in that folder through the Word, Excel or PowerPoint SaveAs call, and the temporary file is
' then deleted. After that a warning names the new path and CheckConnection is raised. Any failure
' before the temporary file is deleted ends the sub silently.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Imports Microsoft.Office.Core

Imports System.Runtime.InteropServices

Imports Microsoft.Win32



Partial Public Class CaseDoc


    Private Sub SaveToRecoveryBackupAndWarn(ByVal oDoc As Object, ByVal sRecoveryBackup As String)
        Dim sLocalMoveActionTemp As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "MoveActionTemp")
        Dim sLocalReadOnlyTemp As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp")

        Dim sOrigDocFullname As String = oDoc.FullName

        ' IndexOf returning 0 means the document path starts with one of the two temp folder
        ' paths, and this comparison is case-sensitive. Documents stored anywhere else are left
        ' untouched.
        If sOrigDocFullname.IndexOf(sLocalMoveActionTemp) = 0 Or sOrigDocFullname.IndexOf(sLocalReadOnlyTemp) = 0 Then

            If Not String.IsNullOrEmpty(sRecoveryBackup) Then

                Try
                    ' For example, the folder C:\R and the document ...\ReadOnlyTemp\a.docx give
                    ' C:\R\a.docx.
                    sRecoveryBackup = Path.Combine(sRecoveryBackup, Path.GetFileName(oDoc.FullName))
                Catch
                    Exit Sub
                End Try

                If File.Exists(sRecoveryBackup) Then
                    Try
                        ' Attributes are cleared first so that a read-only old copy can still be
                        ' deleted before the new save.
                        File.SetAttributes(sRecoveryBackup, FileAttributes.Normal)
                        File.Delete(sRecoveryBackup)
                    Catch
                        ' If the older copy cannot be removed, or the save fails, the
                        ' temporary file is kept and no warning is shown.
                        Exit Sub
                    End Try
                End If

                ' If the object is none of the three types, nothing is saved, but the temporary
                ' file is still deleted and the warning is still shown.
                If TypeOf (oDoc) Is Word.Document Then
                    Try
                        Dim oWordDoc As Word.Document = oDoc
                        oWordDoc.SaveAs2(sRecoveryBackup)
                    Catch
                        Exit Sub
                    End Try

                End If

                If TypeOf (oDoc) Is Excel.Workbook Then
                    Try
                        Dim oExcelBook As Excel.Workbook = oDoc
                        oExcelBook.SaveAs(sRecoveryBackup)
                    Catch
                        Exit Sub
                    End Try
                End If

                If TypeOf (oDoc) Is PowerPoint.Presentation Then
                    Try
                        Dim oPPres As PowerPoint.Presentation = oDoc
                        oPPres.SaveAs(sRecoveryBackup)
                    Catch
                        Exit Sub
                    End Try
                End If

            Else
                ' With no recovery folder no copy can be saved, so the temporary file is kept.
                Exit Sub
            End If

            ' Errors here are ignored, so the warning appears even if the temporary file remains.
            Try
                File.SetAttributes(sOrigDocFullname, FileAttributes.Normal)
                File.Delete(sOrigDocFullname)
            Catch

            End Try

            MsgBox("WARNING" + vbCrLf + vbCrLf + _
                    "Your file could not be saved back to its original local location" + vbCrLf + vbCrLf + _
                    "Your changes were saved to " & sRecoveryBackup & vbCrLf + vbCrLf + _
                    "If you wish to keep these changes you must Save your document As its original file name", _
                    MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Please note!")

            RaiseEvent CheckConnection()

        End If

    End Sub

End Class
