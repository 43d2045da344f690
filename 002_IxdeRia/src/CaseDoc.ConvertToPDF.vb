' Converts an office document to PDF by driving Word, PowerPoint or Excel through COM interop. The
' source is first copied into the temp folder, so the export writes the PDF next to that copy
' under the same base name with a ".PDF" extension. The application is chosen from the extension
' argument. It opens the file, exports it and is shut down again. The PDF path is returned only if
' that file exists afterwards. Any failure returns "" after trying to quit the application, and
' extensions not listed return the input path.
Imports Microsoft.Office.Interop

Partial Public Class CaseDoc

    ''' <summary>
    ''' strExtension is compared case-sensitively against upper-case literals without a dot, so
    ''' callers must pass e.g. "DOCX". bIncludeTrackChanges only affects the Word branch.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, ByVal sTempFolder As String, ByVal strExtension As String, ByVal bIncludeTrackChanges As Boolean) As String
        ConvertToPDF = ""
        Dim sTempFile As String = ""
        ' An empty path skips the copy, and the later Open call then fails into the branch's
        ' Catch, giving "".
        If strOriginalFileDoc <> "" Then
            Try
                ' LastIndexOf returns -1 when there is no backslash, so +1 gives 0 and the whole
                ' string is kept; "C:\Cases\memo.docx" becomes "memo.docx".
                sTempFile = strOriginalFileDoc.Substring(strOriginalFileDoc.LastIndexOf("\") + 1)
            Catch ex As Exception
                sTempFile = strOriginalFileDoc
            End Try
            'Copy the original file to the temp file
            Try
                ' The copy overwrites an existing temp file. If it throws, the failure is ignored
                ' and the path stays on the original, so the PDF is then written beside the
                ' original file.
                KHNetworkSecurity.NetworkSecurity.FileCopy(strOriginalFileDoc, sTempFolder & "\" & sTempFile, True)
                strOriginalFileDoc = sTempFolder & "\" & sTempFile
            Catch ex As Exception

            End Try
        End If
        'Convert the file to PDF
        Select Case strExtension
            Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML", "ODT", "MHT", "MHTML"
                Dim oWord As Word.Application = Nothing
                Try
                    oWord = New Word.Application()

                    'Check if the current version of Word is 2007 or newer because
                    ' object failures with Office version is too high: 11.0.5614   no "Quit" in this version
                    Dim iVersionNumber As Integer = 0
                    ' 012345
                    ' 14.0.5115    14
                    Try
                        Dim sFullVerNumber As String = oWord.Version.Trim
                        ' "14.0.5115" gives the substring "14", implicitly converted to Integer. A
                        ' version with no "." makes Substring(0, -1) throw, leaving iVersionNumber
                        ' at 0, which the next check rejects.
                        iVersionNumber = sFullVerNumber.Substring(0, sFullVerNumber.IndexOf("."))
                    Catch ex As Exception

                    End Try
                    ' Versions under 12, including an unreadable version, close Word without
                    ' saving and produce "".
                    If iVersionNumber < 12 Then
                        'Word 2003 or older
                        oWord.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                        Try
                            oWord = Nothing
                        Catch ex As Exception

                        End Try
                        Return ""
                    End If
                    ' Both branches are identical except for the export item:
                    ' wdExportDocumentWithMarkup shows tracked changes, wdExportDocumentContent
                    ' omits them.
                    If bIncludeTrackChanges Then
                        Dim oOpenedDoc As Word.Document = oWord.Documents.Open(strOriginalFileDoc)
                        ' The PDF path replaces everything after the last dot, e.g.
                        ' "C:\Temp\memo.docx" becomes "C:\Temp\memo.PDF". A path with no dot makes
                        ' Substring throw, which the outer Catch turns into "".
                        strOriginalFileDoc = strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                        ' The arguments are: do not open the PDF after export, optimise for print,
                        ' export the whole document (so the 1, 1 page range is unused), include
                        ' document properties, keep IRM, create no bookmarks, add structure tags,
                        ' bitmap missing fonts, and do not force PDF/A.
                        oOpenedDoc.ExportAsFixedFormat(strOriginalFileDoc, Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1,
                                                                        Word.WdExportItem.wdExportDocumentWithMarkup, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    Else
                        Dim oOpenedDoc As Word.Document = oWord.Documents.Open(strOriginalFileDoc)
                        strOriginalFileDoc = strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                        oOpenedDoc.ExportAsFixedFormat(strOriginalFileDoc, Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1,
                                                                    Word.WdExportItem.wdExportDocumentContent, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    End If
                    ' Quit(wdDoNotSaveChanges) closes Word without saving, so the opened document is discarded
                    ' rather than written back.
                    oWord.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                    Try
                        oWord = Nothing
                    Catch ex As Exception

                    End Try
                    Dim bPDFExists As Boolean = False
                    Try
                        ' strOriginalFileDoc already ends in ".PDF" here, so stripping and
                        ' re-adding the extension yields the same path.
                        bPDFExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bPDFExists Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If Not oWord Is Nothing Then
                            oWord.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                        End If
                        oWord = Nothing
                    Catch ex2 As Exception

                    End Try
                    Return ""
                End Try
            Case "PPT", "PPTX"
                Dim oPowerpoint As PowerPoint.Application = Nothing
                Dim oPresentation As PowerPoint.Presentation = Nothing
                Try
                    oPowerpoint = New PowerPoint.Application
                    ' DoEvents pumps this thread's message queue while PowerPoint starts. It is
                    ' repeated after each automation step below.
                    System.Windows.Forms.Application.DoEvents()

                    'Check if the current version of PowerPoint is 2010 or newer because
                    Dim iVersionNumber As Integer = 0
                    ' 012345
                    ' 14.0.5115    14
                    Try
                        Dim sFullVerNumber As String = oPowerpoint.Version.Trim
                        iVersionNumber = sFullVerNumber.Substring(0, sFullVerNumber.IndexOf("."))
                    Catch ex As Exception

                    End Try
                    ' PowerPoint needs major version 14 or higher. An unparsable version leaves 0
                    ' and takes this exit.
                    If iVersionNumber < 14 Then
                        'PowerPoint 2007 or older
                        Try
                            If Not oPowerpoint Is Nothing Then
                                oPowerpoint.Quit()
                            End If
                            oPowerpoint = Nothing
                        Catch ex As Exception

                        End Try
                        Return ""
                    End If

                    ' Opens the file read-write (ReadOnly msoFalse), not as untitled (Untitled
                    ' msoFalse), and with a window (WithWindow msoTrue).
                    oPresentation = oPowerpoint.Presentations.Open(strOriginalFileDoc, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        ' Export errors are swallowed here, so for PowerPoint the file-existence
                        ' check after the Select is the only signal of success. strOriginalFileDoc
                        ' is not reassigned, so the PDF path is rebuilt from it each time.
                        oPresentation.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF,
                                                          PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, Microsoft.Office.Core.MsoTriState.msoFalse, PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
                                                          PowerPoint.PpPrintOutputType.ppPrintOutputSlides, Microsoft.Office.Core.MsoTriState.msoFalse, Nothing, PowerPoint.PpPrintRangeType.ppPrintAll,
                                                          "", False, True, True, True, False, System.Reflection.Missing.Value)
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    ' The two half-second sleeps add about one second per conversion around
                    ' closing and quitting.
                    Threading.Thread.Sleep(500)

                    Try
                        ' Close and Quit each sit in their own Try so that a failure closing the
                        ' presentation still lets PowerPoint be asked to quit.
                        oPresentation.Close()
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        oPowerpoint.Quit()
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()

                    Threading.Thread.Sleep(500)

                Catch ex As Exception
                    Try
                        oPresentation = Nothing
                    Catch ex2 As Exception

                    End Try
                    Try
                        If Not oPowerpoint Is Nothing Then
                            Try
                                oPowerpoint.Quit()
                            Catch ex_2 As Exception

                            End Try
                        End If
                        oPowerpoint = Nothing
                    Catch ex2 As Exception

                    End Try
                    Return ""
                End Try
                'Check if the PDF exists
                Try
                    oPresentation = Nothing
                Catch ex As Exception

                End Try
                Try
                    ' On the normal path Quit was already called above. This second call is
                    ' wrapped so any error from the closed instance is ignored.
                    If Not oPowerpoint Is Nothing Then
                        Try
                            oPowerpoint.Quit()
                        Catch ex_2 As Exception

                        End Try
                    End If
                    oPowerpoint = Nothing
                Catch ex2 As Exception

                End Try
                Dim bPDFExists As Boolean = False
                Try
                    ' The PDF path is derived the same way as in the export call, so the check
                    ' looks at exactly the file PowerPoint was told to write.
                    bPDFExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                Catch ex As Exception
                    Return ""
                End Try
                If bPDFExists Then
                    Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                Else
                    Return ""
                End If
            Case "XLS", "XLSX", "CSV", "ODC", "ODS"
                Dim oExcel As Excel.Application = Nothing
                Dim oWorkbook As Excel.Workbook = Nothing
                Try
                    oExcel = New Excel.Application
                    ' A non-empty result is passed as the fifth positional argument of
                    ' Workbooks.Open, the Password, with UpdateLinks, ReadOnly and Format left at
                    ' their defaults.
                    Dim strPassword As String = GetPassword(strOriginalFileDoc)
                    If String.IsNullOrEmpty(strPassword) Then
                        oWorkbook = oExcel.Workbooks.Open(strOriginalFileDoc)
                    Else
                        oWorkbook = oExcel.Workbooks.Open(strOriginalFileDoc, , , , strPassword)
                    End If
                    ' The trailing 0 is the Quality argument, standard quality. Unlike PowerPoint,
                    ' an export failure here goes straight to the Catch.
                    oWorkbook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", 0)
                    ' Close(False) discards any changes so Excel does not prompt to save before
                    ' Quit.
                    oWorkbook.Close(False)
                    oExcel.Quit()
                    Try
                        oWorkbook = Nothing
                    Catch ex As Exception

                    End Try
                    Try
                        oExcel = Nothing
                    Catch ex As Exception

                    End Try
                    Dim bPDFExists As Boolean = False
                    Try
                        bPDFExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bPDFExists Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        ' The workbook is closed before Excel quits, each in its own Try, so a
                        ' failure closing the workbook still lets the application quit.
                        If Not oWorkbook Is Nothing Then
                            oWorkbook.Close(False)
                        End If
                        oWorkbook = Nothing
                    Catch ex2 As Exception

                    End Try
                    Try
                        If Not oExcel Is Nothing Then
                            oExcel.Quit()
                        End If
                        oExcel = Nothing
                    Catch ex2 As Exception

                    End Try
                    Return ""
                End Try
            Case Else
                ' Other extensions are not converted. The caller gets the temp copy's path when
                ' the copy succeeded, otherwise the original path or "".
                Return strOriginalFileDoc
        End Select
    End Function

End Class
