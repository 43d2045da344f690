' Stand-in for the Office host's PowerPoint object model (Microsoft.Office.Interop.PowerPoint):
' presentations are real .pptx/.pptm/.potx/.potm/.ppsx files opened with DocumentFormat.OpenXml;
' ExportAsFixedFormat writes the text of each slide on a PDF page.

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpFixedFormatType
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
        ppSaveAsOpenXMLPresentation = 24
    End Enum

    Public Class Application

        Friend ReadOnly moList As New List(Of Presentation)
        Public ReadOnly Property Presentations As New Presentations(Me)

        ''' <summary>The presentation opened last; throws when none is open, as PowerPoint does.</summary>
        Public ReadOnly Property ActivePresentation As Presentation
            Get
                If moList.Count = 0 Then Throw New COMException("No presentation is open.")
                Return moList(moList.Count - 1)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                Return New DocumentWindow(ActivePresentation.Name)
            End Get
        End Property

        ''' <summary>
        ''' A fixed value in this stub, where PowerPoint reports the version of the application that
        ''' is running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"

        Public Sub Quit()
            For Each oPres In moList.ToArray()
                oPres.Close()
            Next
        End Sub

    End Class

    Public Class DocumentWindow

        Public ReadOnly Property Caption As String

        Friend Sub New(ByVal sCaption As String)
            Caption = sCaption
        End Sub

    End Class

    Public Class Presentations

        Private ReadOnly moApp As Application

        Friend Sub New(ByVal oApp As Application)
            moApp = oApp
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moApp.moList.Count
            End Get
        End Property

        ''' <summary>Opens the file and makes it active; Untitled and WithWindow make no difference here.</summary>
        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse,
                             Optional ByVal Untitled As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse,
                             Optional ByVal WithWindow As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue) As Presentation
            Dim oPres As New Presentation(moApp, FileName, [ReadOnly] = Microsoft.Office.Core.MsoTriState.msoTrue)
            moApp.moList.Add(oPres)
            Return oPres
        End Function

    End Class

    Public Class Presentation
        Inherits OfficeDocument

        Public ReadOnly Property Application As Application

        Friend Sub New(ByVal oApp As Application, ByVal sFileName As String, ByVal bReadOnly As Boolean)
            Application = oApp
            moFile = New OfficeFile(sFileName, bReadOnly, Function(s) PresentationDocument.Open(s, True))
        End Sub

        Public Property Saved As Microsoft.Office.Core.MsoTriState
            Get
                Return If(moFile.Saved, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            End Get
            Set(ByVal nValue As Microsoft.Office.Core.MsoTriState)
                moFile.Saved = nValue <> Microsoft.Office.Core.MsoTriState.msoFalse
            End Set
        End Property

        Public ReadOnly Property [ReadOnly] As Microsoft.Office.Core.MsoTriState
            Get
                Return If(moFile.IsReadOnly, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            End Get
        End Property

        Public Sub Save()
            moFile.Save()
        End Sub

        ''' <summary>Saves under a new name; the kind (presentation, template, show, macro-enabled) follows the extension,
        ''' which the callers give to fit FileFormat.</summary>
        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault)
            ' FileFormat is never read, so the extension alone picks the kind, where PowerPoint
            ' takes the kind from FileFormat.
            Dim oPackage = DirectCast(moFile.Package, PresentationDocument)
            Dim aTypes = {PresentationDocumentType.Presentation, PresentationDocumentType.MacroEnabledPresentation, PresentationDocumentType.Template,
                          PresentationDocumentType.MacroEnabledTemplate, PresentationDocumentType.Slideshow}
            Dim nType = Array.IndexOf({".pptx", ".pptm", ".potx", ".potm", ".ppsx"}, IO.Path.GetExtension(FileName).ToLowerInvariant())
            If nType >= 0 AndAlso aTypes(nType) <> oPackage.DocumentType Then oPackage.ChangeDocumentType(aTypes(nType))
            moFile.SaveTo(FileName)
        End Sub

        ''' <summary>Closes without saving, as PowerPoint's Close does.</summary>
        Public Sub Close()
            moFile.Close(False)
            Application.moList.Remove(Me)
        End Sub

        ''' <summary>Writes each slide's text (one line a paragraph) on its own PDF page; the print options do not change plain text.</summary>
        Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As PpFixedFormatType, ParamArray aOptions() As Object)
            If FixedFormatType <> PpFixedFormatType.ppFixedFormatTypePDF Then Throw New NotSupportedException("Only PDF export is supported.")
            Dim oPart = DirectCast(moFile.Package, PresentationDocument).PresentationPart
            Dim oSlides = If(oPart.Presentation.SlideIdList?.Elements(Of P.SlideId)(), Enumerable.Empty(Of P.SlideId)()).Select(Function(o) DirectCast(oPart.GetPartById(o.RelationshipId.Value), SlidePart))
            OfficeFile.WritePdf(Path, oSlides.Select(Function(oSlide) oSlide.Slide.Descendants(Of D.Paragraph)().Select(
                                    Function(oPara) String.Concat(oPara.Descendants(Of D.Text)().Select(Function(t) t.Text)))))
        End Sub

    End Class

End Namespace
