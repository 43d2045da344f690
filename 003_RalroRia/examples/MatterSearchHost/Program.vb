' Example host for RalroRia: a window whose button opens the advanced matter search through
' MatSearch.AdvancedMatterSearchForFramework, as the case framework does, and shows what was picked.
' Usage: MatterSearchHost.exe [handler code] (the case database comes from EVLAVEL_DATABASE).
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim sHandler As String = If(args.Length > 0, args(0), Environment.UserName)
        Dim oApp As New Application()
        Dim oResult As New TextBlock With {.Margin = New Thickness(8)}
        Dim oButton As New Button With {.Content = "Advanced matter search...", .Margin = New Thickness(8)}
        Dim oPanel As New StackPanel()
        oPanel.Children.Add(oButton)
        oPanel.Children.Add(oResult)
        Dim oWindow As New Window With {.Title = "Matter search host", .Width = 400, .Height = 200, .Content = oPanel}

        AddHandler oButton.Click,
            Sub()
                Dim bCancelled As Boolean
                Dim oChoices As New List(Of RalroRia.MatterSearchChoice)
                Dim oSelected As RalroRia.MatterListEntry = Nothing
                Dim oFolders As Xml.XmlDocument = Nothing
                Dim oSearch As New RalroRia.MatSearch()
                oSearch.AdvancedMatterSearchForFramework(oWindow, IntPtr.Zero, sHandler, "", "Select a matter", bCancelled,
                                                         oChoices, oSelected, True, False, True, False, "Documents", oFolders)
                oResult.Text = If(bCancelled OrElse oSelected Is Nothing, "Cancelled", "Matter " & oSelected.Matter & " " & oSelected.Description)
            End Sub

        oApp.Run(oWindow)
    End Sub
End Module
