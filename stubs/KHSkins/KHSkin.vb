' Stand-in for the maker's KHSkins library (the skin images of the borderless windows): the images the
' windows use, as blank placeholders (transparent 16 x 16 bitmaps).
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace KHSkins
    Public Class KHSkin
        ' Caption button images: "maximise" while the window is normal, "restore" while it is maximised.
        Public Shared ReadOnly Property bgMaxButtonImage As ImageSource = BlankImage()
        Public Shared ReadOnly Property bgRstButtonImage As ImageSource = BlankImage()

        Private Shared Function BlankImage() As ImageSource
            Dim oImage As BitmapSource = BitmapSource.Create(16, 16, 96, 96, PixelFormats.Bgra32, Nothing, New Byte(16 * 16 * 4 - 1) {}, 16 * 4)
            ' Frozen, so windows on any thread can use it.
            oImage.Freeze()
            Return oImage
        End Function
    End Class
End Namespace
