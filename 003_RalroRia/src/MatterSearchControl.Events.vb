' Handles user input for a matter search control, with its list, simple and advanced search
' fields, and Recent/Open/Closed options. Buttons, Enter keys, option clicks and most combo
' changes all lead to ListMattersImmediate; combo and text-change handlers act only once gbLoaded
' is true. Selecting exactly one MatterListEntry reloads the doc folder tree for that matter and
' raises ItemNavigated, while ProcessSelectedItem raises ItemSelected. The constructor hands UCW
' references to the input controls and restores saved column order and widths before hooking
' column changes. LITEBUILD is 1 only in a DEBUG build where TRIALVER is nonzero; every non-debug
' build gets 0.
#If DEBUG Then
#If TRIALVER = 0 Then
#Const LITEBUILD = 0
#Else
#Const LITEBUILD = 1
#End If
#Else
#Const LITEBUILD = 0
#End If

Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports EvlavelMatterSearch.Controls.listview.sorting
Imports EvlavelMatterSearch.Controls.listview.columnwidths
Imports EvlavelMatterSearch.Controls.listview

Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Controls

Partial Public Class MatterSearchControl
    Inherits UserControl


#Region " Declarations "

    ''' <summary>
    ''' Read in the Loaded handler to show or collapse grdMatterChoices, so a value set after
    ''' construction but before the control loads still takes effect.
    ''' </summary>
    Private mbShowOpenClosedOptions As Boolean = True
    ''' <summary>
    ''' Retained search text; RetainedSearch reports it with Nothing turned into String.Empty, and
    ''' ClearRetainedSearch empties it.
    ''' </summary>
    Dim msSearch As String = ""

    ''' <summary>
    ''' Set True only when ClearRetainedSearch actually removes non-empty text; clearing an already
    ''' empty search leaves it unchanged.
    ''' </summary>
    Dim mbSearchCleared As Boolean = False

#End Region ' Declarations 

