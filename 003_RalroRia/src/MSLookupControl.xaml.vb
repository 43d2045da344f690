' Implements a searchable drop-down picker made of a text box, a button and a popup that hosts a
' caller-supplied list object, whose ListView and GridView are picked up late-bound. Typing
' filters the list by raising IsMatch for each item, collects the matches in lvFiltered and
' selects the first one. Choosing an item by key or mouse closes the popup and raises
' SelectForProcessing, and the host supplies the box text through GetDescription. The mbLoading
' flag stops re-entry, because writing the text box raises TextChanged, which would otherwise
' clear the filter and search again. After the ListView builds its containers, each item's visual
' tree is searched for grids named with a "gsb" prefix, and the matched text is redrawn with
' yellow highlights.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Media.VisualTreeHelper
Public Class MSLookupControl
    ''' <summary>
    ''' The handler fills sDescription by reference. ProcessSelectedItem then writes it into the
    ''' text box, so the host decides what text a selection shows.
    ''' </summary>
    Event GetDescription(ByRef sDescription As String)
    ''' <summary>
    ''' Raised once per item while the filter runs. The handler sets bIsMatch by reference, and only
    ''' items it marks True stay visible and are added to lvFiltered.
    ''' </summary>
    Event IsMatch(oObject As Object, sSearch As String, ByRef bIsMatch As Boolean)
    Event ClearSearch()
    Event SelectForProcessing()
    ''' <summary>
    ''' Zero or a negative value leaves the popup's own minimum size unchanged, because ShowDropdown
    ''' only applies values above zero.
    ''' </summary>
    Public Property MinDropdownWidth As Integer
    Public Property MinDropdownHeight As Integer

    Private WithEvents lvItems As ListView
    Private gItems As GridView
    ''' <summary>
    ''' Held WithEvents so that StatusChanged can re-run the search highlighting each time list
    ''' containers are generated.
    ''' </summary>
    Private WithEvents lvItemContainerGenerator As ItemContainerGenerator
    ''' <summary>
    ''' Holds either the full ItemsSource or a new list of the current matches, in view order. The
    ''' Down-arrow handling reads it by position.
    ''' </summary>
    Private lvFiltered As Object
    Private moDropList As Object
    ''' <summary>
    ''' Stored in ticks so btnPopup_MouseUp can ignore a click within 200 ms of the popup closing.
    ''' It starts at construction time, so an early click is ignored as well.
    ''' </summary>
    Private mnLastPopupClosed As Long = DateTime.Now.Ticks
    ''' <summary>
    ''' Re-entry guard. While it is True, ProcessSelectedItem does nothing and TextChanged neither
    ''' clears nor re-filters the list.
    ''' </summary>
    Private mbLoading As Boolean = False
    Public Property DropList As Object
        Get
            If gPopup.Children Is Nothing Then Return Nothing
            If gPopup.Children.Count = 0 Then Return Nothing
            Return gPopup.Children(0)
        End Get
        Set(value As Object)
            ' Without a children collection nothing can be hosted, so the cached list references
            ' are cleared and the value is dropped.
            If gPopup.Children Is Nothing Then lvItems = Nothing : lvItemContainerGenerator = Nothing : gItems = Nothing : Exit Property
            Try
                ' Only one list is hosted at a time, and the getter always returns child 0, so
                ' earlier children are removed first.
                While gPopup.Children.Count > 0
                    gPopup.Children.RemoveAt(0)
                End While
                lvItems = Nothing : lvItemContainerGenerator = Nothing : gItems = Nothing
            Catch
            End Try
            Try
                gPopup.Children.Add(value)
                ' The value is typed as Object, so MyListView and MyView are resolved at run time.
                ' If either member is missing, the catch swallows the error and the references
                ' stay partly or fully unset.
                lvItems = value.MyListView
                lvItemContainerGenerator = lvItems.ItemContainerGenerator
                gItems = value.MyView
                ' Fills the text box from whatever is already selected in the newly hosted list.
                ProcessSelectedItem()
            Catch
            End Try
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            If lvItems Is Nothing Then Return -1
            If lvItems.SelectedItems Is Nothing Then Return -1
            ' A multi-selection or an empty selection counts as no selection, so the getter
            ' returns -1.
            If lvItems.SelectedItems.Count <> 1 Then Return -1
            Return lvItems.SelectedIndex
        End Get
        Set(value As Integer)
            If lvItems Is Nothing Then Exit Property
            Try
                lvItems.UnselectAll()
                lvItems.SelectedIndex = value
                ' A negative index means nothing is selected, so the text box is emptied to match.
                If value < 0 Then oText.Text = ""
            Catch
            End Try
        End Set
    End Property
    Public ReadOnly Property SelectedItem As Object
        Get
            If lvItems Is Nothing Then Return Nothing
            If lvItems.SelectedItems Is Nothing Then Return Nothing
            If lvItems.SelectedItems.Count <> 1 Then Return Nothing
            Return lvItems.SelectedItem
        End Get
    End Property

    Public Property ItemsSource As Object
        Get
            If lvItems Is Nothing Then Return Nothing
            Return lvItems.ItemsSource
        End Get
        Set(value As Object)
            If lvItems Is Nothing Then Exit Property
            lvItems.ItemsSource = value
        End Set
    End Property

    Private Sub ProcessSelectedItem()
        Dim sDescription As String = ""
        ' Skipped during loads so that setting the text, or closing the popup, does not loop back
        ' through TextChanged.
        If mbLoading Then Exit Sub
        If lvItems Is Nothing Then Exit Sub
        If lvItems.SelectedItems Is Nothing Then Exit Sub
        If lvItems.SelectedItems.Count <> 1 Then Exit Sub
        If gItems Is Nothing Then Exit Sub
        If gItems.Columns Is Nothing Then Exit Sub
        RaiseEvent GetDescription(sDescription)
        ' The flag is set around the write so the TextChanged it triggers does not clear the
        ' search or re-filter.
        mbLoading = True
        oText.Text = sDescription
        mbLoading = False
    End Sub

    Private Sub lvItems_KeyUp(sender As Object, e As KeyEventArgs) Handles lvItems.KeyUp
        ' Enter and Space commit the keyboard selection in the same way a mouse click on an item
        ' does.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Space Then
            ProcessSelectedItem()
            poPopup.IsOpen = False
            RaiseEvent SelectForProcessing()
            Exit Sub
        End If
        Exit Sub
    End Sub

    Private Sub lvItems_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvItems.MouseDoubleClick
    End Sub

    Private Sub lvItems_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvItems.MouseUp
        Dim oHLI As HandlerListItem = Nothing
        Try
            ' OriginalSource is the clicked visual element. A click that lands off a
            ' HandlerListItem row, such as on a header or scrollbar, yields Nothing and is
            ' ignored.
            oHLI = TryCast(e.OriginalSource.DataContext, HandlerListItem)
        Catch ex As Exception

        End Try
        If oHLI Is Nothing Then Exit Sub
        ProcessSelectedItem()
        poPopup.IsOpen = False
        If Not lvItems Is Nothing Then
            ' Removing the filter restores every item, and lvFiltered is reset to the whole source
            ' so later Down-arrow handling sees all items.
            If Not lvItems.Items Is Nothing Then lvItems.Items.Filter = Nothing
            lvFiltered = lvItems.ItemsSource
        End If
        RaiseEvent ClearSearch()
        RaiseEvent SelectForProcessing()
    End Sub

    Private Sub lvItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvItems.SelectionChanged
        ProcessSelectedItem()
    End Sub

    Private Sub poPopup_Closed(sender As Object, e As EventArgs) Handles poPopup.Closed
        ' Raising the flag turns the following ProcessSelectedItem call into a no-op.
        mbLoading = True
        ProcessSelectedItem()
        mbLoading = False
        ' Recorded for btnPopup_MouseUp, so a click on the button that just closed the popup does
        ' not reopen it at once.
        mnLastPopupClosed = DateTime.Now.Ticks
        If Not lvItems Is Nothing Then
            If Not lvItems.Items Is Nothing Then lvItems.Items.Filter = Nothing
            lvFiltered = lvItems.ItemsSource
        End If
        RaiseEvent ClearSearch()
    End Sub

    Private Sub ShowDropdown()
        If MinDropdownWidth > 0 Then poPopup.MinWidth = MinDropdownWidth
        If MinDropdownHeight > 0 Then poPopup.MinHeight = MinDropdownHeight
        Try
            ' Widens the popup to at least the text box's width. Errors, for example from an unset
            ' Width, are ignored.
            If poPopup.Width < oText.ActualWidth Then poPopup.Width = oText.ActualWidth
        Catch
        End Try
        poPopup.IsOpen = True

    End Sub

    Private Sub btnPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles btnPopup.MouseUp
        ' Ticks are 100 ns each, so dividing by 10000 gives milliseconds. A click 1,500,000 ticks
        ' after closing is 150 ms and is ignored, while one at 250 ms reopens the popup.
        If CLng((DateTime.Now.Ticks - mnLastPopupClosed) / 10000) < 200 Then Exit Sub
        ShowDropdown()
        Exit Sub
    End Sub

    Private Sub oText_KeyUp(sender As Object, e As KeyEventArgs) Handles oText.KeyUp
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            ProcessSelectedItem()
            poPopup.IsOpen = False
            RaiseEvent SelectForProcessing()
            Exit Sub
        End If

        If e.Key = Key.Down Then
            ' The Down arrow only moves focus into an open list. It never opens the popup.
            If poPopup.IsOpen = False Then Exit Sub
            If lvItems Is Nothing Then Exit Sub
            lvItems.Focus()
            If lvItems.SelectedItem Is Nothing Then Exit Sub
            Dim oLvi As ListViewItem = Nothing
            If Not lvFiltered Is Nothing Then
                Try
                    ' Focuses the container of the second match, index 1, when there are at least
                    ' two. With a single match, the selected item's container is used instead.
                    If lvFiltered.count > 1 Then oLvi = lvItemContainerGenerator.ContainerFromItem(lvFiltered.item(1))
                Catch
                End Try
            End If
            If oLvi Is Nothing Then oLvi = lvItemContainerGenerator.ContainerFromItem(lvItems.SelectedItem)
            If oLvi Is Nothing Then Exit Sub
            oLvi.Focus()
            Exit Sub
        End If


        Exit Sub
    End Sub

    Private Sub oText_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles oText.MouseUp
        ShowDropdown()
        Exit Sub
    End Sub

    Private Sub oText_TextChanged(sender As Object, e As TextChangedEventArgs) Handles oText.TextChanged
        ' On any text change outside a guarded write, the old filter is dropped and the host is
        ' told to clear its search state.
        If Not mbLoading Then
            mbLoading = True
            If Not lvItems Is Nothing Then
                If Not lvItems.Items Is Nothing Then lvItems.Items.Filter = Nothing
                lvFiltered = lvItems.ItemsSource
            End If
            RaiseEvent ClearSearch()
            mbLoading = False
        End If
        ' Only text typed by the user starts a search. Programmatic changes and an empty box stop
        ' here.
        If Not oText.IsFocused Then Exit Sub
        If oText.Text = "" Then Exit Sub
        If mbLoading Then Exit Sub
        mbLoading = True
        If Not lvItems Is Nothing Then lvItems.UnselectAll()
        ' Starts a new match list. Applying the Filter makes the view call DoesItemMatch for every
        ' item, which fills this list in view order.
        lvFiltered = New List(Of Object)
        If Not lvItems Is Nothing Then
            If Not lvItems.Items Is Nothing Then lvItems.Items.Filter = AddressOf DoesItemMatch
        End If
        ShowDropdown()

        If Not lvFiltered Is Nothing Then
            ' Selects the first match so that Enter can commit it without first navigating the
            ' list.
            If lvFiltered.Count > 0 Then lvItems.SelectedItem = lvFiltered.Item(0)
        End If
        mbLoading = False
    End Sub

    Private Function DoesItemMatch(oItem As Object) As Boolean
        Dim bIsMatch As Boolean = False
        ' Passes the current box text, so every item is tested against the same search string
        ' during one filter pass.
        RaiseEvent IsMatch(oItem, oText.Text, bIsMatch)
        If bIsMatch Then lvFiltered.Add(oItem)
        Return bIsMatch
    End Function

    Private Sub DoProcessSearchBlocks()
        If lvItems Is Nothing Then Exit Sub
        If lvItems.Items Is Nothing Then Exit Sub
        Dim I As Integer = 0
        Dim iEnd As Integer = lvItems.Items.Count - 1
        For I = 0 To iEnd
            ' Containers exist only for generated (realised) items, so entries that return Nothing
            ' are skipped.
            Dim oLvi As ListViewItem = lvItemContainerGenerator.ContainerFromIndex(I)
            If Not oLvi Is Nothing Then ProcessSearchBlocks(oLvi)
        Next
    End Sub

    Private Sub ProcessSearchBlocks(oD As DependencyObject)
        If oD Is Nothing Then Exit Sub
        Dim oG As Grid = TryCast(oD, Grid)
        If Not oG Is Nothing Then
            ' A Grid whose name starts with "gsb" is expected to hold a target grid at child 0,
            ' the value text at child 1 and the search text at child 2.
            If oG.Name.IndexOf("gsb") = 0 Then
                If Not oG.Children Is Nothing Then
                    If oG.Children.Count >= 3 Then
                        Dim oValue As TextBlock = TryCast(oG.Children(1), TextBlock)
                        Dim oSearch As TextBlock = TryCast(oG.Children(2), TextBlock)
                        Dim oSearchG As Grid = TryCast(oG.Children(0), Grid)
                        ' Once a matching block is handled, its subtree is not searched further.
                        If Not oValue Is Nothing And Not oSearch Is Nothing And Not oSearchG Is Nothing Then
                            SetSearchBlocks(oValue, oSearch, oSearchG)
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        Dim I As Integer = 0
        Dim iEnd As Integer = GetChildrenCount(oD) - 1
        For I = 0 To iEnd
            ' Walks the visual tree depth-first through VisualTreeHelper until it reaches blocks
            ' to highlight.
            ProcessSearchBlocks(GetChild(oD, I))
        Next
    End Sub

    Private Sub SetSearchBlocks(oValue As TextBlock, oSearch As TextBlock, oG As Grid)
        If oG Is Nothing Then Exit Sub
        ' Clears any earlier highlighting before it is rebuilt. An empty search therefore leaves
        ' the grid empty.
        While oG.Children.Count > 0
            oG.Children.RemoveAt(0)
        End While
        If oValue Is Nothing Then Exit Sub
        If oSearch Is Nothing Then Exit Sub
        If oSearch.Text = "" Then Exit Sub
        Dim sValue As String = oValue.Text
        Dim sSearch As String = oSearch.Text
        Dim I As Integer
        Dim oFont As System.Drawing.Font = New System.Drawing.Font(oValue.FontFamily.ToString, 9)
        Dim oStackPanel As New StackPanel
        oStackPanel.Orientation = Orientation.Horizontal
        oStackPanel.HorizontalAlignment = HorizontalAlignment.Left
        oG.Children.Add(oStackPanel)

        ' The match ignores case under the current culture. With "abab" and "B", the loop adds "a"
        ' on transparent, "b" on yellow, "a", then "b", after which the remainder is empty and the
        ' search returns -1.
        I = sValue.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)
        While I > -1
            Dim oPartGrid As New Grid
            oPartGrid.Visibility = Visibility.Visible
            oPartGrid.Background = System.Windows.Media.Brushes.Transparent
            oPartGrid.Margin = New Thickness(0)
            oStackPanel.Children.Add(oPartGrid)
            Dim oPartText As New TextBlock
            oPartText.Text = sValue.Substring(0, I)
            oPartGrid.Children.Add(oPartText)
            oPartGrid = New Grid
            oPartGrid.Visibility = Visibility.Visible
            oPartGrid.Background = System.Windows.Media.Brushes.Yellow
            oPartGrid.Margin = New Thickness(0)
            oStackPanel.Children.Add(oPartGrid)
            oPartText = New TextBlock
            oPartText.Text = sValue.Substring(I, sSearch.Length)
            oPartGrid.Children.Add(oPartText)
            ' Drops the processed prefix and match, so the next IndexOf searches only the text
            ' that follows.
            sValue = sValue.Substring(I + sSearch.Length)
            I = sValue.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)
        End While

        oFont.Dispose()
        oFont = Nothing
    End Sub

    ''' <summary>
    ''' Generation status changes whenever the list builds containers, for example after a filter or
    ''' scroll, so highlighting is reapplied to the items that now have containers.
    ''' </summary>
    Private Sub lvItemContainerGenerator_StatusChanged(sender As Object, e As EventArgs) Handles lvItemContainerGenerator.StatusChanged
        DoProcessSearchBlocks()
    End Sub
End Class
