' Stand-in for the Office host's Word object model (Microsoft.Office.Interop.Word): documents are real
' .docx/.docm/.dotx/.dotm files opened with DocumentFormat.OpenXml. Text positions count the w:t text
' of each paragraph plus one character (vbCr) for its mark, as Word's Range.Text does. Stories are the
' body, then each header and footer part. Fields: DOCPROPERTY results come from the custom properties.

Namespace Microsoft.Office.Interop.Word

    Public Enum WdSaveFormat
        wdFormatDocumentDefault = 16
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
    End Enum

    Public Enum WdStoryType
        wdMainTextStory = 1
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum

    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum

    Public Enum WdExportItem
        wdExportDocumentContent = 0
        wdExportDocumentWithMarkup = 7
    End Enum

    Public Enum WdExportCreateBookmarks
        wdExportCreateNoBookmarks = 0
    End Enum

    Public Class Application

        Friend ReadOnly moDocs As New List(Of Document)
        Public ReadOnly Property Documents As New Documents(Me)

        ''' <summary>The document opened (or reopened) last; throws when none is open, as Word does.</summary>
        Public ReadOnly Property ActiveDocument As Document
            Get
                If moDocs.Count = 0 Then Throw New COMException("This command is not available because no document is open.")
                Return moDocs(moDocs.Count - 1)
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return ActiveDocument.moSelection
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        ''' <summary>
        ''' Fixed at "16.0"; Word reports the version of the application that is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            For Each oDoc In moDocs.ToArray()
                oDoc.Close(SaveChanges)
            Next
        End Sub

    End Class

    Public Class Documents

        Private ReadOnly moApp As Application

        Friend Sub New(ByVal oApp As Application)
            moApp = oApp
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moApp.moDocs.Count
            End Get
        End Property

        ''' <summary>Opens the file and makes it the active document; a file already open is activated.</summary>
        Public Function Open(ByVal FileName As Object) As Document
            Dim sFullName As String = Path.GetFullPath(CStr(FileName))
            Dim oDoc = moApp.moDocs.FirstOrDefault(Function(o) String.Equals(o.FullName, sFullName, StringComparison.OrdinalIgnoreCase))
            If oDoc Is Nothing Then oDoc = New Document(moApp, sFullName) Else moApp.moDocs.Remove(oDoc)
            moApp.moDocs.Add(oDoc)
            Return oDoc
        End Function

    End Class

    Public Class Document
        Inherits OfficeDocument

        Friend ReadOnly moSelection As Selection
        Public ReadOnly Property Application As Application
        Public ReadOnly Property ActiveWindow As Window

        Friend Sub New(ByVal oApp As Application, ByVal sFileName As String)
            Application = oApp
            moFile = New OfficeFile(sFileName, False, Function(s) WordprocessingDocument.Open(s, True))
            moSelection = New Selection(Me)
            ActiveWindow = New Window(Me)
        End Sub

        Private ReadOnly Property Package As WordprocessingDocument
            Get
                Return DirectCast(moFile.Package, WordprocessingDocument)
            End Get
        End Property

        Public Property Saved As Boolean
            Get
                Return moFile.Saved
            End Get
            Set(ByVal bValue As Boolean)
                moFile.Saved = bValue
            End Set
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return moFile.IsReadOnly
            End Get
        End Property

        ''' <summary>The WdSaveFormat number of the file's kind: 12 document, 13 macro-enabled, 14 template, 15 macro-enabled template.</summary>
        Public ReadOnly Property SaveFormat As Integer
            Get
                Return 12 + Array.IndexOf({WordprocessingDocumentType.Document, WordprocessingDocumentType.MacroEnabledDocument,
                                           WordprocessingDocumentType.Template, WordprocessingDocumentType.MacroEnabledTemplate}, Package.DocumentType)
            End Get
        End Property

        ''' <summary>The whole main story.</summary>
        Public Function Range() As Range
            Return New Range(Me, 0, 0, Integer.MaxValue)
        End Function

        ''' <summary>The first story of each kind (body, header, footer); further ones through NextStoryRange.</summary>
        Public ReadOnly Property StoryRanges As List(Of Range)
            Get
                Dim oList As New List(Of Range) From {Range()}
                For Each nType In {7, 9}
                    Dim nStory = Enumerable.Range(1, StoryParts.Count).FirstOrDefault(Function(n) StoryType(n) = nType)
                    If nStory > 0 Then oList.Add(New Range(Me, nStory, 0, Integer.MaxValue))
                Next
                Return oList
            End Get
        End Property

        Public Sub Save()
            moFile.Save()
        End Sub

        Public Sub SaveAs(ByVal FileName As Object)
            SaveAs2(FileName)
        End Sub

        ''' <summary>Saves under a new name; the kind (document/template, macro-enabled) follows FileFormat, else the extension.</summary>
        Public Sub SaveAs2(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing)
            Dim sFileName As String = If(FileName Is Nothing, FullName, CStr(FileName))
            Dim nFormat As Integer = If(FileFormat Is Nothing, -1, CInt(FileFormat))
            If nFormat = 16 Then nFormat = 12
            If nFormat < 12 OrElse nFormat > 15 Then
                nFormat = Array.IndexOf({".docx", ".docm", ".dotx", ".dotm"}, IO.Path.GetExtension(sFileName).ToLowerInvariant()) + 12
            End If
            If nFormat >= 12 AndAlso nFormat <> SaveFormat Then
                Package.ChangeDocumentType({WordprocessingDocumentType.Document, WordprocessingDocumentType.MacroEnabledDocument,
                                            WordprocessingDocumentType.Template, WordprocessingDocumentType.MacroEnabledTemplate}(nFormat - 12))
            End If
            moFile.SaveTo(sFileName)
        End Sub

        ''' <summary>SaveChanges: wdDoNotSaveChanges (0) discards changes, -1 (wdSaveChanges) saves them.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            moFile.Close(SaveChanges)
            Application.moDocs.Remove(Me)
        End Sub

        ''' <summary>Writes the body text as a PDF; the other arguments (range, items, bookmarks) do not change plain text.</summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat, ParamArray aOptions() As Object)
            ' Only PDF is accepted, and only the body text goes out, one line per paragraph, with
            ' the remaining options ignored. Word also exports XPS and renders the laid-out pages,
            ' with formatting, headers, footers and, when asked, markup.
            If ExportFormat <> WdExportFormat.wdExportFormatPDF Then Throw New NotSupportedException("Only PDF export is supported.")
            OfficeFile.WritePdf(OutputFileName, {StoryText(0).TrimEnd(ChrW(13)).Split(ChrW(13))})
        End Sub

        ' --- stories and their text ---

        Friend Function StoryParts() As List(Of OpenXmlPart)
            Dim oMain = Package.MainDocumentPart
            Return oMain.HeaderParts.Cast(Of OpenXmlPart)().Concat(oMain.FooterParts).ToList()
        End Function

        Friend Function StoryRoot(ByVal nStory As Integer) As OpenXmlElement
            If nStory = 0 Then Return Package.MainDocumentPart.Document.Body
            Return StoryParts()(nStory - 1).RootElement
        End Function

        ' wdMainTextStory 1, wdPrimaryHeaderStory 7, wdPrimaryFooterStory 9.
        Friend Function StoryType(ByVal nStory As Integer) As Integer
            If nStory = 0 Then Return WdStoryType.wdMainTextStory
            ' Every header part counts as the primary header story (7) and every footer part as
            ' the primary footer story (9). Word gives first-page and even-page headers and
            ' footers story types of their own.
            Return If(TypeOf StoryParts()(nStory - 1) Is HeaderPart, 7, 9)
        End Function

        ' Text nodes (w:t) of a story with their start positions; each paragraph's own nodes only.
        Friend Function StoryMap(ByVal nStory As Integer, ByRef sText As String) As List(Of Tuple(Of W.Text, Integer, W.Paragraph))
            Dim oMap As New List(Of Tuple(Of W.Text, Integer, W.Paragraph))
            Dim oText As New StringBuilder
            For Each oPara In StoryRoot(nStory).Descendants(Of W.Paragraph)()
                oMap.Add(Tuple.Create(CType(Nothing, W.Text), oText.Length, oPara))
                For Each oNode In oPara.Descendants(Of W.Text)().Where(Function(t) t.Ancestors(Of W.Paragraph)().First() Is oPara)
                    oMap.Add(Tuple.Create(oNode, oText.Length, oPara))
                    oText.Append(oNode.Text)
                Next
                oText.Append(vbCr)
            Next
            sText = oText.ToString()
            Return oMap
        End Function

        Friend Function StoryText(ByVal nStory As Integer) As String
            Dim sText As String = Nothing
            StoryMap(nStory, sText)
            Return sText
        End Function

        ' Replaces the text between two positions (paragraph marks stay) and inserts sNew at nStart;
        ' oField, when given, goes in after sNew.
        Friend Sub Replace(ByVal nStory As Integer, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal sNew As String, Optional ByVal oField As OpenXmlElement = Nothing)
            Dim sText As String = Nothing
            Dim oMap = StoryMap(nStory, sText)
            ' Text at the edge of a field's result goes outside the field.
            Dim oAt = oMap.FirstOrDefault(Function(t) t.Item1 IsNot Nothing AndAlso t.Item2 <= nStart AndAlso nStart <= t.Item2 + t.Item1.Text.Length AndAlso
                                              ((t.Item2 < nStart AndAlso nStart < t.Item2 + t.Item1.Text.Length) OrElse Not t.Item1.Ancestors(Of W.SimpleField)().Any()))
            For Each t In oMap.Where(Function(o) o.Item1 IsNot Nothing)
                Dim nFrom = Math.Max(t.Item2, nStart) - t.Item2, nTo = Math.Min(t.Item2 + t.Item1.Text.Length, nEnd) - t.Item2
                If nTo > nFrom Then SetText(t.Item1, t.Item1.Text.Remove(nFrom, nTo - nFrom))
            Next
            If oAt Is Nothing Then
                ' An empty paragraph (or one with no text before the mark): a new run at its end.
                Dim oPara = oMap.Last(Function(t) t.Item2 <= nStart).Item3
                If sNew <> "" Then oPara.AppendChild(NewRun(sNew, Nothing))
                If oField IsNot Nothing Then oPara.AppendChild(oField)
                Return
            End If
            Dim oNode = oAt.Item1, nLocal = nStart - oAt.Item2
            Dim sTail As String = oNode.Text.Substring(nLocal)
            SetText(oNode, oNode.Text.Substring(0, nLocal) & sNew)
            If oField IsNot Nothing Then
                ' The run is split at the insertion point and the field goes between the halves.
                Dim oRun = oNode.Parent
                If sTail <> "" Then
                    SetText(oNode, oNode.Text.Substring(0, nLocal + sNew.Length))
                    oRun.InsertAfterSelf(NewRun(sTail, oRun.GetFirstChild(Of W.RunProperties)()))
                End If
                oRun.InsertAfterSelf(oField)
            ElseIf sTail <> "" Then
                SetText(oNode, oNode.Text & sTail)
            End If
        End Sub

        Private Shared Sub SetText(ByVal oNode As W.Text, ByVal sText As String)
            oNode.Text = sText
            oNode.Space = SpaceProcessingModeValues.Preserve
        End Sub

        Friend Shared Function NewRun(ByVal sText As String, ByVal oProps As W.RunProperties) As W.Run
            Dim oRun As New W.Run()
            If oProps IsNot Nothing Then oRun.AppendChild(oProps.CloneNode(True))
            oRun.AppendChild(New W.Text(sText) With {.Space = SpaceProcessingModeValues.Preserve})
            Return oRun
        End Function

        ' The result of a DOCPROPERTY field code, or Nothing for other fields (left as they are).
        Friend Function FieldResult(ByVal sCode As String) As String
            ' Only DOCPROPERTY codes get a result here, so other fields keep their old result
            ' after an update in this stub. Word works out a result for every field type.
            Dim oMatch = Regex.Match(sCode, "^\s*DOCPROPERTY\s+(?:""([^""]*)""|(\S+))", RegexOptions.IgnoreCase)
            If Not oMatch.Success Then Return Nothing
            Dim oProps As New Microsoft.Office.Core.DocumentProperties(moFile), sName = oMatch.Groups(1).Value & oMatch.Groups(2).Value
            If oProps.Find(sName) Is Nothing Then Return "Error! Unknown document property name."
            Return oProps(sName).Value.ToString()
        End Function

        ' Refreshes the DOCPROPERTY fields of a story, simple (w:fldSimple) and complex (w:fldChar) ones.
        Friend Sub UpdateFields(ByVal nStory As Integer)
            Dim oRoot = StoryRoot(nStory)
            For Each oField In oRoot.Descendants(Of W.SimpleField)().ToList()
                SetResult(FieldResult(oField.Instruction?.Value), oField.Descendants(Of W.Text)().ToList())
            Next
            Dim nDepth As Integer = 0, oCode As New StringBuilder, oResult As New List(Of W.Text), bResult As Boolean
            For Each oNode In oRoot.Descendants().Where(Function(o) TypeOf o Is W.FieldChar OrElse TypeOf o Is W.FieldCode OrElse TypeOf o Is W.Text).ToList()
                Dim oChar = TryCast(oNode, W.FieldChar)
                If oChar IsNot Nothing AndAlso oChar.FieldCharType?.Value = W.FieldCharValues.Begin Then
                    nDepth += 1
                    If nDepth = 1 Then oCode.Clear() : oResult.Clear() : bResult = False
                ElseIf oChar IsNot Nothing AndAlso oChar.FieldCharType?.Value = W.FieldCharValues.Separate Then
                    If nDepth = 1 Then bResult = True
                ElseIf oChar IsNot Nothing AndAlso oChar.FieldCharType?.Value = W.FieldCharValues.End Then
                    If nDepth = 1 Then SetResult(FieldResult(oCode.ToString()), oResult)
                    nDepth = Math.Max(0, nDepth - 1)
                ElseIf nDepth = 1 AndAlso TypeOf oNode Is W.FieldCode AndAlso Not bResult Then
                    oCode.Append(DirectCast(oNode, W.FieldCode).Text)
                ElseIf nDepth = 1 AndAlso TypeOf oNode Is W.Text AndAlso bResult Then
                    oResult.Add(DirectCast(oNode, W.Text))
                End If
            Next
        End Sub

        Private Sub SetResult(ByVal sResult As String, ByVal oTexts As List(Of W.Text))
            If sResult Is Nothing OrElse oTexts.Count = 0 OrElse String.Concat(oTexts.Select(Function(t) t.Text)) = sResult Then Return
            SetText(oTexts(0), sResult)
            For Each oText In oTexts.Skip(1)
                oText.Text = ""
            Next
            moFile.Saved = False
        End Sub

    End Class

    ''' <summary>A span of one story: nStory 0 is the body, then headers and footers.</summary>
    Public Class Range

        Friend ReadOnly moDoc As Document
        Friend ReadOnly nStory, nStart, nEnd As Integer

        Friend Sub New(ByVal oDoc As Document, ByVal nStory As Integer, ByVal nStart As Integer, ByVal nEnd As Integer)
            moDoc = oDoc
            Me.nStory = nStory
            Me.nStart = nStart
            Me.nEnd = nEnd
        End Sub

        Public ReadOnly Property Text As String
            Get
                Dim sText = moDoc.StoryText(nStory)
                Dim nFrom = Math.Min(nStart, sText.Length)
                Return sText.Substring(nFrom, Math.Min(nEnd, sText.Length) - nFrom)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(moDoc, nStory)
            End Get
        End Property

        Public ReadOnly Property StoryType As WdStoryType
            Get
                Return CType(moDoc.StoryType(nStory), WdStoryType)
            End Get
        End Property

        ''' <summary>The next header (or footer) story after this one, Nothing after the last.</summary>
        Public ReadOnly Property NextStoryRange As Range
            Get
                Dim nCount = moDoc.StoryParts().Count
                For nNext = nStory + 1 To nCount
                    If nStory > 0 AndAlso moDoc.StoryType(nNext) = moDoc.StoryType(nStory) Then Return New Range(moDoc, nNext, 0, Integer.MaxValue)
                Next
                Return Nothing
            End Get
        End Property

    End Class

    Public Class Fields

        Private ReadOnly moDoc As Document
        Private ReadOnly mnStory As Integer

        Friend Sub New(ByVal oDoc As Document, ByVal nStory As Integer)
            moDoc = oDoc
            mnStory = nStory
        End Sub

        ''' <summary>Puts a field with the given code in place of the range (a simple field), its result
        ''' worked out at once; the selection moves after it when it was at the range.</summary>
        Public Sub Add(ByVal Range As Range, Optional ByVal Type As Object = Nothing, Optional ByVal Text As Object = Nothing, Optional ByVal PreserveFormatting As Object = Nothing)
            ' Type and PreserveFormatting are ignored, and Text is always taken as the whole field
            ' code, with no \* MERGEFORMAT switch added. In Word, Text holds the whole code only
            ' for wdFieldEmpty, and otherwise only what follows the type's keyword.
            ' PreserveFormatting, True by default in Word, adds \* MERGEFORMAT.
            Dim sCode As String = " " & CStr(Text).Trim() & " "
            Dim sResult As String = If(moDoc.FieldResult(sCode), "")
            Dim oField As New W.SimpleField(Document.NewRun(sResult, Nothing)) With {.Instruction = sCode}
            moDoc.Replace(Range.nStory, Range.nStart, Range.nEnd, "", oField)
            Dim oSel = moDoc.moSelection
            If oSel.nStory = Range.nStory AndAlso oSel.nStart = Range.nStart Then oSel.SetRange(Range.nStart + sResult.Length, Range.nStart + sResult.Length)
            moDoc.Saved = False
        End Sub

        ''' <summary>Refreshes the DOCPROPERTY fields of the whole story.</summary>
        Public Sub Update()
            ' A Sub here, while Word's Fields.Update returns a number, 0 when every field updated
            ' without error.
            moDoc.UpdateFields(mnStory)
        End Sub

    End Class

    ''' <summary>The insertion point or selected span of a document window.</summary>
    Public Class Selection

        Private ReadOnly moDoc As Document
        Friend nStory, nStart, nEnd As Integer
        Public ReadOnly Property Find As Find

        Friend Sub New(ByVal oDoc As Document)
            moDoc = oDoc
            Find = New Find(oDoc, Me)
        End Sub

        Public ReadOnly Property Start As Integer
            Get
                Return nStart
            End Get
        End Property

        Public Sub SetRange(ByVal Start As Integer, ByVal [End] As Integer)
            Dim nLength = moDoc.StoryText(nStory).Length
            nStart = Math.Max(0, Math.Min(Start, nLength))
            nEnd = Math.Max(nStart, Math.Min([End], nLength))
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(moDoc, nStory, nStart, nEnd)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(moDoc, nStory)
            End Get
        End Property

        ''' <summary>Types over the selection and leaves the insertion point after the text.</summary>
        Public Sub TypeText(ByVal Text As String)
            moDoc.Replace(nStory, nStart, nEnd, Text)
            nStart += Text.Length
            nEnd = nStart
            moDoc.Saved = False
        End Sub

        Public Sub WholeStory()
            SetRange(0, Integer.MaxValue)
        End Sub

        Friend Sub SeekStory(ByVal nNewStory As Integer)
            nStory = nNewStory
            SetRange(0, 0)
        End Sub

    End Class

    ''' <summary>Find on the selection's story: text or Word wildcards; a hit becomes the selection.</summary>
    Public Class Find

        Private ReadOnly moDoc As Document
        Private ReadOnly moSel As Selection
        Private msText As String = ""
        Private mbWildcards As Boolean
        Private mnWrap As Integer
        Private mnHitStart, mnHitEnd As Integer
        Public ReadOnly Property Found As Boolean

        Friend Sub New(ByVal oDoc As Document, ByVal oSel As Selection)
            moDoc = oDoc
            moSel = oSel
        End Sub

        ''' <summary>Searches from the selection (after it when it is the last hit); Wrap 0 stops at the end, 1 goes on from the start.</summary>
        Public Function Execute(Optional ByVal FindText As Object = Nothing, Optional ByVal MatchWildcards As Object = Nothing, Optional ByVal Wrap As Object = Nothing, Optional ByVal Format As Object = Nothing) As Boolean
            If FindText IsNot Nothing Then msText = CStr(FindText)
            If MatchWildcards IsNot Nothing Then mbWildcards = CBool(MatchWildcards)
            If Wrap IsNot Nothing Then mnWrap = CInt(Wrap)
            Dim sStory = moDoc.StoryText(moSel.nStory)
            Dim nFrom = If(_Found AndAlso moSel.nStart = mnHitStart AndAlso moSel.nEnd = mnHitEnd, moSel.nEnd, moSel.nStart)
            ' Word wildcard searches match case; plain ones do not.
            Dim oRegex As New Regex(If(mbWildcards, WildcardPattern(msText), Regex.Escape(msText)), If(mbWildcards, RegexOptions.None, RegexOptions.IgnoreCase))
            Dim oMatch = oRegex.Match(sStory, Math.Min(nFrom, sStory.Length))
            If Not oMatch.Success AndAlso mnWrap = 1 Then oMatch = oRegex.Match(sStory)
            _Found = oMatch.Success AndAlso oMatch.Length > 0
            If _Found Then
                moSel.SetRange(oMatch.Index, oMatch.Index + oMatch.Length)
                mnHitStart = moSel.nStart
                mnHitEnd = moSel.nEnd
            End If
            Return _Found
        End Function

        ' Word wildcards to .NET: \x literal, ? one character, * any run, @ one or more, [!..] not, < > word ends.
        Private Shared Function WildcardPattern(ByVal sWild As String) As String
            Dim oPattern As New StringBuilder, bClass As Boolean
            Dim Literal = Function(c As Char) If(Char.IsLetterOrDigit(c), c.ToString(), "\" & c)
            Dim i As Integer = 0
            While i < sWild.Length
                Dim c = sWild(i)
                If c = "\"c AndAlso i + 1 < sWild.Length Then
                    i += 1
                    oPattern.Append(Literal(sWild(i)))
                ElseIf bClass Then
                    bClass = c <> "]"c
                    oPattern.Append(If(c = "]"c OrElse c = "-"c, c.ToString(), Literal(c)))
                Else
                    Select Case c
                        Case "["c
                            bClass = True
                            oPattern.Append("[")
                            If i + 1 < sWild.Length AndAlso sWild(i + 1) = "!"c Then oPattern.Append("^") : i += 1
                        Case "?"c : oPattern.Append(".")
                        Case "*"c : oPattern.Append("[\s\S]*?")
                        Case "@"c : oPattern.Append("+")
                        Case "<"c : oPattern.Append("\b(?=\w)")
                        Case ">"c : oPattern.Append("\b(?<=\w)")
                        Case "("c, ")"c, "{"c, "}"c, ","c : oPattern.Append(c)
                        Case Else : oPattern.Append(Literal(c))
                    End Select
                End If
                i += 1
            End While
            Return oPattern.ToString()
        End Function

    End Class

    ''' <summary>The document's window: one pane, print layout, not split.</summary>
    Public Class Window

        Private ReadOnly moDoc As Document
        Public ReadOnly Property View As View
        Public ReadOnly Property ActivePane As Pane

        Friend Sub New(ByVal oDoc As Document)
            moDoc = oDoc
            View = New View(oDoc)
            ActivePane = New Pane(View)
        End Sub

        Public ReadOnly Property Caption As String
            Get
                Return moDoc.Name
            End Get
        End Property

    End Class

    Public Class Pane

        Public ReadOnly Property View As View

        Friend Sub New(ByVal oView As View)
            View = oView
        End Sub

    End Class

    Public Class View

        Private ReadOnly moDoc As Document
        Private mnSeekView As Integer

        Friend Sub New(ByVal oDoc As Document)
            moDoc = oDoc
        End Sub

        ''' <summary>0: the window is not split (wdPaneNone).</summary>
        Public ReadOnly Property SplitSpecial As Integer = 0

        ''' <summary>The view type number; 3 is print layout (wdPrintView).</summary>
        Public Property Type As Integer = 3

        ''' <summary>0 body, 9 header, 10 footer (the first one): the selection moves to the start of that story.</summary>
        Public Property SeekView As Integer
            Get
                Return mnSeekView
            End Get
            Set(ByVal nValue As Integer)
                Dim nStory As Integer = 0
                If nValue = 9 OrElse nValue = 10 Then
                    nStory = Enumerable.Range(1, moDoc.StoryParts().Count).FirstOrDefault(Function(n) moDoc.StoryType(n) = If(nValue = 9, 7, 9))
                    If nStory = 0 Then Throw New COMException("The document has no such header or footer.")
                ElseIf nValue <> 0 Then
                    ' Only 0, 9 and 10 are accepted, so values Word takes, such as
                    ' wdSeekPrimaryHeader (1) or wdSeekPrimaryFooter (4), throw here. 9 and 10
                    ' pick the first header or footer part, not the one of the page holding the
                    ' selection as in Word.
                    Throw New NotSupportedException("SeekView " & nValue)
                End If
                mnSeekView = nValue
                moDoc.moSelection.SeekStory(nStory)
            End Set
        End Property

    End Class

End Namespace
