' Stand-in for the Office host (Word, Excel, PowerPoint): the file behind an open document. It keeps
' the Open XML package (DocumentFormat.OpenXml) in memory, writes it back on Save/SaveAs and writes
' plain-text PDFs (PdfSharpCore) for ExportAsFixedFormat.

Friend Class OfficeFile

    Friend FullName As String
    Friend Package As OpenXmlPackage
    Friend Saved As Boolean = True
    Friend IsReadOnly As Boolean
    Private moStream As MemoryStream
    Private ReadOnly moOpen As Func(Of Stream, OpenXmlPackage)

    ' oOpen opens the package kind of the host (Word, Excel or PowerPoint) on a stream, editable.
    Friend Sub New(ByVal sFileName As String, ByVal bReadOnly As Boolean, ByVal oOpen As Func(Of Stream, OpenXmlPackage))
        FullName = Path.GetFullPath(sFileName)
        moOpen = oOpen
        Load(File.ReadAllBytes(FullName))
        IsReadOnly = bReadOnly OrElse (File.GetAttributes(FullName) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
    End Sub

    Private Sub Load(ByVal aBytes As Byte())
        moStream = New MemoryStream()
        moStream.Write(aBytes, 0, aBytes.Length)
        moStream.Position = 0
        Package = moOpen(moStream)
        ' A binary (.doc) or encrypted file gives no main part: it fails here, at Open.
        If Package.RootPart Is Nothing Then Throw New COMException("The stand-in opens Open XML files only: " & FullName)
    End Sub

    ' Closing the package is what writes every change into the stream; it is opened again at once.
    Friend Sub SaveTo(ByVal sFileName As String)
        Package.Dispose()
        Dim aBytes As Byte() = moStream.ToArray()
        Load(aBytes)
        File.WriteAllBytes(sFileName, aBytes)
        FullName = Path.GetFullPath(sFileName)
        Saved = True
        IsReadOnly = False
    End Sub

    ' Save to the file's own name: refused for a read-only file, as the host does.
    Friend Sub Save()
        If IsReadOnly Then Throw New COMException("This file is read-only: " & FullName)
        SaveTo(FullName)
    End Sub

    ' Close(SaveChanges): True/-1 saves when there are changes; False, 0 or missing discards them.
    Friend Sub Close(ByVal oSaveChanges As Object)
        If oSaveChanges IsNot Nothing AndAlso CBool(oSaveChanges) AndAlso Not Saved Then Save()
        Package.Dispose()
    End Sub

    ' Writes the text as a PDF: each section (document, sheet or slide) starts a page, lines wrap at
    ' the margin and run on to new pages.
    Friend Shared Sub WritePdf(ByVal sFileName As String, ByVal oSections As IEnumerable(Of IEnumerable(Of String)))
        SyncLock GetType(DejaVuFont)
            If Not mbFontSet Then
                ' The default resolver needs RuntimeInformation, which a plain Mono install lacks.
                Try
                    PdfSharpCore.Fonts.GlobalFontSettings.FontResolver = New DejaVuFont()
                Catch ex As InvalidOperationException
                End Try
                mbFontSet = True
            End If
        End SyncLock
        Using oPdf As New PdfDocument()
            ' No compression: PdfSharpCore's zip library needs netstandard types a plain Mono install lacks.
            oPdf.Options.NoCompression = True
            oPdf.Options.CompressContentStreams = False
            Dim oFont As New XFont(DejaVuFont.FAMILY, 10)
            Dim oPage As PdfPage = Nothing
            Dim oGfx As XGraphics = Nothing
            Dim nY As Double = 0
            Dim NewPage = Sub()
                              If oGfx IsNot Nothing Then oGfx.Dispose()
                              oPage = oPdf.AddPage()
                              oGfx = XGraphics.FromPdfPage(oPage)
                              nY = 50
                          End Sub
            For Each oLines In oSections
                NewPage()
                For Each sLine In oLines
                    For Each sPart In Wrap(oGfx, oFont, sLine.Replace(vbTab, "    "), oPage.Width.Point - 100)
                        If nY > oPage.Height.Point - 60 Then NewPage()
                        oGfx.DrawString(sPart, oFont, XBrushes.Black, New XPoint(50, nY), XStringFormats.TopLeft)
                        nY += 14
                    Next
                Next
            Next
            If oPage Is Nothing Then NewPage()
            oGfx.Dispose()
            oPdf.Save(sFileName)
        End Using
    End Sub

    Private Shared mbFontSet As Boolean

    ' Gives PdfSharpCore Debian's DejaVu Sans for every face.
    Private Class DejaVuFont
        Implements PdfSharpCore.Fonts.IFontResolver

        Friend Const FAMILY As String = "DejaVu Sans"

        Public ReadOnly Property DefaultFontName As String Implements PdfSharpCore.Fonts.IFontResolver.DefaultFontName
            Get
                Return FAMILY
            End Get
        End Property

        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As PdfSharpCore.Fonts.FontResolverInfo Implements PdfSharpCore.Fonts.IFontResolver.ResolveTypeface
            Return New PdfSharpCore.Fonts.FontResolverInfo(FAMILY)
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements PdfSharpCore.Fonts.IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf")
        End Function

    End Class

    Private Shared Iterator Function Wrap(ByVal oGfx As XGraphics, ByVal oFont As XFont, ByVal sLine As String, ByVal nWidth As Double) As IEnumerable(Of String)
        Dim sCurrent As String = ""
        For Each sWord In sLine.Split(" "c)
            Dim sTry As String = If(sCurrent = "", sWord, sCurrent & " " & sWord)
            If sCurrent <> "" AndAlso oGfx.MeasureString(sTry, oFont).Width > nWidth Then
                Yield sCurrent
                sTry = sWord
            End If
            sCurrent = sTry
        Next
        Yield sCurrent
    End Function

End Class

' What an open document of each host (Word document, Excel workbook, PowerPoint presentation) has alike.
Public MustInherit Class OfficeDocument

    Friend moFile As OfficeFile

    Public ReadOnly Property FullName As String
        Get
            Return moFile.FullName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(moFile.FullName)
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return IO.Path.GetDirectoryName(moFile.FullName)
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As Object
        Get
            Return New Microsoft.Office.Core.DocumentProperties(moFile)
        End Get
    End Property

End Class
