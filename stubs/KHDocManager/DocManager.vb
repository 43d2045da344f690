' Stand-in for the maker's KHDocManager library: DocManager.ConvertDocument turns an Office Open XML
' file (template, macro-enabled or not) into the standard document type its extension names
' (.docx, .xlsx, .pptx), dropping any macro project, with the served DocumentFormat.OpenXml package.
Namespace KHDocManager

    Public Class DocManager

        ''' <summary>
        ''' Converts sSourceFile to the standard format of its extension and writes it to
        ''' sTargetFile, or over sSourceFile when sTargetFile is empty. Throws when the file is not
        ''' an Open XML package of that kind.
        ''' </summary>
        Public Shared Sub ConvertDocument(sSourceFile As String, sTargetFile As String)
            If String.IsNullOrEmpty(sTargetFile) Then
                sTargetFile = sSourceFile
            ElseIf Not String.Equals(Path.GetFullPath(sSourceFile), Path.GetFullPath(sTargetFile), StringComparison.OrdinalIgnoreCase) Then
                File.Copy(sSourceFile, sTargetFile, True)
            End If
            File.SetAttributes(sTargetFile, FileAttributes.Normal)
            Select Case Path.GetExtension(sTargetFile).ToLowerInvariant()
                Case ".docx"
                    Using oDoc As WordprocessingDocument = WordprocessingDocument.Open(sTargetFile, True)
                        If oDoc.MainDocumentPart.VbaProjectPart IsNot Nothing Then oDoc.MainDocumentPart.DeletePart(oDoc.MainDocumentPart.VbaProjectPart)
                        oDoc.ChangeDocumentType(WordprocessingDocumentType.Document)
                    End Using
                Case ".xlsx"
                    Using oDoc As SpreadsheetDocument = SpreadsheetDocument.Open(sTargetFile, True)
                        If oDoc.WorkbookPart.VbaProjectPart IsNot Nothing Then oDoc.WorkbookPart.DeletePart(oDoc.WorkbookPart.VbaProjectPart)
                        oDoc.ChangeDocumentType(SpreadsheetDocumentType.Workbook)
                    End Using
                Case ".pptx"
                    Using oDoc As PresentationDocument = PresentationDocument.Open(sTargetFile, True)
                        If oDoc.PresentationPart.VbaProjectPart IsNot Nothing Then oDoc.PresentationPart.DeletePart(oDoc.PresentationPart.VbaProjectPart)
                        oDoc.ChangeDocumentType(PresentationDocumentType.Presentation)
                    End Using
                Case Else
                    Throw New NotSupportedException("Cannot convert " & Path.GetFileName(sTargetFile) & ": not a .docx, .xlsx or .pptx name")
            End Select
        End Sub

    End Class

End Namespace
