' Normalises bracketed tags in a Word document and saves Excel workbooks to a given path.
' UpdateWordTags drives Word through late-bound COM. It first puts the active window into a single
' print-layout pane. Then, for the current page header, the current page footer and finally the
' main text, it selects the whole story and retypes every bracketed match in place. Each COM
' object it fetches is released in a Finally block, and each step swallows its own errors, so a
' failure in one story does not stop the later ones. The save helpers remove any other file at the
' target path before calling Workbook.SaveAs, and the short overloads forward fixed defaults to
' the full ones.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports KHNetworkSecurity
Imports KHCommonControls

Partial Public Class CaseDoc

    ''' <summary>
    ''' Takes the document as Object, so every Word call is late bound. oDoc itself is never
    ''' released here, so the caller keeps ownership of it.
    ''' </summary>
    Public Shared Sub UpdateWordTags(ByVal oDoc As Object)
        Dim oWindow As Object = Nothing
        Dim oApp As Object = Nothing
        Dim oView As Object = Nothing
        Dim sText As String = String.Empty

        Try
            '# fix window issue
            oWindow = oDoc.ActiveWindow
            oApp = oDoc.Application
            oView = oWindow.View

            ' SplitSpecial 0 is wdPaneNone. Any other value means a special second pane is open,
            ' and that pane is closed before the view is changed.
            If oView.SplitSpecial <> 0 Then
                oWindow.Panes(2).Close()
            End If

            Dim oPane As Object = Nothing
            Dim oPaneView As Object = Nothing

            Try
                oPane = oWindow.ActivePane
                oPaneView = oPane.View

                ' Normal (1) and outline (2) views cannot host header editing, so they are
                ' switched to print layout (3) before SeekView is set. SeekView 9 moves editing
                ' into the current page header.
                If oPaneView.Type = 1 Or oPaneView.Type = 2 Then
                    oPaneView.Type = 3
                End If
                oWindow.ActivePane.View.SeekView = 9
            Catch
            Finally
                If Not oPaneView Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPaneView)
                    Catch
                    End Try
                    oPaneView = Nothing
                End If
                If Not oPane Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPane)
                    Catch
                    End Try
                    oPane = Nothing
                End If
            End Try

            Dim oSel As Object = Nothing
            Dim oFind As Object = Nothing
            Dim oRange As Object = Nothing

            Try
                oSel = oApp.Selection
                oSel.WholeStory()

                oFind = oSel.Find
                ' The pattern matches "[" followed by one or more characters that are not "]" and
                ' then "]", so "[Client Name]" matches but "[]" does not. Wrap 0 (wdFindStop) ends
                ' the search at the end of the story instead of restarting, which is what lets the
                ' While loop finish.
                oFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=0)
                While oFind.Found
                    sText = ""

                    Try
                        oRange = oSel.Range
                        sText = oRange.Text
                    Catch
                    Finally
                        If Not oRange Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oRange)
                            Catch
                            End Try
                            oRange = Nothing
                        End If
                    End Try

                    ' Typing the captured text over the selection replaces the match with the same
                    ' characters entered as new text and leaves the insertion point after it. The
                    ' argument-less Execute below therefore resumes forward from there with the
                    ' same settings. If reading the range failed, sText is still empty and an
                    ' empty string is typed over the match.
                    oSel.TypeText(Text:=sText)
                    oFind.Execute()
                End While

            Catch
            Finally
                If Not oFind Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oFind)
                    Catch
                    End Try
                    oFind = Nothing
                End If
                If Not oSel Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oSel)
                    Catch
                    End Try
                    oSel = Nothing
                End If
            End Try

            ' The same pane reset and view check run again before each story. This time they
            ' target the current page footer with SeekView 10.
            If oView.SplitSpecial <> 0 Then
                oWindow.Panes(2).Close()
            End If

            Try
                oPane = oWindow.ActivePane
                oPaneView = oPane.View

                If oPaneView.Type = 1 Or oPaneView.Type = 2 Then
                    oPaneView.Type = 3
                End If
                oWindow.ActivePane.View.SeekView = 10
            Catch
            Finally
                If Not oPaneView Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPaneView)
                    Catch
                    End Try
                    oPaneView = Nothing
                End If
                If Not oPane Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPane)
                    Catch
                    End Try
                    oPane = Nothing
                End If
            End Try

            Try
                oSel = oApp.Selection
                oSel.WholeStory()

                oFind = oSel.Find
                oFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=0)
                While oFind.Found
                    sText = ""

                    Try
                        oRange = oSel.Range
                        sText = oRange.Text
                    Catch
                    Finally
                        If Not oRange Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oRange)
                            Catch
                            End Try
                            oRange = Nothing
                        End If
                    End Try

                    ' This is the same retyping loop as for the header, now over the footer story
                    ' selected by WholeStory.
                    oSel.TypeText(Text:=sText)
                    oFind.Execute()
                End While

            Catch
            Finally
                If Not oFind Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oFind)
                    Catch
                    End Try
                    oFind = Nothing
                End If
                If Not oSel Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oSel)
                    Catch
                    End Try
                    oSel = Nothing
                End If
            End Try

            If oView.SplitSpecial <> 0 Then
                oWindow.Panes(2).Close()
            End If

            Try
                oPane = oWindow.ActivePane
                oPaneView = oPane.View

                If oPaneView.Type = 1 Or oPaneView.Type = 2 Then
                    oPaneView.Type = 3
                End If
                ' SeekView 0 returns to the main document, so this last pass covers the body text
                ' and also leaves the window on it when the method ends.
                oWindow.ActivePane.View.SeekView = 0
            Catch
            Finally
                If Not oPaneView Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPaneView)
                    Catch
                    End Try
                    oPaneView = Nothing
                End If
                If Not oPane Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oPane)
                    Catch
                    End Try
                    oPane = Nothing
                End If
            End Try

            Try
                oSel = oApp.Selection
                oSel.WholeStory()

                oFind = oSel.Find
                oFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=0)
                While oFind.Found
                    sText = ""

                    Try
                        oRange = oSel.Range
                        sText = oRange.Text
                    Catch
                    Finally
                        If Not oRange Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(oRange)
                            Catch
                            End Try
                            oRange = Nothing
                        End If
                    End Try

                    oSel.TypeText(Text:=sText)
                    oFind.Execute()
                End While

            Catch
            Finally
                If Not oFind Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oFind)
                    Catch
                    End Try
                    oFind = Nothing
                End If
                If Not oSel Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(oSel)
                    Catch
                    End Try
                    oSel = Nothing
                End If
            End Try

        Catch
        Finally
            ' Only the view and window are released here, because oPane, oSel, oFind and oRange
            ' were already released and cleared by their inner Finally blocks.
            If Not oView Is Nothing Then
                Try
                    Marshal.ReleaseComObject(oView)
                Catch
                End Try
                oView = Nothing
            End If
            If Not oWindow Is Nothing Then
                Try
                    Marshal.ReleaseComObject(oWindow)
                Catch
                End Try
                oWindow = Nothing
            End If
        End Try
    End Sub

