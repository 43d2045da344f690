' Console host for IxdeRia.CaseDoc doing an Office add-in's part: it opens the document named on the command line in
' Office (the stand-in), gives CaseDoc the application, prints what its Shared events report and runs one command.
Imports System.Runtime.CompilerServices
Imports IxdeRia
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace IxdeRiaHost
    Public Module Program
        Private moCaseDoc As CaseDoc

        <STAThread>
        Public Function Main(ByVal sArgs As String()) As Integer
            If sArgs.Length < 2 Then
                Console.WriteLine("IxdeRiaHost <document> save [comment] | savetocase | savepdf | saveversion | pdf | versioninfo |" &
                                  " updatefields | docinfo | find | undocheckout | about | autosave [Never|Standard|Evlavel] [minutes]")
                Return 1
            End If
            Dim sFile As String = Path.GetFullPath(sArgs(0)), oApp As Object, oDoc As Object
            moCaseDoc = New CaseDoc
            ' The add-in gives CaseDoc the Office application it runs in.
            Select Case Path.GetExtension(sFile).ToLowerInvariant
                Case ".xlsx", ".xlsm"
                    Dim oExcel As New Excel.Application
                    oDoc = oExcel.Workbooks.Open(sFile) : moCaseDoc.moExcelApp = oExcel : oApp = oExcel
                Case ".pptx", ".pptm"
                    Dim oPowerPoint As New PowerPoint.Application
                    oDoc = oPowerPoint.Presentations.Open(sFile) : moCaseDoc.moPowerPointApp = oPowerPoint : oApp = oPowerPoint
                Case Else
                    Dim oWord As New Word.Application
                    oDoc = oWord.Documents.Open(sFile) : moCaseDoc.moWordApp = oWord : oApp = oWord
            End Select
            AddHandler CaseDoc.CheckConnection, Sub() Console.WriteLine("[CheckConnection] re-check the connection to the case")
            AddHandler CaseDoc.AutoSaveSettingChanged, Sub() Console.WriteLine("[AutoSaveSettingChanged] restart the auto-save timer")
            AddHandler CaseDoc.OpenWordDocumentFromTrackReference, Sub(n) Console.WriteLine("[OpenWordDocumentFromTrackReference] " & n)
            AddHandler CaseDoc.OpenExcelDocumentFromTrackReference, Sub(n) Console.WriteLine("[OpenExcelDocumentFromTrackReference] " & n)
            AddHandler CaseDoc.OpenPowerpointDocumentFromTrackReference, Sub(n) Console.WriteLine("[OpenPowerpointDocumentFromTrackReference] " & n)
            AddHandler CaseDoc.OpenPDFFromTrackReference, Sub(n) Console.WriteLine("[OpenPDFFromTrackReference] " & n)
            AddHandler CaseDoc.SetFileAsTrackReference, Sub(o, n) Console.WriteLine("[SetFileAsTrackReference] " & o.FullName & " is track reference " & n)
            ' A case document: the add-in keeps the version and write time it was opened with (version 0: the current one).
            Dim nTrackReference As Integer = TrackReference(oDoc)
            If nTrackReference > 0 Then CaseDoc.StoreLastWriteTime(nTrackReference, 0, File.GetLastWriteTime(sFile))
            Console.WriteLine("Opened " & sFile & ", track reference " & nTrackReference & ", version " & If(Prop(oDoc, "EvlavelVersionNumber"), "-") &
                              ", case database version " & CaseDoc.DatabaseVersion())
            Try
                RunCommand(sArgs, oApp, oDoc)
            Catch ex As Exception When NeedsWpf(ex)
                Console.WriteLine("this step needs WPF (Windows): " & ex.Message)
            End Try
            If moCaseDoc.sKHDErrorString <> "" Then Console.WriteLine("Data error: " & moCaseDoc.sKHDErrorString)
            Console.WriteLine("Document now " & oDoc.FullName & ", track reference " & TrackReference(oDoc) & ", version " & If(Prop(oDoc, "EvlavelVersionNumber"), "-") & ", saved " & CBool(oDoc.Saved))
            If TypeOf oDoc Is Word.Document Then Console.WriteLine("Text: " & CStr(oDoc.Range().Text).Trim)
            oApp.Quit()
            Return 0
        End Function

        Private Sub RunCommand(ByVal sArgs As String(), ByVal oApp As Object, ByVal oDoc As Object)
            Dim nTrackReference As Integer = 0, sCommand As String = sArgs(1).ToLowerInvariant
            Select Case sCommand
                Case "save"
                    Console.WriteLine("SaveDocument: " & moCaseDoc.SaveDocument(nTrackReference, If(sArgs.Length > 2, sArgs(2), ""), False) &
                                      ", Azure track reference " & nTrackReference)
                Case "savetocase", "savepdf"
                    Console.WriteLine("SaveToCase: " & moCaseDoc.SaveToCase(sCommand = "savepdf", nTrackReference) &
                                      " (0 stored, 1 cancelled, 2 failed), track reference " & nTrackReference)
                Case "saveversion"
                    Console.WriteLine("SaveAsVersion: " & moCaseDoc.SaveAsVersion(nTrackReference) & " (0 stored), track reference " & nTrackReference)
                Case "pdf"
                    Dim sPDF As String = CaseDoc.ConvertToPDF(oDoc, Path.GetTempPath, False)
                    Console.WriteLine("ConvertToPDF: " & If(sPDF = "", "no PDF made", sPDF & " (" & New FileInfo(sPDF).Length & " bytes)"))
                Case "versioninfo"
                    Console.WriteLine("DocumentVersionInfo: " & moCaseDoc.DocumentVersionInfo(True))
                Case "updatefields"
                    Console.WriteLine("UpdateDocFields: " & moCaseDoc.UpdateDocFields())
                Case "docinfo"
                    moCaseDoc.ShowDocInfo() : Console.WriteLine("ShowDocInfo: closed")
                Case "find"
                    Console.WriteLine("FindInCase: " & moCaseDoc.FindInCase().ToString)
                Case "undocheckout"
                    CaseDoc.UndoCheckout(TrackReference(oDoc), oDoc.FullName)
                    Console.WriteLine("UndoCheckout: done for track reference " & TrackReference(oDoc) & " on " & CaseDoc.CKName())
                Case "about"
                    Try
                        ShowWpfAbout(oApp)
                    Catch ex As Exception When NeedsWpf(ex)
                        Console.WriteLine("frmAbout: this step needs WPF (Windows); the older WinForms fAbout instead")
                        Using oAbout As New fAbout(oApp, "IxdeRiaHost", "1.0")
                            oAbout.ShowDialog()
                        End Using
                    End Try
                    Console.WriteLine("About: closed")
                Case "autosave"
                    If sArgs.Length > 2 Then CaseDoc.AutoSave = [Enum].Parse(GetType(CaseDoc.AutoSaveSettings), sArgs(2), True)
                    If sArgs.Length > 3 Then CaseDoc.AutoSaveInterval = CInt(sArgs(3))
                    Console.WriteLine("AutoSave: " & CaseDoc.AutoSave.ToString & ", every " & CaseDoc.AutoSaveInterval & " minutes")
                Case Else
                    Console.WriteLine("Unknown command " & sArgs(1))
            End Select
        End Sub

        ' The add-in's About button; naming frmAbout (WPF) only here keeps the other steps free of WPF.
        <MethodImpl(MethodImplOptions.NoInlining)>
        Private Sub ShowWpfAbout(ByVal oApp As Object)
            Call New frmAbout(oApp, "IxdeRiaHost", "1.0").ShowDialog()
        End Sub

        ' A WPF assembly or type that could not be loaded (Mono has no WPF).
        Private Function NeedsWpf(ByVal ex As Exception) As Boolean
            Do While ex IsNot Nothing
                If (TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is TypeLoadException) AndAlso
                   {"PresentationFramework", "PresentationCore", "WindowsBase"}.Any(Function(s) ex.Message.Contains(s)) Then Return True
                ex = ex.InnerException
            Loop
            Return False
        End Function

        ' The track reference the add-in keeps in the document (custom property), else the one in its case file name (Name_123).
        Private Function TrackReference(ByVal oDoc As Object) As Integer
            Dim sName As String = Path.GetFileNameWithoutExtension(CStr(oDoc.Name))
            Return CInt(Val(If(Prop(oDoc, "EvlavelTrackReference"), If(sName.Contains("_"), sName.Substring(sName.LastIndexOf("_"c) + 1), "0"))))
        End Function

        ' A custom document property the add-in keeps in the document, Nothing when it has none.
        Private Function Prop(ByVal oDoc As Object, ByVal sName As String) As String
            Try
                Return CStr(oDoc.CustomDocumentProperties.Item(sName).Value)
            Catch
                Return Nothing
            End Try
        End Function
    End Module
End Namespace