#Region "Events"

    ''' <summary>
    ''' Only a mouse-driven focus change closes the code popup; focus that arrives by keyboard, with
    ''' the left button up, leaves the popup open.
    ''' </summary>
    Private Sub lvMatters_GotFocus(sender As Object, e As RoutedEventArgs) Handles lvMatters.GotFocus
        If Mouse.LeftButton = MouseButtonState.Pressed AndAlso ghCodePopup.IsOpen Then
            ghCodePopup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Stops and drops any pending timer before making a new one, so at most one 100 ms timer is
    ''' pending in moMatterDoubleclicked and repeated double clicks restart the wait rather than
    ''' stacking.
    ''' </summary>
    Private Sub lvMatters_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        Dim oMatter As MatterListEntry = Nothing

        If moMatterDoubleclicked IsNot Nothing Then
            moMatterDoubleclicked.Stop()
            moMatterDoubleclicked.Enabled = False
            moMatterDoubleclicked = Nothing
        End If

        Try
            ' OriginalSource is the element actually hit, and its DataContext is read late-bound;
            ' a source with no such member throws and the empty Catch leaves oMatter Nothing. A
            ' non-matter DataContext, such as a column header's, also yields Nothing through
            ' TryCast, so no timer starts.
            oMatter = TryCast(e.OriginalSource.DataContext, MatterListEntry)
        Catch ex As Exception
        End Try

        If oMatter IsNot Nothing Then
            moMatterDoubleclicked = New System.Windows.Forms.Timer
            moMatterDoubleclicked.Interval = 100
            moMatterDoubleclicked.Start()
        End If
    End Sub

    Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs) Handles btnReset.Click
        Reset()
    End Sub

    ''' <summary>
    ''' Clears the inputs, then searches at once; ResetControls alone leaves the current list
    ''' showing.
    ''' </summary>
    Public Sub Reset()
        ResetControls()
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' Restores the simple search to defaults, reading the default maximum only on first use and
    ''' caching it in msDefaultMaxResult so later resets skip the registry.
    ''' </summary>
    Public Sub ResetControls()
        txtSearch.Text = ""

        If String.IsNullOrEmpty(msDefaultMaxResult) Then
            Dim oKey As RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
            ' Assigned before the lookup so "100" serves both when the registry key is missing and
            ' as the GetValue default when the "MaxResult" value is absent.
            msDefaultMaxResult = "100"
            If oKey IsNot Nothing Then
                msDefaultMaxResult = CStr(oKey.GetValue("MaxResult", msDefaultMaxResult))
                oKey.Close()
            End If
        End If

        txtMaxResult.Text = msDefaultMaxResult

        ClearAdvancedSearchControls()
    End Sub

    Public ReadOnly Property RetainedSearch As String
        Get
            If String.IsNullOrEmpty(msSearch) Then
                Return String.Empty
            Else
                Return msSearch
            End If
        End Get
    End Property

    Public Sub ClearRetainedSearch()
        If Not String.IsNullOrEmpty(msSearch) Then
            mbSearchCleared = True
            msSearch = String.Empty
        End If
    End Sub

    Public Sub Go()
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' The order inside each pair matters: every text box is blanked before its AND/OR combo is
    ''' reset, so the SelectionChanged handler sees empty text and starts no search. The handler and
    ''' department lists go to index -1 first, which keeps their combos' handlers from searching,
    ''' while the work type list goes to 0, which its handler also treats as no filter.
    ''' </summary>
    Private Sub ClearAdvancedSearchControls()
        txtAndOrClientName.Text = ""
        Combo_AndOrClientname.SelectedIndex = 0
        txtAndOrCaseCode.Text = ""
        Combo_AndOrCaseCode.SelectedIndex = 0
        txtAndOrCaseDesc.Text = ""
        Combo_AndOrCaseDesc.SelectedIndex = 0
        txtAndOrClientAddress.Text = ""
        Combo_AndOrClientAddress.SelectedIndex = 0
        txtAndOrOldRef.Text = ""
        Combo_AndOrOldRef.SelectedIndex = 0
        txtAndOrUser1.Text = ""
        Combo_AndOrUser1.SelectedIndex = 0
        txtAndOrUser2.Text = ""
        Combo_AndOrUser2.SelectedIndex = 0
        txtAndOrUser3.Text = ""
        Combo_AndOrUser3.SelectedIndex = 0
        txtAndOrYourRef.Text = ""
        Combo_AndOrYourRef.SelectedIndex = 0
        Combo_AndOrHandlerList.SelectedIndex = -1
        Combo_AndOrHandler.SelectedIndex = 0
        Combo_AndOrDeptList.SelectedIndex = -1
        Combo_AndOrDept.SelectedIndex = 0
        Combo_AndOrWorktypeList.SelectedIndex = 0
        Combo_AndOrWorkType.SelectedIndex = 0
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' The search runs on key release and only for Enter; other keys just edit the text.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    ''' <summary>
    ''' Zero or several selected items get the same message as a missing selection. ItemSelected
    ''' receives Nothing if the single item isn't a MatterListEntry. RaiseEvent runs the subscribers
    ''' synchronously, so an exception thrown by one lands in the Catch and is shown as the same
    ''' message.
    ''' </summary>
    Public Sub ProcessSelectedItem()
        If lvMatters.SelectedItems Is Nothing Then
            MsgBox("You must select a Case from the list", MsgBoxStyle.Information, "Cannot proceed")
            Exit Sub
        End If

        If lvMatters.SelectedItems.Count <> 1 Then
            MsgBox("You must select a Case from the list", MsgBoxStyle.Information, "Cannot proceed")
            Exit Sub
        End If

        Try
            RaiseEvent ItemSelected(TryCast(lvMatters.SelectedItem, MatterListEntry))
        Catch ex As Exception
            MsgBox("You must select a Case from the list", MsgBoxStyle.Information, "Cannot proceed")
        End Try
    End Sub

    Private Sub txtMaxResult_KeyUp(sender As Object, e As KeyEventArgs) Handles txtMaxResult.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the box as the integer Val reads from it: "12abc" becomes "12", "abc" becomes "0",
    ''' and "12.7" becomes "13" because Convert.ToInt32 rounds. A value too large for Integer, such
    ''' as "1e20", overflows and the Catch empties the box. Empty text is skipped so the user can
    ''' clear the box while typing.
    ''' </summary>
    Private Sub txtMaxResult_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtMaxResult.TextChanged
        If gbLoaded AndAlso txtMaxResult.Text <> "" Then
            Dim sText As String = txtMaxResult.Text
            Try
                Dim nValue As Integer = Convert.ToInt32(Val(sText))
                ' Setting Text re-enters this handler; the second pass finds the text already
                ' equal and stops, and an emptied box stops at the empty check.
                If txtMaxResult.Text <> nValue.ToString Then
                    txtMaxResult.Text = nValue.ToString
                    ' Moves the caret to the end so typing continues after the rewritten digits.
                    txtMaxResult.SelectionStart = txtMaxResult.Text.Length
                End If
            Catch ex As Exception
                txtMaxResult.Text = ""
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The three Checked handlers are attached in the constructor; each unchecks the other two so
    ''' only one of Recent, Open and Closed stays checked.
    ''' </summary>
    Private Sub RAD_CasesRecent_Checked(sender As Object, e As RoutedEventArgs)
        RAD_CasesClosed.IsChecked = False
        RAD_CasesOpen.IsChecked = False
    End Sub

    ''' <summary>
    ''' The search runs on Click rather than Checked, so setting IsChecked in code never searches,
    ''' while a user click searches even on the already checked option.
    ''' </summary>
    Private Sub RAD_CasesRecent_Click(sender As Object, e As RoutedEventArgs) Handles RAD_CasesRecent.Click
        ListMattersImmediate()
    End Sub

    Private Sub RAD_CasesOpen_Checked(sender As Object, e As RoutedEventArgs)
        RAD_CasesClosed.IsChecked = False
        RAD_CasesRecent.IsChecked = False
    End Sub

    Private Sub RAD_CasesOpen_Click(sender As Object, e As RoutedEventArgs) Handles RAD_CasesOpen.Click
        ListMattersImmediate()
    End Sub

    Private Sub RAD_CasesClosed_Checked(sender As Object, e As RoutedEventArgs)
        RAD_CasesOpen.IsChecked = False
        RAD_CasesRecent.IsChecked = False
    End Sub

    Private Sub RAD_CasesClosed_Click(sender As Object, e As RoutedEventArgs) Handles RAD_CasesClosed.Click
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' Each tick box that picks a field for the simple search re-runs the search at once, so the
    ''' list always matches the current choice.
    ''' </summary>
    Private Sub CBX_ClientName_Click(sender As Object, e As RoutedEventArgs) Handles CBX_ClientName.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_CaseCode_Click(sender As Object, e As RoutedEventArgs) Handles CBX_CaseCode.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_CaseDesc_Click(sender As Object, e As RoutedEventArgs) Handles CBX_CaseDesc.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_ClientAddress_Click(sender As Object, e As RoutedEventArgs) Handles CBX_ClientAddress.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_ClientEmail_Click(sender As Object, e As RoutedEventArgs) Handles CBX_ClientEmail.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_OldRef_Click(sender As Object, e As RoutedEventArgs) Handles CBX_OldRef.Click
        ListMattersImmediate()
    End Sub

    Private Sub CBX_User1_Click(sender As Object, e As RoutedEventArgs) Handles CBX_User1.Click
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' Each advanced search box runs the search on Enter, as the simple box does.
    ''' </summary>
    Private Sub txtAndOrCaseCode_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrCaseCode.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrCaseDesc_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrCaseDesc.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrClientAddress_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrClientAddress.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrClientName_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrClientName.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrOldRef_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrOldRef.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrUser1_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrUser1.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrUser2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrUser2.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrUser3_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrUser3.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub txtAndOrYourRef_KeyUp(sender As Object, e As KeyEventArgs) Handles txtAndOrYourRef.KeyUp
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            ListMattersImmediate()
        End If
    End Sub

    ''' <summary>
    ''' Changing an operator searches only when its paired text box has a term, so switching the
    ''' operator beside an empty box doesn't re-run the search.
    ''' </summary>
    Private Sub Combo_AndOrCaseCode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrCaseCode.SelectionChanged
        If gbLoaded AndAlso txtAndOrCaseCode.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrCaseDesc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrCaseDesc.SelectionChanged
        If gbLoaded AndAlso txtAndOrCaseDesc.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrClientAddress_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrClientAddress.SelectionChanged
        If gbLoaded AndAlso txtAndOrClientAddress.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrClientname_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrClientname.SelectionChanged
        If gbLoaded AndAlso txtAndOrClientName.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrOldRef_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrOldRef.SelectionChanged
        If gbLoaded AndAlso txtAndOrOldRef.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrUser1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrUser1.SelectionChanged
        If gbLoaded AndAlso txtAndOrUser1.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrUser2_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrUser2.SelectionChanged
        If gbLoaded AndAlso txtAndOrUser2.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrUser3_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrUser3.SelectionChanged
        If gbLoaded AndAlso txtAndOrUser3.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub Combo_AndOrYourRef_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrYourRef.SelectionChanged
        If gbLoaded AndAlso txtAndOrYourRef.Text <> "" Then
            ListMattersImmediate()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the handler list holds an item with a non-blank Code; during
    ''' ClearAdvancedSearchControls that list is already at -1, so SelectedItem is Nothing and
    ''' nothing runs.
    ''' </summary>
    Private Sub Combo_AndOrHandler_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrHandler.SelectionChanged
        If gbLoaded Then
            Dim oHandler As HandlerListItem = CType(Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
            If oHandler IsNot Nothing AndAlso oHandler.Code.Trim <> "" Then
                ListMattersImmediate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index 0 of the department list, like -1, counts as no filter, so only a real department
    ''' choice re-runs the search.
    ''' </summary>
    Private Sub Combo_AndOrDept_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrDept.SelectionChanged
        If gbLoaded AndAlso Combo_AndOrDeptList.SelectedIndex > 0 Then
            ListMattersImmediate()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the department handler: index 0 or -1 of the work type list doesn't search.
    ''' </summary>
    Private Sub Combo_AndOrWorkType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combo_AndOrWorkType.SelectionChanged
        If gbLoaded AndAlso Combo_AndOrWorktypeList.SelectedIndex > 0 Then
            ListMattersImmediate()
        End If
    End Sub

    Private Sub ChoiceMadeButton(sender As Object, e As RoutedEventArgs)
        ' Throws InvalidCastException if the button's DataContext isn't a MatterSearchChoice,
        ' before any selection is processed.
        CType(sender.DataContext, MatterSearchChoice).Selected = True
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' The advanced fields are cleared on both expand and collapse, so no hidden criteria stay in
    ''' effect once the panel is closed.
    ''' </summary>
    Private Sub btnExpand_Click(sender As Object, e As RoutedEventArgs) Handles btnExpand.Click
        ClearAdvancedSearchControls()
        If grdExtraOptions.Visibility = Visibility.Collapsed Then
            grdExtraOptions.Visibility = Visibility.Visible
        Else
            grdExtraOptions.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' First returns the layout to its base state: it collapses the doc folder panel, drops any
    ''' multi-select folders, clears the tree and raises DocFoldersSelected with that empty state.
    ''' Then it rebuilds for a single matter. Zero or several selected items raise
    ''' ItemNavigated(Nothing), and a single non-matter item raises nothing more.
    ''' </summary>
    Private Sub lvMatters_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvMatters.SelectionChanged
        gMatterSelection.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
        gMatterSelection.RowDefinitions(1).Height = GridLength.Auto
        gdfControl.Visibility = Visibility.Collapsed
        moMultiSelectDocFolders = Nothing
        dfControl.Clear()

        Dim oMatter As MatterListEntry

        RaiseEvent DocFoldersSelected()

        If ghCodePopup.IsOpen Then
            ghCodePopup.IsOpen = False
        End If

        If lvMatters.SelectedItems Is Nothing Then
            RaiseEvent ItemNavigated(Nothing)
        ElseIf lvMatters.SelectedItems.Count <> 1 Then
            RaiseEvent ItemNavigated(Nothing)
        Else
            oMatter = Nothing
            Try
                oMatter = TryCast(lvMatters.SelectedItem, MatterListEntry)
            Catch ex As Exception
            End Try

            If oMatter IsNot Nothing Then
                If mbUseDocFolders Then
                    gdfControl.Visibility = Visibility.Visible
                    If mbPinDocFolders Then
                        gDocFoldersToggle.Visibility = Visibility.Collapsed
                        dfControl.Visibility = Visibility.Visible
                        gDocFolderTreeBorder.Visibility = Visibility.Visible
                        gDocFolderTreeLabel.Visibility = Visibility.Visible
                        gDocFolderTreePin.Visibility = Visibility.Visible
                        iDocFolderTreeUnPin.Visibility = Visibility.Visible
                        iDocFolderTreePinSet.Visibility = Visibility.Collapsed
                    End If
                    ' Invoke blocks until the dispatcher runs this empty delegate at Render
                    ' priority, so queued work ahead of it, including layout of the panel just
                    ' shown, finishes before the tree reloads.
                    Me.Dispatcher.Invoke(New Action(Sub()
                                                        Globals.DummySub()
                                                    End Sub), DispatcherPriority.Render)
                End If

                ' Runs even when doc folders are off; the tree still loads for the matter but its
                ' panel stays collapsed.
                dfControl.FolderID = 0
                dfControl.KeyValue = oMatter.Matter
                ' Set before ReloadTreeview so the reload can tell the tree now belongs to a newly
                ' chosen matter.
                mbNewMatterForDocfolders = True
                dfControl.ReloadTreeview()

                ' Raised a second time so subscribers see the loaded tree, not just the cleared
                ' one from the top of the method.
                RaiseEvent DocFoldersSelected()
                RaiseEvent ItemNavigated(oMatter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The unforced call focuses the search box only when the window has no focused element, so it
    ''' never takes focus from another control.
    ''' </summary>
    Public Sub FocusOnSearch()
        FocusOnSearch(False)
    End Sub

    Public Sub FocusOnSearch(bForced As Boolean)
        If txtSearch IsNot Nothing Then
            If bForced OrElse FocusManager.GetFocusedElement(Window.GetWindow(Me)) Is Nothing Then
                Try
                    txtSearch.Focus()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typing a letter or digit while focus is outside any TextBox opens the code popup with that
    ''' character already entered. For example, Key.D7 gives "D7" and then "7", and Key.NumPad4
    ''' gives "4". The letter key D lies outside the D0 to D9 range, so its "D" is never stripped.
    ''' </summary>
    Private Sub AdvancedMatterSearchFmw_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso ((e.Key >= Key.A And e.Key <= Key.Z) Or (e.Key >= Key.D0 And e.Key <= Key.D9) Or (e.Key >= Key.NumPad0 And e.Key <= Key.NumPad9)) Then
            Dim sKey As String = e.Key.ToString
            If e.Key >= Key.D0 And e.Key <= Key.D9 Then
                sKey = sKey.Replace("D", "")
            End If
            gHCodeFilter.Text = sKey.Replace("NumPad", "")
            ghCodePopup.IsOpen = True
            ' The caret goes to the end with no selection, so the next keystroke appends instead
            ' of replacing the first character.
            gHCodeFilter.SelectionStart = gHCodeFilter.Text.Length
            gHCodeFilter.SelectionLength = 0
            gHCodeFilter.Focus()
        End If
    End Sub

    Private Sub AdvancedMatterSearchFmw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If grdMatterChoices IsNot Nothing Then
                If mbShowOpenClosedOptions Then
                    grdMatterChoices.Visibility = Visibility.Visible
                Else
                    grdMatterChoices.Visibility = Visibility.Collapsed
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New()
        ' Must run first, since every named element used below is created by it.
        Me.InitializeComponent()

        gFEColumn.Header = KHCommonControls.SharedProc.FSlashELabel

        lblAndOrHandler.Text = KHCommonControls.SharedProc.FeeEarnerLabel & ":"

        ' Option captions are built from CaseLabel; for example, a CaseLabel of "Case" gives
        ' "Recent Cases".
        RAD_CasesRecent.Content = "Recent " & CaseLabel & "s"
        RAD_CasesOpen.Content = "Open " & CaseLabel & "s"
        RAD_CasesClosed.Content = "Closed " & CaseLabel & "s"
        CBX_CaseDesc.Content = CaseLabel & " Description"
        lblAndOrCaseDesc.Text = MatterLabel & " Desc.:"
        lblAndOrCaseCode.Text = MatterLabel & " Code.:"
        rAndOrCaseDescMatterLabel.Text = MatterLabel
        rAndOrCaseCodeMatterLabel.Text = MatterLabel

        ' Hands UCW references to this control's inputs, so UCW works on the same instances the
        ' user edits.
        UCW.txtSearch = Me.txtSearch
        UCW.txtMaxResult = Me.txtMaxResult
        UCW.cbStoreMaxResults = cbStoreMaxResults
        UCW.RAD_CasesRecent = RAD_CasesRecent
        UCW.RAD_CasesClosed = RAD_CasesClosed
        UCW.RAD_CasesOpen = RAD_CasesOpen

        UCW.CBX_CaseDesc = CBX_CaseDesc
        UCW.CBX_ClientName = CBX_ClientName
        UCW.CBX_ClientAddress = CBX_ClientAddress
        UCW.CBX_ClientEmail = CBX_ClientEmail
        UCW.CBX_OldRef = CBX_OldRef
        UCW.CBX_User1 = CBX_User1
        UCW.CBX_CaseCode = CBX_CaseCode
        UCW.Combo_AndOrClientname = Combo_AndOrClientname
        UCW.Combo_AndOrCaseDesc = Combo_AndOrCaseDesc
        UCW.Combo_AndOrClientAddress = Combo_AndOrClientAddress
        UCW.Combo_AndOrCaseCode = Combo_AndOrCaseCode
        UCW.Combo_AndOrOldRef = Combo_AndOrOldRef
        UCW.Combo_AndOrYourRef = Combo_AndOrYourRef
        UCW.Combo_AndOrUser1 = Combo_AndOrUser1
        UCW.Combo_AndOrUser2 = Combo_AndOrUser2
        UCW.Combo_AndOrUser3 = Combo_AndOrUser3


        UCW.Combo_AndOrHandler = Combo_AndOrHandler

        UCW.Combo_AndOrHandlerList = Combo_AndOrHandlerList
        UCW.Combo_AndOrDept = Combo_AndOrDept
        UCW.Combo_AndOrDeptList = Combo_AndOrDeptList
        UCW.Combo_AndOrWorkType = Combo_AndOrWorkType
        UCW.Combo_AndOrWorkTypeList = Combo_AndOrWorktypeList

        UCW.txtAndOrClientAddress = txtAndOrClientAddress
        UCW.txtAndOrCaseDesc = txtAndOrCaseDesc
        UCW.txtAndOrClientName = txtAndOrClientName
        UCW.txtAndOrCaseCode = txtAndOrCaseCode
        UCW.txtAndOrOldRef = txtAndOrOldRef
        UCW.txtAndOrYourRef = txtAndOrYourRef
        UCW.txtAndOrUser1 = txtAndOrUser1
        UCW.txtAndOrUser2 = txtAndOrUser2
        UCW.txtAndOrUser3 = txtAndOrUser3

        UCW.gHCode = gHCode


        ' The Checked handlers are attached here, while the Click handlers use Handles clauses.
        AddHandler Me.RAD_CasesRecent.Checked, AddressOf Me.RAD_CasesRecent_Checked

        AddHandler Me.RAD_CasesClosed.Checked, AddressOf Me.RAD_CasesClosed_Checked
        AddHandler Me.RAD_CasesOpen.Checked, AddressOf Me.RAD_CasesOpen_Checked

        ' Reads the design order and applies the saved layout before CollectionChanged is hooked,
        ' so the Moves made while restoring don't reach gMattersViewColumnsChanged.
        gMattersViewOriginalOrder()
        AddHandler gMattersView.Columns.CollectionChanged, AddressOf Me.gMattersViewColumnsChanged

        ' A matter list arriving through ThreadedData.MatterListLoaded replaces the list's
        ' ItemsSource.
        AddHandler ThreadedData.Control2Loaded, AddressOf LoadControl2
        AddHandler ThreadedData.MatterListLoaded, AddressOf MatterListLoaded

        dfControl.SetStartExpanded()
    End Sub

    Private Sub MatterListLoaded(oMLEs As List(Of MatterListEntry))
        ' Swaps in the whole list, so items selected before it arrives are no longer in the
        ' source.
        lvMatters.ItemsSource = oMLEs
    End Sub

#End Region ' Events

#Region " Columns and their order "
    ''' <summary>
    ''' Maps each column's design-time index to the column object; the objects keep their identity
    ''' when moved, so the dictionary still finds a column after reordering. It then applies saved
    ''' order and widths, filling positions left to right so earlier positions are already final.
    ''' </summary>
    Private Sub gMattersViewOriginalOrder()
        moMatterGridColumnsOriginalOrder = New Dictionary(Of Integer, GridViewColumn)

        Dim nColumnCount As Integer = gMattersView.Columns.Count

        Dim nColumn As Integer = 0
        Do While nColumn < nColumnCount
            moMatterGridColumnsOriginalOrder.Add(nColumn, gMattersView.Columns(nColumn))
            nColumn += 1
        Loop

        Dim sSettings As String = GetMattersViewControlSettings()

        ' No saved settings leaves the design order and widths untouched.
        If String.IsNullOrEmpty(sSettings) = False Then

            Dim oControlXML As New Xml.XmlDocument
            oControlXML.LoadXml(sSettings)

            Dim oGridViewColumnsNode As Xml.XmlNode = oControlXML.SelectSingleNode("GridViewColumns")

            If oGridViewColumnsNode IsNot Nothing Then
                Dim oAttribute As Xml.XmlAttribute = oGridViewColumnsNode.Attributes.GetNamedItem("version")

                ' A version mismatch or a different column count drops the whole saved layout, so
                ' a layout saved for another set of columns is never partly applied.
                If oAttribute.Value = mnMatterGridColumnsVersion.ToString AndAlso oGridViewColumnsNode.SelectNodes("Column").Count = moMatterGridColumnsOriginalOrder.Count Then
                    nColumnCount = moMatterGridColumnsOriginalOrder.Count

                    nColumn = 0
                    Do While nColumn < nColumnCount
                        ' Finds the saved entry for target position nColumn. Example: with columns
                        ' A, B, C and saved original indexes 2, 0, 1 at positions 0, 1, 2, step 0
                        ' moves C to the front, giving C, A, B, and steps 1 and 2 find A and B
                        ' already in place.
                        Dim oColsXMLColumnNode As Xml.XmlNode = oGridViewColumnsNode.SelectSingleNode("Column[@NewIndex=""" & nColumn.ToString & """]")

                        oAttribute = oColsXMLColumnNode.Attributes.GetNamedItem("OriginalIndex")
                        ' The attribute string is converted to Integer implicitly, as is the Width
                        ' value below.
                        Dim nOrginalIndex As Integer = oAttribute.Value

                        ' The current index is looked up on every pass because earlier Moves shift
                        ' the positions of the columns not yet placed.
                        gMattersView.Columns.Move(gMattersView.Columns.IndexOf(moMatterGridColumnsOriginalOrder.Item(nOrginalIndex)),
                                                      nColumn)

                        oAttribute = oColsXMLColumnNode.Attributes.GetNamedItem("Width")
                        moMatterGridColumnsOriginalOrder.Item(nOrginalIndex).Width = oAttribute.Value

                        nColumn += 1
                    Loop

                End If
            End If
        End If

    End Sub


#End Region ' Columns and their order 

End Class