#Region "Save Document"
    ''' <summary>
    ''' Delegates to the three-argument overload with False as the last argument.
    ''' nNewAzureTrackReference is passed ByRef, so any value the overload writes reaches this
    ''' caller.
    ''' </summary>
    Private Function SaveWordDocument(ByRef nNewAzureTrackReference As Integer, ByVal sNewVersionComment As String) As Boolean

        Return SaveWordDocument(nNewAzureTrackReference, sNewVersionComment, False)
    End Function

    ''' <summary>
    ''' Writes the workbook to sFileSaveAs, first removing whatever file already sits there.
    ''' </summary>
    Private Sub SaveExcelDocumentAs(ByVal oDocE As Microsoft.Office.Interop.Excel.Workbook, ByVal sFileSaveAs As String, ByVal bSaveDefault As Boolean)
        Try
            ' Deletion is skipped when the target equals the workbook's own current path, since
            ' that is the file being saved over. Errors from the existence check or the delete are
            ' swallowed, so SaveAs still runs and any clash surfaces there.
            If (Not oDocE.FullName = sFileSaveAs) AndAlso NetworkSecurity.FileExists(sFileSaveAs) Then
                NetworkSecurity.DeleteFileHard(sFileSaveAs)
            End If
        Catch
        End Try
        ' When bSaveDefault is False no format is passed, so SaveAs picks the format itself. When
        ' it is True the workbook is written as xlOpenXMLWorkbook (.xlsx). Both branches use
        ' exclusive access and xlLocalSessionChanges, so this session's edits win without a
        ' prompt. Exceptions from SaveAs are not caught and reach the caller.
        If bSaveDefault = False Then
            oDocE.SaveAs(sFileSaveAs, AccessMode:=Excel.XlSaveAsAccessMode.xlExclusive, ConflictResolution:=Excel.XlSaveConflictResolution.xlLocalSessionChanges)
        Else
            oDocE.SaveAs(sFileSaveAs, Excel.XlFileFormat.xlOpenXMLWorkbook, AccessMode:=Excel.XlSaveAsAccessMode.xlExclusive, ConflictResolution:=Excel.XlSaveConflictResolution.xlLocalSessionChanges)
        End If
    End Sub

    ''' <summary>
    ''' Convenience overload that saves without forcing the .xlsx format.
    ''' </summary>
    Private Sub SaveExcelDocumentAs(ByVal oDocE As Microsoft.Office.Interop.Excel.Workbook, ByVal sFileSaveAs As String)
        SaveExcelDocumentAs(oDocE, sFileSaveAs, False)
    End Sub

#End Region

End Class
