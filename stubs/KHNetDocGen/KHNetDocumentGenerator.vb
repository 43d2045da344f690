' Stand-in for the maker's KHNetDocGen library: lists the fields of a .docx or .xlsx template, that
' is its [tag] texts (the bracketed tags CaseDoc.UpdateWordTags works on, e.g. "[sys:Name]") and its
' MERGEFIELD names, read with the served DocumentFormat.OpenXml package.
Namespace KHNetDocGen

    ''' <summary>A document to work on and, after GetDocumentFields, its fields.</summary>
    Public Class DocumentToGenerate
        ''' <summary>Path of the template or document.</summary>
        Public Property Document As String = String.Empty
        ''' <summary>Working copy of Document; read instead of it when set.</summary>
        Public Property TempFile As String = String.Empty
        ''' <summary>&lt;Fields&gt;&lt;Field id="sys:Name"/&gt;...&lt;/Fields&gt;, one element per distinct field, in order.</summary>
        Public Property Fields As New XmlDocument
    End Class

    Public Class KHNetDocumentGenerator

        Private Shared ReadOnly moFieldPattern As New Regex("\[([^\[\]]+)\]|MERGEFIELD\s+""?([^""\s\\]+)", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Fills oDoc.Fields with the fields found in oDoc.TempFile (or oDoc.Document). oSession is the
        ''' generator session of the maker's library; the callers pass Nothing and it is not used here.
        ''' </summary>
        Public Shared Sub GetDocumentFields(oSession As Object, oDoc As DocumentToGenerate)
            Dim sFile As String = If(String.IsNullOrEmpty(oDoc.TempFile), oDoc.Document, oDoc.TempFile)
            Dim oTexts As New List(Of String)
            Select Case Path.GetExtension(sFile).ToLowerInvariant()
                Case ".docx", ".docm", ".dotx", ".dotm"
                    Using oWord As WordprocessingDocument = WordprocessingDocument.Open(sFile, False)
                        Dim oMain As MainDocumentPart = oWord.MainDocumentPart
                        Dim oParts As New List(Of OpenXmlPart) From {oMain, oMain.FootnotesPart, oMain.EndnotesPart}
                        oParts.AddRange(oMain.HeaderParts)
                        oParts.AddRange(oMain.FooterParts)
                        For Each oPart As OpenXmlPart In oParts
                            If oPart Is Nothing OrElse oPart.RootElement Is Nothing Then Continue For
                            ' A paragraph's text joins its runs, so a tag split over runs is found whole.
                            oTexts.AddRange(oPart.RootElement.Descendants(Of Wordprocessing.Paragraph)().Select(Function(p) p.InnerText))
                            oTexts.AddRange(oPart.RootElement.Descendants(Of Wordprocessing.SimpleField)().Select(Function(f) CStr(f.Instruction?.Value)))
                        Next
                    End Using
                Case ".xlsx", ".xlsm", ".xltx", ".xltm"
                    Using oExcel As SpreadsheetDocument = SpreadsheetDocument.Open(sFile, False)
                        Dim oStrings = oExcel.WorkbookPart.SharedStringTablePart
                        If oStrings IsNot Nothing Then oTexts.AddRange(oStrings.SharedStringTable.Elements(Of Spreadsheet.SharedStringItem)().Select(Function(s) s.InnerText))
                        For Each oSheet As WorksheetPart In oExcel.WorkbookPart.WorksheetParts
                            oTexts.AddRange(oSheet.Worksheet.Descendants(Of Spreadsheet.InlineString)().Select(Function(s) s.InnerText))
                        Next
                    End Using
                Case Else
                    Throw New NotSupportedException("No fields can be read from " & Path.GetFileName(sFile))
            End Select

            Dim oXml As New XmlDocument
            Dim oRoot As XmlElement = oXml.AppendChild(oXml.CreateElement("Fields"))
            Dim oSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sText As String In oTexts
                If String.IsNullOrEmpty(sText) Then Continue For
                For Each oMatch As Match In moFieldPattern.Matches(sText)
                    Dim sId As String = If(oMatch.Groups(1).Success, oMatch.Groups(1).Value, oMatch.Groups(2).Value).Trim()
                    If sId.Length > 0 AndAlso oSeen.Add(sId) Then
                        CType(oRoot.AppendChild(oXml.CreateElement("Field")), XmlElement).SetAttribute("id", sId)
                    End If
                Next
            Next
            oDoc.Fields = oXml
        End Sub

    End Class

End Namespace
