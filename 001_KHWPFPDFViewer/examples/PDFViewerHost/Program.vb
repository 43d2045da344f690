' Example host for the KHPDFViewer control: a window that shows the PDF named on the command line.
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim oApp As New Application()
        Dim oViewer As New KHWPFPDFViewer.KHPDFViewer()
        Dim oWindow As New Window With {.Title = "KHPDFViewer", .Width = 900, .Height = 1000, .Content = oViewer}
        If args.Length > 0 Then oViewer.SetDocument(IO.Path.GetFullPath(args(0)))
        oApp.Run(oWindow)
    End Sub
End Module
