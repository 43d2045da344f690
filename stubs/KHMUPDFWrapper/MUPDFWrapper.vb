' Replacement for the maker's KHMUPDFWrapper library (a MuPDF wrapper that is not to be had): it opens one PDF
' at a time, counts its pages and renders them with the PDFtoImage package (PDFium). The rendering is kept apart
' from the one WPF step (the frozen ImageSource), so that the rendering itself runs without WPF.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace KHMUPDFWrapper
    Public Class MUPDFWrapper
        Public Enum openfileresult
            KOpen_OK
            KOpen_Password
            KOpen_Error
        End Enum

        ' 96 dpi makes the image's width in WPF units the paper width, which the viewer takes as 100 % zoom.
        Private Const RENDER_DPI As Integer = 96
        Private Shared mbPDF As Byte() = Nothing
        Private Shared mnPages As Integer = 0

        '   Opens sFileName as the current document, closing any other first. Never throws.
        Public Shared Function openfile(ByVal sFileName As String) As openfileresult
            closefile()
            Try
                Dim bPDF As Byte() = File.ReadAllBytes(sFileName)
                mnPages = PDFtoImage.Conversion.GetPageCount(bPDF)
                mbPDF = bPDF
                Return openfileresult.KOpen_OK
            Catch ex As PDFtoImage.Exceptions.PdfPasswordProtectedException
                Return openfileresult.KOpen_Password
            Catch
                Return openfileresult.KOpen_Error
            End Try
        End Function

        Public Shared Function PageCount() As Integer
            Return If(mbPDF Is Nothing, 0, mnPages)
        End Function

        '   Page nPage (0-based) as a frozen bitmap, or Nothing when it can't be rendered.
        Public Shared Function PageImageSource(ByVal nPage As Integer) As ImageSource
            Dim nWidth, nHeight As Integer
            Dim bPixels As Byte() = RenderPage(nPage, nWidth, nHeight)
            If bPixels Is Nothing Then Return Nothing
            Dim oImage As BitmapSource = BitmapSource.Create(nWidth, nHeight, RENDER_DPI, RENDER_DPI, PixelFormats.Pbgra32, Nothing, bPixels, nWidth * 4)
            oImage.Freeze()
            Return oImage
        End Function

        '   Premultiplied BGRA pixels of page nPage, or Nothing.
        Private Shared Function RenderPage(ByVal nPage As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Byte()
            If mbPDF Is Nothing OrElse nPage < 0 OrElse nPage >= mnPages Then Return Nothing
            Try
                Using oBitmap = PDFtoImage.Conversion.ToImage(mbPDF, nPage, Nothing, New PDFtoImage.RenderOptions(Dpi:=RENDER_DPI))
                    Using oBgra = oBitmap.Copy(SkiaSharp.SKColorType.Bgra8888)
                        nWidth = oBgra.Width
                        nHeight = oBgra.Height
                        Return oBgra.Bytes
                    End Using
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        Public Shared Sub closefile()
            mbPDF = Nothing
            mnPages = 0
        End Sub
    End Class
End Namespace
