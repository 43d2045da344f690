' Runs a WPF dialog in which a user searches matters, can pick document folders for the
' highlighted matter, and confirms one of several choices supplied by the caller. The constructor
' reads registry settings and loads the prompt captions and the handler, department and work type
' lists, which are cached in Shared fields for later windows. It then looks for a matter code in
' the supplied subject and restores the saved column layout before the first ListMatters call.
' Nearly every filter control leads back to ListMatters, which hands the window to
' MatterSearchControl and rebinds the result list. Selecting a matter drives the folder tree, and
' ProcessSelectedItem settles oChoices, SelectedItem and Cancelled before closing, so callers read
' those properties after the window closes.
Imports System.ComponentModel
Imports System.Windows.Media.Effects
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports KHSkins
Imports System.Collections.Generic


Partial Public Class AdvancedMatterSearchWindow
    Inherits Window

    ''' <summary>
    ''' Handler code passed to the constructor. It is handed to MatterSearchControl before each
    ''' search and keys the saved column layout. While it is empty the layout is neither read nor
    ''' written.
    ''' </summary>
    Dim msHandler As String

    ''' <summary>
    ''' Stays False while the constructor sets the And/Or combos and list defaults, so their
    ''' SelectionChanged handlers don't start searches. It becomes True just before the subject
    ''' lookup. If the constructor returns early on a bad connection, it remains False.
    ''' </summary>
    Dim gbLoaded As Boolean

    ''' <summary>
    ''' Matter code from the first row of the subject lookup, or empty when none was found.
    ''' ListMatters uses it to preselect the matching row, and the constructor copies it into the
    ''' case code filter.
    ''' </summary>
    Dim gsMatterFoundInSubject As String

    ''' <summary>
    ''' The SelectedItem that was picked from the matter list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SelectedItem As MatterListEntry

    ''' <summary>
    ''' The choices to return to the calling macro or whatever.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property oChoices As List(Of MatterSearchChoice)

    ''' <summary>
    ''' When true, then the form shows choices to the user at the bottom. In this case, the dropdown box and the default option button.
    ''' When False, then the form will not show choices at the bottom; It is assumed to be called by a macro or something.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShowMatterChoices As Boolean = False


    ''' <summary>
    ''' When True, DoAfterLoad shows the minimise button. It is only read on load, so it must be set
    ''' before the window is shown.
    ''' </summary>
    Public Property CanMinimise As Boolean = False

    ''' <summary>
    ''' Backing field for MustSelectOneDocFolder. ProcessSelectedItem will not close while it is
    ''' True and more than one folder is selected.
    ''' </summary>
    Dim mbMustSelectOneDocFolder As Boolean = False


    Public Event RequestAction(ByVal sActionRequest As String)

    ''' <summary>
    ''' Setting it also switches the folder tree's selection mode: True puts dfControl in
    ''' single-select mode and False in multi-select. dfControl must already exist, so set this
    ''' after construction.
    ''' </summary>
    Public Property MustSelectOneDocFolder As Boolean
        Get
            Return mbMustSelectOneDocFolder
        End Get
        Set(ByVal value As Boolean)
            mbMustSelectOneDocFolder = value

            If mbMustSelectOneDocFolder = True Then
                dfControl.MultiSelectMode = False
            Else
                dfControl.MultiSelectMode = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Debounce timer for the code filter. gHCode_DoFilter replaces it on each call, and its Tick
    ''' runs ListMatters once. Because the field is WithEvents, assigning a new timer moves the
    ''' Handles clause onto that timer.
    ''' </summary>
    Private WithEvents mdtDelayedListMatters As System.Windows.Forms.Timer


    ''' <summary>
    ''' One-shot timer started by a double-click on a matter row. Its Tick calls ProcessSelectedItem
    ''' about 100 ms later, outside the mouse handler.
    ''' </summary>
    Private WithEvents moMatterDoubleclicked As System.Windows.Forms.Timer

    ''' <summary>
    ''' The constructor fills it with references to the window's search controls before any search
    ''' runs.
    ''' </summary>
    Friend Property UCW As New UCWinControls

    Dim mbUseDocFolders As Boolean = False
    Dim msDocFolderDefaultRootName As String

    ''' <summary>
    ''' Folder selection XML copied from dfControl. It is reset to Nothing on every matter selection
    ''' change and refreshed whenever the folder selection changes. ProcessSelectedItem counts its
    ''' selectedfolders/folder nodes.
    ''' </summary>
    Dim moMultiSelectDocFolders As Xml.XmlDocument = Nothing

    ''' <summary>
    ''' True after a new matter is selected, so the first hover over the collapsed folder toggle
    ''' reloads the tree once and then clears the flag.
    ''' </summary>
    Dim mbNewMatterForDocfolders As Boolean = True

    ''' <summary>
    ''' Loaded from the PinDocFolders registry value and changed by the pin icons. When True, a
    ''' matter selection shows the folder tree expanded instead of behind the hover toggle.
    ''' </summary>
    Dim mbPinDocFolders As Boolean = False

    ''' <summary>
    ''' Raised after each change of folder selection, including a matter change that has just set
    ''' MultiSelectDocFolders to Nothing. Handlers should read that property rather than cache it.
    ''' </summary>
    Public Event DocFoldersSelected()

    ''' <summary>
    ''' Maps each column's design-time position to its GridViewColumn, built before any saved
    ''' reordering. Saved layouts refer to columns by these keys.
    ''' </summary>
    Dim moMatterGridColumnsOriginalOrder As Generic.Dictionary(Of Integer, GridViewColumn)
    ''' <summary>
    ''' Written as the version attribute of the saved layout XML. A stored layout with a different
    ''' version is ignored on restore, so changing this value discards every user's saved column
    ''' order.
    ''' </summary>
    Const mnMatterGridColumnsVersion As Integer = 1

    ''' <summary>
    ''' Set True in the constructor and set False only by ProcessSelectedItem just before closing,
    ''' so every other way out reports a cancellation.
    ''' </summary>
    Public Property Cancelled As Boolean

    ''' <summary>
    ''' The prompt captions are Shared, so the first window that reads them fills them for every
    ''' later window in the process. While msUserPrompt1 is still Nothing, each new window retries
    ''' the query.
    ''' </summary>
    Private Shared msUserPrompt1 As String = Nothing
    Private Shared msUserPrompt2 As String = Nothing
    Private Shared msUserPrompt3 As String = Nothing
    Private Shared msYourRef As String = Nothing
    ''' <summary>
    ''' Shared list caches. The handler list stays Nothing and is queried again if its query fails.
    ''' The department and work type lists are set to an empty list even on failure and are then
    ''' never queried again in this process.
    ''' </summary>
    Private Shared moHLIs As List(Of HandlerListItem) = Nothing
    Private Shared moDeps As List(Of CodeDesc) = Nothing
    Private Shared moWTs As List(Of CodeDesc) = Nothing

    Public Sub HandleCancel()

    End Sub

    Public Sub HandleAccepted()

    End Sub

    ''' <summary>
    ''' Runs from Window_Loaded. It clears the sub header caption and then applies the choice and
    ''' window settings, which need properties set after construction.
    ''' </summary>
    Private Sub AfterLoad()
        FormSubHeaderCaption.Content = ""
        DoAfterLoad()
    End Sub

    ''' <summary>
    ''' Builds the dialog for sHandler and looks for a matter code in sSubject. The order matters:
    ''' InitializeComponent runs before any control is touched, gbLoaded turns True only after the
    ''' combo defaults are set, and the column layout is restored before its change handler is
    ''' attached. If the connection is unusable or not open, it returns before the prompts, lists,
    ''' subject lookup and first search.
    ''' </summary>
    Public Sub New(sHandler As String, sSubject As String)
        ' Stored globally before InitializeComponent, so code run while the controls are built
        ' already sees this handler.
        Globals.LoggedOnHandlerCode = sHandler

        InitializeComponent()

        ' Captions are built from the configurable labels in Globals, so the wording follows the
        ' custom matter, case and fee earner terms.
        Title = "Advanced " & Globals.MatterLabel & " Search"
        gFEColumn.Header = KHCommonControls.SharedProc.FSlashELabel
        lblAndOrHandler.Text = KHCommonControls.SharedProc.FeeEarnerLabel & ":"
        RAD_CasesRecent.Content = "Recent " & Globals.CaseLabel & "s"
        RAD_CasesOpen.Content = "Open " & Globals.CaseLabel & "s"
        RAD_CasesClosed.Content = "Closed " & Globals.CaseLabel & "s"
        CBX_CaseDesc.Content = Globals.CaseLabel & " Description"
        rAndOrCaseDescMatterLabel.Text = Globals.MatterLabel
        rAndOrCaseCodeMatterLabel.Text = Globals.MatterLabel

        ' UCW receives every filter control before the first search runs.
        UCW.txtSearch = txtSearch
        UCW.txtMaxResult = txtMaxResult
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

        gsMatterFoundInSubject = ""
        gbLoaded = False

        Dim oResources As System.Resources.ResourceManager
        Dim oHLI As HandlerListItem
        Dim oCodeDesc As CodeDesc
        Dim sSQL As String
        Dim bAlwaysExpand As Boolean = False

        ' PinDocFolders, MaxResult and SubjectMatterExpand are read from the advanced search key.
        ' If the key is missing, the tree is unpinned, the maximum is 100 and there is no forced
        ' expand.
        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing AndAlso oReg.GetValue("PinDocFolders", "False") = "True" Then
            mbPinDocFolders = True
        Else
            mbPinDocFolders = False
        End If

        If oReg Is Nothing Then
            MatterSearchControl.msDefaultMaxResult = "100"
            txtMaxResult.Text = "100"
        Else
            ' A missing or empty MaxResult value falls back to "100". The value goes both into the
            ' Shared default used by ListMatters and into the text box.
            MatterSearchControl.msDefaultMaxResult = CStr(oReg.GetValue("MaxResult"))
            If String.IsNullOrEmpty(MatterSearchControl.msDefaultMaxResult) Then
                MatterSearchControl.msDefaultMaxResult = "100"
            End If
            txtMaxResult.Text = MatterSearchControl.msDefaultMaxResult

            If CStr(oReg.GetValue("SubjectMatterExpand")) = "True" Then
                bAlwaysExpand = True
            End If
            oReg.Close()
        End If

        msHandler = sHandler
        ' Defaults to cancelled until a matter is accepted.
        Cancelled = True
        SelectedItem = Nothing

        ' The SQL texts come from the embedded resource RalroRia.SQL, under the keys
        ' UserPrompts, HandlerList, Departments, WTWorkTypes and MatterFromSubject.
        oResources = New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())

        ' One connection serves all the startup queries. It is closed and disposed near the end of
        ' the constructor.
        Dim oData As EvlavelData.KHData = New EvlavelData.KHData
        Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)
        dfControl.SetStartExpanded()

        ' Both checks release the connection and leave the window without lists or results, with
        ' gbLoaded still False.
        If Not oData.UsableConnection Then
            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
            Return
        End If
        If Not oData.ConnectionIsOpen Then
            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
            Return
        End If

        Dim ds As DataSet = Nothing
        Dim sPrompt As String

        ' Each prompt has its colons removed and its ends trimmed, so "Client No:" becomes "Client
        ' No". An empty result falls back to "Ref 1", "Ref 2", "Ref 3" or "Your Ref". With several
        ' rows, the last row wins. If the query throws, ds stays Nothing and the prompts stay
        ' Nothing.
        If msUserPrompt1 Is Nothing Then
            Try
                ds = oData.FillDataSetFromStatementWithoutTransaction(oResources.GetString("UserPrompts"))
            Catch

            End Try
            If ds IsNot Nothing Then
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing Then
                    For Each oRow As DataRow In ds.Tables(0).Rows
                        sPrompt = oRow("UserPrompt1").ToString.Replace(":", "").Trim
                        If Not String.IsNullOrEmpty(sPrompt) Then
                            msUserPrompt1 = sPrompt
                        Else
                            msUserPrompt1 = "Ref 1"
                        End If
                        sPrompt = oRow("UserPrompt2").ToString.Replace(":", "").Trim
                        If Not String.IsNullOrEmpty(sPrompt) Then
                            msUserPrompt2 = sPrompt
                        Else
                            msUserPrompt2 = "Ref 2"
                        End If
                        sPrompt = oRow("UserPrompt3").ToString.Replace(":", "").Trim
                        If Not String.IsNullOrEmpty(sPrompt) Then
                            msUserPrompt3 = sPrompt
                        Else
                            msUserPrompt3 = "Ref 3"
                        End If
                        sPrompt = oRow("YourRef").ToString.Replace(":", "").Trim
                        If Not String.IsNullOrEmpty(sPrompt) Then
                            msYourRef = sPrompt
                        Else
                            msYourRef = "Your Ref"
                        End If
                    Next
                End If
                Try
                    ds.Dispose()
                Catch

                End Try
                ds = Nothing
            End If
        End If

        ' Each prompt feeds a plain label and an And/Or label with a trailing colon. The first
        ' prompt also names the CBX_User1 checkbox.
        lblUserPrompt1.Content = msUserPrompt1
        lblAndOrUser1.Text = msUserPrompt1 & ":"
        CBX_User1.Content = msUserPrompt1
        lblUserPrompt2.Content = msUserPrompt2
        lblAndOrUser2.Text = msUserPrompt2 & ":"
        lblUserPrompt3.Content = msUserPrompt3
        lblAndOrUser3.Text = msUserPrompt3 & ":"
        lblYourRef.Content = msYourRef
        lblAndOrYourRef.Text = msYourRef & ":"

        ' The handler combo uses a HandlerListview as its drop-down.
        Dim oHandlerListview As HandlerListview = New HandlerListview
        Combo_AndOrHandlerList.DropList = oHandlerListview

        ' Each row becomes a HandlerListItem with Code, Description and Team, the three fields
        ' Combo_AndOrHandlerList_IsMatch searches.
        If moHLIs Is Nothing Then
            Try
                ds = oData.FillDataSetFromStatementWithoutTransaction(oResources.GetString("HandlerList"))
            Catch

            End Try
            If ds IsNot Nothing Then
                Dim oHLIs As New List(Of HandlerListItem)
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing Then
                    For Each oRow As DataRow In ds.Tables(0).Rows
                        oHLI = New HandlerListItem
                        oHLI.Code = CStr(oRow("Code"))
                        oHLI.Description = CStr(oRow("Description"))
                        oHLI.Team = CStr(oRow("Team"))
                        oHLIs.Add(oHLI)
                    Next
                End If
                moHLIs = oHLIs
                Try
                    ds.Dispose()
                Catch

                End Try
                ds = Nothing
            End If
        End If
        ' The first handler is selected when the list has entries. With no rows, the combo is left
        ' unselected.
        Combo_AndOrHandlerList.ItemsSource = moHLIs
        If moHLIs IsNot Nothing AndAlso moHLIs.Count > 0 Then
            Combo_AndOrHandlerList.SelectedIndex = 0
        End If

        ' Unlike the handler list, an empty or failed query still leaves an empty list here, so
        ' moDeps is never Nothing at the Count check below.
        If moDeps Is Nothing Then
            Dim oDeps As New List(Of CodeDesc)
            Try
                ds = oData.FillDataSetFromStatementWithoutTransaction(oResources.GetString("Departments"))
            Catch

            End Try
            If ds IsNot Nothing Then
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each oRow As DataRow In ds.Tables(0).Rows
                        oCodeDesc = New CodeDesc
                        oCodeDesc.Code = CStr(oRow("Code"))
                        oCodeDesc.Description = CStr(oRow("Description"))
                        oDeps.Add(oCodeDesc)
                    Next
                End If
                Try
                    ds.Dispose()
                Catch

                End Try
                ds = Nothing
            End If
            moDeps = oDeps
        End If
        Combo_AndOrDeptList.ItemsSource = moDeps
        If moDeps.Count > 0 Then
            Combo_AndOrDeptList.SelectedIndex = 0
        End If

        ' Work types follow the same pattern as departments, using the WTWorkTypes query.
        If moWTs Is Nothing Then
            Dim oWTs As New List(Of CodeDesc)
            Try
                ds = oData.FillDataSetFromStatementWithoutTransaction(oResources.GetString("WTWorkTypes"))
            Catch

            End Try
            If ds IsNot Nothing Then
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each oRow As DataRow In ds.Tables(0).Rows
                        oCodeDesc = New CodeDesc
                        oCodeDesc.Code = CStr(oRow("Code"))
                        oCodeDesc.Description = CStr(oRow("Description"))
                        oWTs.Add(oCodeDesc)
                    Next
                End If
                Try
                    ds.Dispose()
                Catch

                End Try
                ds = Nothing
            End If
            moWTs = oWTs
        End If
        Combo_AndOrWorktypeList.ItemsSource = moWTs
        If moWTs.Count > 0 Then
            Combo_AndOrWorktypeList.SelectedIndex = 0
        End If

        ' Every And/Or combo holds "And" at index 0 and "Or" at index 1 and starts on "And".
        ' ClearAdvancedSearchControls resets them to index 0.
        Combo_AndOrClientname.Items.Add("And")
        Combo_AndOrClientname.Items.Add("Or")
        Combo_AndOrClientname.SelectedIndex = 0

        Combo_AndOrCaseDesc.Items.Add("And")
        Combo_AndOrCaseDesc.Items.Add("Or")
        Combo_AndOrCaseDesc.SelectedIndex = 0

        Combo_AndOrClientAddress.Items.Add("And")
        Combo_AndOrClientAddress.Items.Add("Or")
        Combo_AndOrClientAddress.SelectedIndex = 0

        Combo_AndOrCaseCode.Items.Add("And")
        Combo_AndOrCaseCode.Items.Add("Or")
        Combo_AndOrCaseCode.SelectedIndex = 0

        Combo_AndOrOldRef.Items.Add("And")
        Combo_AndOrOldRef.Items.Add("Or")
        Combo_AndOrOldRef.SelectedIndex = 0

        Combo_AndOrYourRef.Items.Add("And")
        Combo_AndOrYourRef.Items.Add("Or")
        Combo_AndOrYourRef.SelectedIndex = 0

        Combo_AndOrUser1.Items.Add("And")
        Combo_AndOrUser1.Items.Add("Or")
        Combo_AndOrUser1.SelectedIndex = 0

        Combo_AndOrUser2.Items.Add("And")
        Combo_AndOrUser2.Items.Add("Or")
        Combo_AndOrUser2.SelectedIndex = 0

        Combo_AndOrUser3.Items.Add("And")
        Combo_AndOrUser3.Items.Add("Or")
        Combo_AndOrUser3.SelectedIndex = 0

        Combo_AndOrHandler.Items.Add("And")
        Combo_AndOrHandler.Items.Add("Or")
        Combo_AndOrHandler.SelectedIndex = 0

        Combo_AndOrDept.Items.Add("And")
        Combo_AndOrDept.Items.Add("Or")
        Combo_AndOrDept.SelectedIndex = 0

        Combo_AndOrWorkType.Items.Add("And")
        Combo_AndOrWorkType.Items.Add("Or")
        Combo_AndOrWorkType.SelectedIndex = 0

        ' From here on, selection changes in the filter combos start searches.
        gbLoaded = True

        ' The stored procedure is tried first, with the subject as its single varchar parameter.
        ' If it throws, any partial dataset is discarded and ds stays Nothing, which selects the
        ' fallback below.
        Try
            Dim oSubject As New OleDbParameter("subject", OleDbType.VarChar, -1)
            oSubject.Value = sSubject
            Dim oParams() As OleDbParameter = {oSubject}
            ds = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPMatterFromSubject]", oParams)
        Catch
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch

                End Try
                ds = Nothing
            End If
        End Try

        ' In the fallback, the {pSubject} placeholder in the MatterFromSubject text is replaced by
        ' the subject with each single quote doubled. This is the usual escaping for text inside a
        ' quoted SQL string literal.
        If ds Is Nothing Then
            Try
                sSQL = oResources.GetString("MatterFromSubject")
                sSQL = sSQL.Replace("{pSubject}", sSubject.Replace("'", "''"))
                ds = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
            Catch

            End Try
        End If

        ' Only the first row is used. The label has every "Matter" replaced by
        ' Globals.MatterLabel, including any occurrence inside the description.
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim oRow As DataRow = ds.Tables(0).Rows(0)
                gsMatterFoundInSubject = CStr(oRow("Code"))
                LBL_FoundInSubject.Content = (("Matter found in Subject line: " & gsMatterFoundInSubject & " - ") + oRow("Description")).ToString.Replace("Matter", Globals.MatterLabel)
                gFoundInSubject.Visibility = Windows.Visibility.Visible

                ' Without the always-expand setting, the window shrinks to a fixed 150-pixel bar
                ' with a green border and hides the list, search and button grids. The user can
                ' then Accept the found matter or press Change. Window.GetWindow(Me) returns this
                ' window itself.
                If Not bAlwaysExpand Then
                    gMatterSelection.Visibility = Windows.Visibility.Collapsed
                    gSearch.Visibility = Windows.Visibility.Collapsed
                    gButtons.Visibility = Windows.Visibility.Collapsed

                    Window.GetWindow(Me).MinHeight = 150
                    Window.GetWindow(Me).Height = 150
                    Window.GetWindow(Me).ResizeMode = Windows.ResizeMode.NoResize
                    Window.GetWindow(Me).BorderBrush = Brushes.DarkGreen
                    Window.GetWindow(Me).BorderThickness = New Thickness(3)

                    SizeButton.Visibility = Windows.Visibility.Hidden
                Else
                    ' With always-expand, the full dialog stays open, Change is hidden and the
                    ' checkbox is shown ticked. IsChecked is set before the handlers are attached,
                    ' so setting it doesn't write the registry.
                    btnChange.Visibility = Windows.Visibility.Collapsed
                    cbAlwaysExpand.Visibility = Windows.Visibility.Visible
                    cbAlwaysExpand.IsChecked = True
                    grdExtraOptions.Visibility = Windows.Visibility.Visible

                    AddHandler cbAlwaysExpand.Checked, AddressOf cbAlwaysExpand_ChangeChecked
                    AddHandler cbAlwaysExpand.Unchecked, AddressOf cbAlwaysExpand_ChangeChecked
                End If
            End If
            Try
                ds.Dispose()
            Catch

            End Try
            ds = Nothing
        End If

        ' The found code becomes the case code filter text, which feeds the first search.
        If Not String.IsNullOrEmpty(gsMatterFoundInSubject) Then
            txtAndOrCaseCode.Text = gsMatterFoundInSubject
        End If

        ' The startup connection is released before the layout lookup, which opens its own.
        If oData IsNot Nothing Then
            Try
                If oData.ConnectionIsOpen Then
                    oData.CloseConnection()
                End If
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
        End If

        ' Restoring runs before the CollectionChanged handler is attached. Otherwise each Move
        ' call made while restoring would save the layout back.
        gMattersViewOriginalOrder()
        AddHandler gMattersView.Columns.CollectionChanged, AddressOf gMattersViewColumnsChanged

        ' First search. It also preselects the found matter if that matter is among the results.
        ListMatters()
    End Sub

    ''' <summary>
    ''' Records the columns by position, then applies the layout saved for msHandler. Example with
    ''' three columns, writing OriginalIndex→NewIndex: 0→2, 1→0, 2→1. For position 0 it finds
    ''' NewIndex 0, which is OriginalIndex 1, and moves column 1 to the front, giving 1,0,2. For
    ''' position 1 it moves column 2 there, giving 1,2,0, and column 0 is already at position 2.
    ''' Each column's saved width is applied as it is placed.
    ''' </summary>
    Private Sub gMattersViewOriginalOrder()
        moMatterGridColumnsOriginalOrder = New Generic.Dictionary(Of Integer, GridViewColumn)
        Dim nColsCount As Integer = gMattersView.Columns.Count
        For nIndex As Integer = 0 To nColsCount - 1
            moMatterGridColumnsOriginalOrder.Add(nIndex, gMattersView.Columns(nIndex))
        Next

        'Now attempt to order columns
        Dim sSettings As String = GetMattersViewControlSettings()
        ' An empty string means no saved layout, so the design order is kept.
        If Not String.IsNullOrEmpty(sSettings) Then
            Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
            xmlDoc.LoadXml(sSettings)
            Dim sel As Xml.XmlNode = xmlDoc.SelectSingleNode("GridViewColumns")
            If Not sel Is Nothing Then
                Dim att As Xml.XmlAttribute = CType(sel.Attributes.GetNamedItem("version"), Xml.XmlAttribute)
                ' Layouts saved under another version are not applied.
                If att.Value = mnMatterGridColumnsVersion.ToString Then
                    'Version OK ! Proceed to re-order
                    nColsCount = moMatterGridColumnsOriginalOrder.Count
                    For nIndex As Integer = 0 To nColsCount - 1
                        ' Each target position is looked up by its NewIndex attribute. The column
                        ' is found through the original-order map, because IndexOf must give its
                        ' current position after the earlier moves.
                        Dim oColumnNode As Xml.XmlNode = sel.SelectSingleNode("Column[@NewIndex=""" & nIndex.ToString & """]")
                        att = CType(oColumnNode.Attributes.GetNamedItem("OriginalIndex"), Xml.XmlAttribute)
                        Dim nOldIndex As Integer = CType(att.Value, Integer)
                        gMattersView.Columns.Move(gMattersView.Columns.IndexOf(moMatterGridColumnsOriginalOrder.Item(nOldIndex)), nIndex)
                        att = CType(oColumnNode.Attributes.GetNamedItem("Width"), Xml.XmlAttribute)
                        moMatterGridColumnsOriginalOrder.Item(nOldIndex).Width = CType(att.Value, Double)

                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the ControlSettings text of the first row saved for this handler, control
    ''' "gMatterList" and owner "AdvancedMatterSearchWindow". It returns an empty string when there
    ''' is no handler, the query throws, or the column or rows are missing. It opens and disposes
    ''' its own connection.
    ''' </summary>
    Private Function GetMattersViewControlSettings() As String
        Dim sSettings As String = String.Empty
        Dim oHData As EvlavelData.KHData = Nothing
        Dim ds As DataSet = Nothing
        If Not String.IsNullOrEmpty(msHandler) Then

            '[dbo].[ky_NETSPGetHandlerControlSettings] @handler varchar(20),@controlname varchar(255),@ownername varchar(255) = null
            Dim oHandler As New OleDbParameter("@handler", OleDbType.VarChar)
            oHandler.Value = msHandler
            Dim oconName As New OleDbParameter("@controlname", OleDbType.VarChar)
            oconName.Value = "gMatterList"
            Dim oownName As New OleDbParameter("@ownername", OleDbType.VarChar)
            oownName.Value = "AdvancedMatterSearchWindow"
            Dim oParams() As OleDbParameter = {oHandler, oconName, oownName}
            If oHData Is Nothing Then
                Try
                    oHData = New EvlavelData.KHData
                    Globals.SetCurrentHandler(oHData, MatterSearchControl.msCurrentHandler)
                Catch

                End Try
            End If
            Try
                ds = oHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerControlSettings]", oParams, True)
            Catch ex As Exception

            End Try

            If Not ds Is Nothing Then
                If Not ds.Tables Is Nothing Then
                    ' Count is an Integer treated as True when nonzero, so these tests pass only
                    ' with at least one table and one row.
                    If ds.Tables.Count Then
                        If ds.Tables(0).Columns IsNot Nothing Then
                            If ds.Tables(0).Columns.Contains("ControlSettings") Then
                                If Not ds.Tables(0).Rows Is Nothing Then
                                    If ds.Tables(0).Rows.Count Then
                                        Try
                                            sSettings = CType(ds.Tables(0).Rows(0).Item("ControlSettings"), String)
                                        Catch

                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If ds IsNot Nothing Then
            Try
                ds.Dispose()
            Catch

            End Try
            Try
                ds = Nothing
            Catch

            End Try
        End If
        If Not oHData Is Nothing Then
            Try
                oHData.CloseConnection()
            Catch

            End Try
            Try
                oHData.Dispose()
            Catch ex As Exception

            End Try
            oHData = Nothing
        End If
        Return sSettings
    End Function

    ''' <summary>
    ''' Header clicks and drags, and Thumb drags such as resizing a column with the header gripper,
    ''' are caught on mouse-up, when the final widths are known. Each one saves the layout.
    ''' </summary>
    Private Sub lvMatters_PreviewMouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.PreviewMouseUp
        If TypeOf e.OriginalSource Is GridViewColumnHeader Then
            ProcessColumnsChanged()
        ElseIf TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.Thumb Then
            ProcessColumnsChanged()
        End If
    End Sub

    ''' <summary>
    ''' Fires for column moves after construction, and each move saves the layout.
    ''' </summary>
    Private Sub gMattersViewColumnsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ProcessColumnsChanged()
    End Sub

    ''' <summary>
    ''' Serializes the current layout as GridViewColumns version="1", with one Column element per
    ''' original index holding its current position as NewIndex and its ActualWidth. It then saves
    ''' this for msHandler. Example: if a user drags original column 2 to the front of three
    ''' columns, the XML holds 0→1, 1→2 and 2→0. Nothing is saved without a handler or without a
    ''' usable, open connection.
    ''' </summary>
    Private Sub ProcessColumnsChanged()
        Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim colsElement As Xml.XmlElement = xmlDoc.CreateElement("GridViewColumns")
        xmlDoc.AppendChild(colsElement)
        Dim att As Xml.XmlAttribute = xmlDoc.CreateAttribute("version")
        att.Value = mnMatterGridColumnsVersion.ToString.Trim
        colsElement.Attributes.SetNamedItem(att)

        Dim nColsCount As Integer = gMattersView.Columns.Count
        For nIndex As Integer = 0 To nColsCount - 1
            ' The loop runs over original indexes, so OriginalIndex is the loop counter and
            ' NewIndex comes from IndexOf.
            Dim oColumn As GridViewColumn = moMatterGridColumnsOriginalOrder(nIndex)
            Dim colElement As Xml.XmlElement = xmlDoc.CreateElement("Column")
            colsElement.AppendChild(colElement)
            att = xmlDoc.CreateAttribute("OriginalIndex")
            att.Value = nIndex.ToString.Trim
            colElement.Attributes.SetNamedItem(att)
            att = xmlDoc.CreateAttribute("NewIndex")
            att.Value = gMattersView.Columns.IndexOf(oColumn).ToString.Trim
            colElement.Attributes.SetNamedItem(att)
            att = xmlDoc.CreateAttribute("Width")
            ' ActualWidth records the rendered width, which gMattersViewOriginalOrder later writes
            ' back as a fixed Width.
            att.Value = oColumn.ActualWidth.ToString.Trim
            colElement.Attributes.SetNamedItem(att)

        Next

        If Not String.IsNullOrEmpty(msHandler) Then

            Dim oHandler As New OleDbParameter("@handler", OleDbType.VarChar)
            oHandler.Value = msHandler
            Dim oconName As New OleDbParameter("@controlname", OleDbType.VarChar)
            oconName.Value = "gMatterList"
            Dim oownName As New OleDbParameter("@ownername", OleDbType.VarChar)
            oownName.Value = "AdvancedMatterSearchWindow"
            Dim osetName As New OleDbParameter("@settings", OleDbType.VarChar)
            osetName.Value = xmlDoc.OuterXml
            Dim oParams() As OleDbParameter = {oHandler, oconName, oownName, osetName}
            Dim oHData As EvlavelData.KHData = Nothing
            oHData = New EvlavelData.KHData
            Globals.SetCurrentHandler(oHData, MatterSearchControl.msCurrentHandler)

            If Not oHData.UsableConnection() Then
                Try
                    oHData.CloseConnection()
                Catch

                End Try
                Try
                    oHData.Dispose()
                Catch ex As Exception

                End Try
                oHData = Nothing
                Return
            End If


            If Not oHData.ConnectionIsOpen() Then
                Try
                    oHData.CloseConnection()
                Catch

                End Try
                Try
                    oHData.Dispose()
                Catch ex As Exception

                End Try
                oHData = Nothing
                Return
            End If

            If Not oHData Is Nothing Then
                oHData.ExecuteNonQuery("[dbo].[ky_NETSPSaveHandlerControlSettings]", oParams, True)
                Try
                    oHData.CloseConnection()
                Catch

                End Try
                Try
                    oHData.Dispose()
                Catch ex As Exception

                End Try
                oHData = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores SubjectMatterExpand as "True" or "False". The constructor reads it next time to
    ''' choose between the compact bar and the full dialog when the subject holds a matter code.
    ''' </summary>
    Private Sub cbAlwaysExpand_ChangeChecked(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing Then
            If cbAlwaysExpand.IsChecked Then
                oReg.SetValue("SubjectMatterExpand", "True")
            Else
                oReg.SetValue("SubjectMatterExpand", "False")
            End If
            oReg.Close()
        End If
    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean)

    End Sub

    ''' <summary>
    ''' Focuses the search box only when nothing in the window already has focus, so reactivating
    ''' the window keeps the user's place.
    ''' </summary>
    Private Sub AdvancedMatterSearchForFramework_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        If Not txtSearch Is Nothing Then
            Dim oFocused As DependencyObject = FocusManager.GetFocusedElement(Me)
            If oFocused Is Nothing Then
                Try
                    txtSearch.Focus()
                Catch

                End Try
            End If
        End If
    End Sub

    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    ''' <summary>
    ''' Typing a letter or digit while focus is outside any TextBox opens the code filter popup
    ''' seeded with that character. Focus moves into the popup's box with the caret at the end.
    ''' </summary>
    Private Sub AdvancedMatterSearchForFramework_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If Not TypeOf Keyboard.FocusedElement Is TextBox Then
            ' And binds tighter than Or in VB, so this tests three ranges: A to Z, top-row 0 to 9,
            ' and keypad 0 to 9.
            If e.Key >= Key.A And e.Key <= Key.Z Or e.Key >= Key.D0 And e.Key <= Key.D9 Or e.Key >= Key.NumPad0 And e.Key <= Key.NumPad9 Then
                Dim sKey As String = e.Key.ToString
                ' Key names differ by range. Key.D5 gives "D5", trimmed here to "5". Key.NumPad7
                ' gives "NumPad7", reduced below to "7". Key.A stays "A".
                If e.Key >= Key.D0 And e.Key <= Key.D9 Then
                    sKey = sKey.Substring(1)
                End If
                gHCodeFilter.Text = sKey.Replace("NumPad", "")
                ghCodePopup.IsOpen = True
                gHCodeFilter.SelectionStart = gHCodeFilter.Text.Length
                gHCodeFilter.SelectionLength = 0
                gHCodeFilter.Focus()
            End If
        End If
    End Sub

    Private oFormHandler As FormHandler
    ''' <summary>
    ''' Runs after the constructor. AfterLoad reads ShowMatterChoices, CanMinimise and oChoices
    ''' here, so the caller must set them between construction and showing the window.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        oFormHandler = New FormHandler(Me, FormHeaderCaption,
                         SizeButtonImg,
                         FormHeader,
                         FormSubHeaderCaption,
                         FormTopLeft,
                         xButton,
                         SizeButton,
                         Nothing)

        AfterLoad()
        tbFormHeaderCaption.Text = FormHeaderCaption.Content

    End Sub

    Public Sub SaveWindowState()


    End Sub

    ''' <summary>
    ''' When <see cref="UseDocFolders"/> is True, and the user picks a matter in the list, then the docfolder treeview is shown.
    ''' </summary>
    ''' <remarks>XmlDocument</remarks>
    Public ReadOnly Property MultiSelectDocFolders As Xml.XmlDocument
        Get
            Return moMultiSelectDocFolders
        End Get
    End Property

    ''' <summary>
    ''' Read at each matter selection change, so setting it later affects the next selection.
    ''' </summary>
    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property

    Public Property DocFolderDefaultRootName As String
        Get
            Return msDocFolderDefaultRootName
        End Get
        Set(value As String)
            msDocFolderDefaultRootName = value
        End Set
    End Property

    ''' <summary>
    ''' Disables the choice controls until a row is selected again. It passes this window's filter
    ''' state to MatterSearchControl, with an empty free-text argument and the Shared default
    ''' maximum, and binds the returned list. It then selects and scrolls to the first row whose
    ''' Matter equals the subject code, ignoring case and surrounding spaces.
    ''' </summary>
    Private Sub ListMatters()
        cboChoice.IsEnabled = False
        btnDefaultOption.IsEnabled = False

        recDisabledChoices.Visibility = Windows.Visibility.Visible

        Dim sMatterOrClientSearch As String = ""
        ' Set before every search so the search runs for this window's handler.
        MatterSearchControl.msCurrentHandler = msHandler
        Dim oList As List(Of MatterListEntry) = MatterSearchControl.FillMatterList(MatterSearchControl.SetMatterSearchValues(sMatterOrClientSearch, MatterSearchControl.msDefaultMaxResult, Me))
        lvMatters.ItemsSource = oList

        If Not String.IsNullOrEmpty(gsMatterFoundInSubject) Then
            If lvMatters.Items IsNot Nothing Then
                If lvMatters.Items.Count Then
                    Dim nIndex As Integer
                    For nIndex = 0 To lvMatters.Items.Count - 1

                        Dim oItem As MatterListEntry = Nothing
                        Try
                            oItem = TryCast(lvMatters.Items(nIndex), MatterListEntry)
                        Catch

                        End Try
                        If oItem IsNot Nothing Then
                            If oItem.Matter.Trim.ToUpper = gsMatterFoundInSubject.Trim.ToUpper Then
                                lvMatters.SelectedIndex = nIndex
                                lvMatters.ScrollIntoView(lvMatters.Items(nIndex))
                                Return
                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A mouse press that moves focus into the list closes the code filter popup. Focus changes
    ''' made with the keyboard leave the popup open.
    ''' </summary>
    Private Sub lvMatters_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lvMatters.GotFocus

        If System.Windows.Input.Mouse.LeftButton = MouseButtonState.Pressed Then
            If ghCodePopup.IsOpen Then
                ghCodePopup.IsOpen = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' The row comes from the clicked element's DataContext. Double-clicks that don't land on a
    ''' MatterListEntry do nothing. Any pending timer is dropped first, so rapid double-clicks lead
    ''' to a single ProcessSelectedItem.
    ''' </summary>
    Private Sub lvMatters_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        Dim oItem As MatterListEntry = Nothing


        If moMatterDoubleclicked IsNot Nothing Then
            moMatterDoubleclicked.Stop()
            moMatterDoubleclicked.Enabled = False
            moMatterDoubleclicked = Nothing
        End If

        Try
            oItem = TryCast(e.OriginalSource.DataContext, MatterListEntry)
        Catch ex As Exception

        End Try

        If oItem IsNot Nothing Then
            moMatterDoubleclicked = New System.Windows.Forms.Timer
            moMatterDoubleclicked.Interval = 100
            moMatterDoubleclicked.Start()

        End If

    End Sub

    ''' <summary>
    ''' Clears every advanced filter and the free text, restores the default maximum (100 if none is
    ''' stored) and searches again.
    ''' </summary>
    Private Sub btnReset_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnReset.Click

        ClearAdvancedSearchControls()

        txtSearch.Text = ""

        If String.IsNullOrEmpty(MatterSearchControl.msDefaultMaxResult) Then
            MatterSearchControl.msDefaultMaxResult = "100"
        End If
        txtMaxResult.Text = MatterSearchControl.msDefaultMaxResult

        ListMatters()

    End Sub

    ''' <summary>
    ''' Each text box is emptied and its And/Or combo returns to "And". Because gbLoaded is True
    ''' here, changes to the list combos can start searches before the caller's own ListMatters.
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

        Try
            Combo_AndOrHandlerList.SelectedIndex = 0
        Catch

        End Try
        ' The handler and department lists end with nothing selected, while the work type list
        ' returns to its first entry.
        Combo_AndOrHandlerList.SelectedIndex = -1 'Added to clear the handler lookup control.
        Combo_AndOrHandler.SelectedIndex = 0

        Combo_AndOrDept.SelectedIndex = 0
        Combo_AndOrDeptList.SelectedIndex = -1

        Combo_AndOrWorktypeList.SelectedIndex = 0
        Combo_AndOrWorkType.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The search button, Enter in the text boxes, and clicks on the scope radio buttons and field
    ''' checkboxes all rerun ListMatters with the current filters.
    ''' </summary>
    Private Sub btnSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        ListMatters()
    End Sub

    Private Sub txtSearch_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    ''' <summary>
    ''' Ensures oChoices holds at least one Selected choice, then closes with the highlighted
    ''' matter. If none was selected, every DefaultOption choice becomes Selected. If there is still
    ''' none, or the list is empty, or an exception occurs, oChoices is replaced by a single
    ''' default, selected "Ok" choice. Because the list can be replaced, callers must read oChoices
    ''' after the window closes.
    ''' </summary>
    Private Sub ProcessSelectedItem()

        If oChoices Is Nothing Then
            oChoices = New List(Of MatterSearchChoice)
        End If

        Try

            Dim oChoice As MatterSearchChoice
            Dim bExistsSelected As Boolean = False

            If oChoices.Count = 0 Then
                oChoices = New List(Of MatterSearchChoice)
                oChoice = New MatterSearchChoice
                oChoice.ButtonOption = "Ok"
                oChoice.DefaultOption = True
                oChoice.Selected = True
                oChoices.Add(oChoice)
            Else

                For Each oChoice In oChoices
                    If oChoice.Selected Then
                        bExistsSelected = True
                    End If
                Next

                If Not bExistsSelected Then

                    For Each oChoice In oChoices
                        If oChoice.DefaultOption Then
                            oChoice.Selected = True
                            bExistsSelected = True
                        End If
                    Next

                End If


                If Not bExistsSelected Then

                    oChoices = New List(Of MatterSearchChoice)
                    oChoice = New MatterSearchChoice
                    oChoice.ButtonOption = "Ok"
                    oChoice.DefaultOption = True
                    oChoice.Selected = True
                    oChoices.Add(oChoice)

                End If

            End If

        Catch ex As Exception
            oChoices = New List(Of MatterSearchChoice)
            Dim oChoice As MatterSearchChoice = New MatterSearchChoice
            oChoice.ButtonOption = "Ok"
            oChoice.DefaultOption = True
            oChoice.Selected = True
            oChoices.Add(oChoice)
        End Try

        Try
            ' TryCast gives Nothing when the highlighted row is not a MatterListEntry.
            SelectedItem = TryCast(lvMatters.SelectedItem, MatterListEntry)
        Catch ex As Exception
            SelectedItem = Nothing
            Return
        End Try


        ' With no matter highlighted, the window stays open and Cancelled stays True.
        If SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' In single-folder mode, more than one selectedfolders/folder node blocks closing and
        ' shows a message.
        If MustSelectOneDocFolder Then
            If moMultiSelectDocFolders.SelectNodes("selectedfolders/folder").Count > 1 Then
                MsgBox("Please select a Document Folder", vbExclamation, "Cannot proceed")
                Exit Sub
            End If
        End If

        ' Cancelled is cleared before Close, so Closing handlers and the caller both see an
        ' accepted result.
        Cancelled = False

        Me.Close()

    End Sub

    Private Sub txtMaxResult_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtMaxResult.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    ''' <summary>
    ''' Keeps the box numeric. Val reads the leading number, and Convert.ToInt32 rounds it to the
    ''' nearest integer, taking the even one at halves. So "12abc" becomes "12", "3.7" becomes "4"
    ''' and "abc" becomes "0". A value beyond the Int32 range throws and empties the box. Rewriting
    ''' Text re-enters this handler, which then finds the text unchanged and stops.
    ''' </summary>
    Private Sub txtMaxResult_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtMaxResult.TextChanged

        If Not txtMaxResult.Text = "" Then

            Dim sMaxTextNow As String = txtMaxResult.Text ' Catch Expected Max Result Text value, to use in "number vs text" test

            Try
                Dim nMaxNowInt As Int32 = System.Convert.ToInt32(Val(sMaxTextNow))
                Dim sMaxNowInt As String = nMaxNowInt.ToString
                If Not txtMaxResult.Text = sMaxNowInt Then
                    txtMaxResult.Text = sMaxNowInt
                    ' The caret moves to the end so typing continues after the rewritten digits.
                    txtMaxResult.SelectionStart = txtMaxResult.Text.Length
                End If
            Catch ex As Exception
                txtMaxResult.Text = ""
            End Try

        End If

    End Sub


    Private Sub RAD_CasesRecent_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RAD_CasesRecent.Click
        ListMatters()
    End Sub

    Private Sub RAD_CasesOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RAD_CasesOpen.Click
        ListMatters()
    End Sub

    Private Sub RAD_CasesClosed_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RAD_CasesClosed.Click
        ListMatters()
    End Sub

    Private Sub CBX_ClientName_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_ClientName.Click
        ListMatters()
    End Sub

    Private Sub CBX_CaseCode_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_CaseCode.Click
        ListMatters()
    End Sub

    Private Sub CBX_CaseDesc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_CaseDesc.Click
        ListMatters()
    End Sub

    Private Sub CBX_ClientAddress_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_ClientAddress.Click
        ListMatters()
    End Sub

    Private Sub CBX_ClientEmail_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_ClientEmail.Click
        ListMatters()
    End Sub

    Private Sub CBX_OldRef_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_OldRef.Click
        ListMatters()
    End Sub

    Private Sub CBX_User1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CBX_User1.Click
        ListMatters()
    End Sub


    ''' <summary>
    ''' Enter in any of the And/Or text boxes runs the search at once.
    ''' </summary>
    Private Sub txtAndOrCaseCode_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrCaseCode.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrCaseDesc_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrCaseDesc.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrClientAddress_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrClientAddress.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrClientName_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrClientName.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrOldRef_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrOldRef.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrUser1_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser1.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrUser2_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser2.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrUser3_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser3.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    Private Sub txtAndOrYourRef_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtAndOrYourRef.KeyUp

        If (e.Key = Key.Enter) Or (e.Key = Key.Return) Then

            ListMatters()

        End If

    End Sub

    ''' <summary>
    ''' The And/Or combos rerun the search only when their text box has a value, so switching And/Or
    ''' on an empty filter does nothing.
    ''' </summary>
    Private Sub Combo_AndOrCaseCode_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrCaseCode.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrCaseCode.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrCaseDesc_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrCaseDesc.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrCaseDesc.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrClientAddress_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrClientAddress.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrClientAddress.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrClientname_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrClientname.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrClientName.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrOldRef_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrOldRef.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrOldRef.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrUser1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser1.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrUser1.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrUser2_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser2.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrUser2.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrUser3_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser3.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrUser3.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    Private Sub Combo_AndOrYourRef_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrYourRef.SelectionChanged

        If gbLoaded = True Then
            If Not txtAndOrYourRef.Text = "" Then
                ListMatters()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the SearchString that IsMatch stores on each HandlerListItem.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_ClearSearch() Handles Combo_AndOrHandlerList.ClearSearch
        If Me.Combo_AndOrHandlerList.ItemsSource IsNot Nothing Then
            For Each o As HandlerListItem In Me.Combo_AndOrHandlerList.ItemsSource
                o.SearchString = ""
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passes the selected handler's Description back through the ByRef argument, or an empty
    ''' string when nothing is selected.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_GetDescription(ByRef sDescription As String) Handles Combo_AndOrHandlerList.GetDescription
        Dim oHLI As HandlerListItem
        Try
            oHLI = TryCast(Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
        Catch ex As Exception
            sDescription = ""
            Exit Sub
        End Try
        If oHLI Is Nothing Then
            sDescription = ""
        Else
            sDescription = oHLI.Description
        End If
    End Sub

    ''' <summary>
    ''' Matches case-insensitively under the current culture, trying Description, then Team, then
    ''' Code, and stores the search text on the item. Example: "prop" matches an item whose Team is
    ''' "Property" even when neither its description nor its code contains it. An empty search
    ''' matches every item and clears SearchString. Objects that are not HandlerListItems never
    ''' match.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_IsMatch(oObject As Object, sSearch As String, ByRef bIsMatch As Boolean) Handles Combo_AndOrHandlerList.IsMatch
        Dim oHLI As HandlerListItem = TryCast(oObject, HandlerListItem)
        If oHLI Is Nothing Then
            bIsMatch = False
            Exit Sub
        End If
        If String.IsNullOrEmpty(sSearch) Then
            oHLI.SearchString = ""
            bIsMatch = True
            Exit Sub
        End If
        oHLI.SearchString = sSearch
        bIsMatch = (oHLI.Description.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1)
        If bIsMatch = False Then
            bIsMatch = (oHLI.Team.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1)
        End If
        If bIsMatch = False Then
            bIsMatch = (oHLI.Code.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1)
        End If
    End Sub

    ''' <summary>
    ''' Searches when a handler with a non-blank code is picked.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_SelectForProcessing() Handles Combo_AndOrHandlerList.SelectForProcessing
        If gbLoaded = True Then
            Dim oHLI As HandlerListItem = CType(Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
            If Not oHLI Is Nothing Then
                If Not oHLI.Code.Trim = "" Then
                    ListMatters()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching And/Or for the handler searches only when a handler with a non-blank code is
    ''' selected.
    ''' </summary>
    Private Sub Combo_AndOrHandler_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrHandler.SelectionChanged

        If gbLoaded = True Then
            Dim oHLI As HandlerListItem = CType(Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
            If Not oHLI Is Nothing Then
                If Not oHLI.Code.Trim = "" Then
                    ListMatters()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching And/Or for department or work type searches only when that list's selection index
    ''' is above 0.
    ''' </summary>
    Private Sub Combo_AndOrDept_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrDept.SelectionChanged

        If gbLoaded = True Then

            If Combo_AndOrDeptList.SelectedIndex > 0 Then
                ListMatters()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Any change of department or work type selection searches, including a change to no
    ''' selection.
    ''' </summary>
    Private Sub Combo_AndOrDeptList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrDeptList.SelectionChanged

        If gbLoaded = True Then

            ListMatters()

        End If

    End Sub

    Private Sub Combo_AndOrWorkType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrWorkType.SelectionChanged

        If gbLoaded = True Then

            If Combo_AndOrWorktypeList.SelectedIndex > 0 Then
                ListMatters()
            End If

        End If

    End Sub

    Private Sub Combo_AndOrWorktypeList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrWorktypeList.SelectionChanged

        If gbLoaded = True Then
            ListMatters()
        End If

    End Sub

    ''' <summary>
    ''' Both cancel buttons, in the full dialog and in the compact bar, close with Cancelled set.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click, btnCancelFIS.Click

        Cancelled = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Switches from the compact found-in-subject bar to the full dialog. It restores size,
    ''' resizing and border, and hides the Accept, Change and compact Cancel buttons. It then clears
    ''' every filter, including the subject code, and searches again. cbAlwaysExpand is unticked
    ''' before its handlers are attached, so the registry value only changes when the user ticks it.
    ''' </summary>
    Private Sub btnChange_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnChange.Click

        btnAccept.Visibility = Windows.Visibility.Collapsed
        btnChange.Visibility = Windows.Visibility.Collapsed
        btnCancelFIS.Visibility = Windows.Visibility.Collapsed

        Window.GetWindow(Me).Height = 500
        Window.GetWindow(Me).MinHeight = 500

        gMatterSelection.Visibility = Windows.Visibility.Visible
        gSearch.Visibility = Windows.Visibility.Visible
        gButtons.Visibility = Windows.Visibility.Visible
        grdExtraOptions.Visibility = Windows.Visibility.Visible

        Window.GetWindow(Me).ResizeMode = Windows.ResizeMode.CanResizeWithGrip
        Window.GetWindow(Me).BorderBrush = Brushes.Transparent
        Window.GetWindow(Me).BorderThickness = New Thickness(0)


        SizeButton.Visibility = Windows.Visibility.Visible

        cbAlwaysExpand.Visibility = Windows.Visibility.Visible
        cbAlwaysExpand.IsChecked = False

        AddHandler cbAlwaysExpand.Checked, AddressOf cbAlwaysExpand_ChangeChecked
        AddHandler cbAlwaysExpand.Unchecked, AddressOf cbAlwaysExpand_ChangeChecked

        ClearAdvancedSearchControls()
        grdExtraOptions.Visibility = Windows.Visibility.Collapsed
        txtSearch.Text = ""

        If String.IsNullOrEmpty(MatterSearchControl.msDefaultMaxResult) Then
            MatterSearchControl.msDefaultMaxResult = "100"
        End If
        txtMaxResult.Text = MatterSearchControl.msDefaultMaxResult

        ListMatters()

    End Sub

    ''' <summary>
    ''' Applies settings that have to wait until load: the maximized state from the registry, the
    ''' visibility of the choices grid and minimise button, and the choice combo. The combo is
    ''' filled in oChoices order, so its indexes line up with the list that ChoiceMade indexes.
    ''' </summary>
    Private Sub DoAfterLoad()
        ' This key lives under the window's own RALRORIA subkey, not under the key from
        ' Globals.GetAdvancedMatterSearchRegistryKey that holds the other settings.
        Dim oReg As Microsoft.Win32.RegistryKey = GetRalroRiaRegistryKey()
        ' Only the exact value "yes" maximizes the window. A missing key or value leaves the
        ' normal state.
        If Not oReg Is Nothing AndAlso oReg.GetValue("AdvancedMatterSearch_maximized", "no") = "yes" Then
            WindowState = Windows.WindowState.Maximized
        End If
        If Not oReg Is Nothing Then oReg.Close()

        If Me.ShowMatterChoices = False Then
            grdMatterChoices.Visibility = Windows.Visibility.Hidden
        Else
            grdMatterChoices.Visibility = Windows.Visibility.Visible
        End If

        If Me.CanMinimise = True Then
            MinButton.Visibility = Windows.Visibility.Visible
        Else
            MinButton.Visibility = Windows.Visibility.Hidden
        End If


        cboChoice.Items.Clear()
        Try

            If Not Me.oChoices Is Nothing Then

                For Each oChoice As MatterSearchChoice In oChoices


                    cboChoice.Items.Add(oChoice)

                    ' When several choices are default, the last one's ButtonOption labels the
                    ' button.
                    If oChoice.DefaultOption Then
                        btnDefaultOption.Content = oChoice.ButtonOption
                    End If

                Next

                ' The choice controls start disabled unless a row is already selected. The combo
                ' is enabled only when there are two or more choices.
                If lvMatters.SelectedItems.Count = 0 Then
                    cboChoice.IsEnabled = False
                    btnDefaultOption.IsEnabled = False
                    recDisabledChoices.Visibility = Windows.Visibility.Visible
                Else
                    cboChoice.IsEnabled = cboChoice.Items.Count > 1
                    btnDefaultOption.IsEnabled = True
                    recDisabledChoices.Visibility = Windows.Visibility.Hidden
                End If


            Else
                btnDefaultOption.Visibility = Windows.Visibility.Hidden
                cboChoice.Visibility = Windows.Visibility.Hidden
            End If

        Catch ex As Exception
            btnDefaultOption.Visibility = Windows.Visibility.Hidden
            cboChoice.Visibility = Windows.Visibility.Hidden
        End Try

        ' A single choice is handled by the default button alone, so the combo is collapsed.
        If cboChoice.Items.Count < 2 Then
            cboChoice.Visibility = Windows.Visibility.Collapsed
        End If


    End Sub

    ''' <summary>
    ''' Used by both the default button and the compact bar's Accept. RequestAction is raised for
    ''' every DefaultOption choice that asks for it, while the window is still open and whether or
    ''' not a matter is selected. ProcessSelectedItem then tries to close.
    ''' </summary>
    Private Sub btnDefaultOption_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDefaultOption.Click, btnAccept.Click
        If Not oChoices Is Nothing Then
            For Each oChoice In oChoices
                If oChoice.DefaultOption Then
                    If oChoice.RequestAction Then
                        RaiseEvent RequestAction(oChoice.ButtonOption)
                    End If
                End If
            Next
        End If
        ProcessSelectedItem()
    End Sub


    ''' <summary>
    ''' cboChoice.SelectedIndex indexes oChoices directly, which relies on DoAfterLoad having added
    ''' the same choices in the same order.
    ''' </summary>
    Private Sub ChoiceMade(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim oChoice As MatterSearchChoice = oChoices.Item(cboChoice.SelectedIndex)

        oChoice.Selected = True
        If oChoice.RequestAction Then RaiseEvent RequestAction(oChoice.ButtonOption)
        ProcessSelectedItem()
    End Sub
    ''' <summary>
    ''' The clicked choice becomes both selected and default. Every choice that is not selected
    ''' loses its default flag, while earlier selected choices keep theirs. sender is read
    ''' late-bound.
    ''' </summary>
    Private Sub ChoiceMadeCheck(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim oChoice As MatterSearchChoice = sender.DataContext
        oChoice.Selected = True
        oChoice.DefaultOption = True
        If oChoice.RequestAction Then RaiseEvent RequestAction(oChoice.ButtonOption)
        For Each o As MatterSearchChoice In oChoices
            If o.Selected = False Then o.DefaultOption = False
        Next
        ProcessSelectedItem()
    End Sub
    ''' <summary>
    ''' Marks the choice behind the clicked element as selected, raises its action if it asks for
    ''' one, and processes the selection.
    ''' </summary>
    Private Sub ChoiceMadeButton(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim oChoice As MatterSearchChoice = sender.DataContext
        oChoice.Selected = True
        If oChoice.RequestAction Then RaiseEvent RequestAction(oChoice.ButtonOption)
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Toggles the advanced filter grid between collapsed and visible.
    ''' </summary>
    Private Sub btnExpand_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExpand.Click

        If grdExtraOptions.Visibility = Windows.Visibility.Collapsed Then
            grdExtraOptions.Visibility = Windows.Visibility.Visible
        Else
            grdExtraOptions.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' On every selection change, the folder area is collapsed, its selection cleared, and
    ''' DocFoldersSelected raised so listeners drop the previous matter's folders. With a matter
    ''' selected, the choice controls are enabled and dfControl is pointed at that matter's root
    ''' folder 0 and reloaded. The panel is shown only when UseDocFolders is True, and expanded only
    ''' when pinned.
    ''' </summary>
    Private Sub lvMatters_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvMatters.SelectionChanged

        ' Gives the matter list the remaining height and sizes the folder row to its content.
        gMatterSelection.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
        gMatterSelection.RowDefinitions(1).Height = GridLength.Auto

        gdfControl.Visibility = Windows.Visibility.Collapsed

        moMultiSelectDocFolders = Nothing
        Me.dfControl.Clear()
        RaiseEvent DocFoldersSelected()

        If lvMatters.SelectedItems.Count = 0 Then
            cboChoice.IsEnabled = False
            btnDefaultOption.IsEnabled = False
            recDisabledChoices.Visibility = Windows.Visibility.Visible
            Exit Sub
        Else
            cboChoice.IsEnabled = cboChoice.Items.Count > 1
            btnDefaultOption.IsEnabled = True
            recDisabledChoices.Visibility = Windows.Visibility.Hidden
        End If

        Dim oItem As MatterListEntry = Nothing
        Try
            oItem = TryCast(lvMatters.SelectedItem, MatterListEntry)
        Catch

        End Try

        If Not oItem Is Nothing Then
            If Me.mbUseDocFolders = True Then
                gdfControl.Visibility = Windows.Visibility.Visible

                If Me.mbPinDocFolders = True Then

                    gDocFoldersToggle.Visibility = Windows.Visibility.Collapsed

                    Me.dfControl.Visibility = Windows.Visibility.Visible

                    Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Visible
                    Me.gDocFolderTreeLabel.Visibility = Windows.Visibility.Visible
                    Me.gDocFolderTreePin.Visibility = Windows.Visibility.Visible

                    Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Visible
                    Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Collapsed
                End If

                ' Blocks until the dispatcher has run queued work down to Render priority, so the
                ' newly shown panel is laid out before the tree reloads.
                Dispatcher.Invoke(Sub() Globals.DummySub(), System.Windows.Threading.DispatcherPriority.Render)
            End If

            dfControl.FolderID = 0

            dfControl.KeyValue = oItem.Matter
            ' Lets the first hover over the toggle reload the tree again for this matter.
            Me.mbNewMatterForDocfolders = True
            dfControl.ReloadTreeview()

            RaiseEvent DocFoldersSelected()

        End If


    End Sub


    ''' <summary>
    ''' Opens the RALRORIA key below HKCU\Software and the vendor subkey with write access,
    ''' creating any missing level. Returns Nothing if any level cannot be opened or created.
    ''' </summary>
    Private Function GetRalroRiaRegistryKey() As Microsoft.Win32.RegistryKey
        ' Each level is opened read-write and created when missing. Each intermediate key is
        ' closed once the next level is open. The caller must close the returned key, as
        ' DoAfterLoad does.
        Dim oSoftware As Microsoft.Win32.RegistryKey = Nothing
        Try
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oSoftware Is Nothing Then
            Try
                oSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception

                Return Nothing
            End Try
        End If

        If oSoftware Is Nothing Then
            Return Nothing
        Else
            Dim cms As Microsoft.Win32.RegistryKey = Nothing
            Try
                cms = oSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception

            End Try
            If cms Is Nothing Then
                Try
                    cms = oSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception

                    Return Nothing

                End Try

            End If
            oSoftware.Close()
            If cms Is Nothing Then
                Return Nothing
            Else
                Dim oReg As Microsoft.Win32.RegistryKey = Nothing
                Try
                    oReg = cms.OpenSubKey("RALRORIA", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception

                End Try
                If oReg Is Nothing Then
                    Try
                        oReg = cms.CreateSubKey("RALRORIA", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception


                        Return Nothing
                    End Try
                End If
                cms.Close()
                If oReg Is Nothing Then
                    Return Nothing
                Else
                    Return oReg
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The window's close button marks the result cancelled and closes.
    ''' </summary>
    Private Sub xTheButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xTheButton.Click
        KillMyTimers(True)
        Try
            Cancelled = True
        Catch ex As Exception

        End Try

        Try
            HandleCancel()
        Catch ex As Exception

        End Try

        Me.Close()
    End Sub

    ''' <summary>
    ''' Each call stops the previous timer and starts a new 100 ms one. A burst of filter changes
    ''' inside that time therefore leads to a single ListMatters, run from the last timer's Tick.
    ''' </summary>
    Private Sub gHCode_DoFilter(ByVal sFilter As String) Handles gHCode.DoFilter
        If mdtDelayedListMatters IsNot Nothing Then
            mdtDelayedListMatters.Stop()
            mdtDelayedListMatters = Nothing
        End If
        mdtDelayedListMatters = New System.Windows.Forms.Timer
        mdtDelayedListMatters.Interval = 100
        mdtDelayedListMatters.Start()
    End Sub

    Private Sub gHCode_HideFilterPopup() Handles gHCode.HideFilterPopup
        Me.ghCodePopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Reports the popup's state through the ByRef flag.
    ''' </summary>
    Private Sub gHCode_IsFilterPopupVisible(ByRef bVisible As Boolean) Handles gHCode.IsFilterPopupVisible
        If Me.ghCodePopup.IsOpen Then
            bVisible = True
        Else
            bVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the popup with the caret after any existing filter text, so typing appends to it.
    ''' </summary>
    Private Sub gHCode_ShowFilterPopup() Handles gHCode.ShowFilterPopup
        Me.ghCodePopup.IsOpen = True
        Me.gHCodeFilter.SelectionStart = Me.gHCodeFilter.Text.Length
        Me.gHCodeFilter.SelectionLength = 0
        Me.gHCodeFilter.Focus()
    End Sub

    ''' <summary>
    ''' Tab, Enter/Return and Escape only close the popup; the typed filter text stays in place.
    ''' </summary>
    Private Sub gHCodeFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles gHCodeFilter.KeyUp
        If e.Key = Key.Tab Then
            ghCodePopup.IsOpen = False
        ElseIf e.Key = Key.Return Then
            ghCodePopup.IsOpen = False
        ElseIf e.Key = Key.Enter Then
            ghCodePopup.IsOpen = False
        ElseIf e.Key = Key.Escape Then
            ghCodePopup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the popup text into the case code filter and the grid's Filter, and keeps the case
    ''' code checkbox ticked while that text is non-empty.
    ''' </summary>
    Private Sub gHCodeFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles gHCodeFilter.TextChanged
        If Me.gHCodeFilter.Text <> "" Then
            CBX_CaseCode.IsChecked = True
        Else
            CBX_CaseCode.IsChecked = False
        End If
        Me.txtAndOrCaseCode.Text = Me.gHCodeFilter.Text
        Me.gHCode.Filter = Me.gHCodeFilter.Text
    End Sub

    ''' <summary>
    ''' Stops and releases the timer before searching, so each debounce fires only once.
    ''' </summary>
    Private Sub mdtDelayedListMatters_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mdtDelayedListMatters.Tick
        If mdtDelayedListMatters IsNot Nothing Then
            mdtDelayedListMatters.Stop()
            mdtDelayedListMatters = Nothing
        End If
        ListMatters()
    End Sub

    Private Function ParseAndOrCaseCode(ByVal sOriginal As String) As String
        Dim sTempStart As String
        Dim sTempEnd As String
        If sOriginal.IndexOf("/") > -1 Then
            sTempStart = sOriginal.Substring(0, sOriginal.IndexOf("/"))
            sTempEnd = sOriginal.Substring(sOriginal.IndexOf("/") + 1)
            If sTempStart <> "" Then
                sTempStart = "%" & sTempStart
            End If
            sTempStart = sTempStart & "%"

            If sTempEnd <> "" Then
                sTempEnd = "%" & sTempEnd
            End If
            sTempEnd = sTempEnd & "%"

            sOriginal = sTempStart & "/" & sTempEnd
        End If

        Return sOriginal
    End Function

    ''' <summary>
    ''' Sorting reruns the search.
    ''' </summary>
    Private Sub gHCode_Sort() Handles gHCode.Sort
        ListMatters()
    End Sub

    ''' <summary>
    ''' Releases the one-shot timer before processing, so it cannot tick again while the window
    ''' closes.
    ''' </summary>
    Private Sub moMatterDoubleclicked_Tick(sender As Object, e As EventArgs) Handles moMatterDoubleclicked.Tick


        If moMatterDoubleclicked IsNot Nothing Then
            moMatterDoubleclicked.Stop()
            moMatterDoubleclicked.Enabled = False
            moMatterDoubleclicked = Nothing
        End If


        ProcessSelectedItem()
    End Sub

    Private Sub RAD_CasesRecent_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RAD_CasesRecent.Unchecked

    End Sub

    ''' <summary>
    ''' Storing and fetching folder icons is passed straight to Globals.
    ''' </summary>
    Private Sub dfControl_GetFolderIcon(nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        Globals.GetFolderIcon(nID, oImg)
    End Sub

    Private Sub dfControl_StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer) Handles dfControl.StoreFolderIcon
        Globals.StoreFolderIcon(oImg, NewId)
    End Sub

    ''' <summary>
    ''' Fills the ByRef oDS with the folder tree for dfControl.KeyValue, the matter set on
    ''' selection, rather than sKey. On an unusable or closed connection it returns before touching
    ''' oDS. After that, oDS becomes Nothing if the procedure throws or its first table has no rows,
    ''' so a returned dataset has at least one row. The connection is closed and disposed on every
    ''' path.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView

        Dim oMatter As New OleDbParameter("@matter", OleDbType.VarChar)
        oMatter.Value = dfControl.KeyValue
        Dim oParams() As OleDbParameter = {oMatter}

        Dim oData As EvlavelData.KHData = New EvlavelData.KHData
        Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)
        If Not oData.UsableConnection Then
            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
            Return
        End If
        If Not oData.ConnectionIsOpen Then
            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
            Return
        End If

        oDS = Nothing
        If Not oData Is Nothing Then
            Try
                oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetMatterDocFolderTree]", oParams)
            Catch

            End Try
            If oDS Is Nothing Then
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
                Return

            End If
            If oDS.Tables Is Nothing Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
                Return
            End If
            If oDS.Tables.Count = 0 Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
                Return

            End If
            If oDS.Tables(0).Rows Is Nothing Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
                Return
            End If
            If oDS.Tables(0).Rows.Count = 0 Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
                Return
            End If
            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Both folder events copy the control's current selection XML and raise DocFoldersSelected.
    ''' </summary>
    Private Sub dfControl_MultiSelectChanged() Handles dfControl.MultiSelectChanged
        moMultiSelectDocFolders = dfControl.MultiSelect
        RaiseEvent DocFoldersSelected()
    End Sub

    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String) Handles dfControl.SelectedFolderChanged
        moMultiSelectDocFolders = dfControl.MultiSelect
        RaiseEvent DocFoldersSelected()
    End Sub

    ''' <summary>
    ''' Hovering over the collapsed toggle shows the tree. The first hover after a matter change
    ''' reloads it, after a render pass so the control is already visible.
    ''' </summary>
    Private Sub gDocFoldersToggle_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles gDocFoldersToggle.MouseEnter

        gDocFoldersToggle.Visibility = Windows.Visibility.Collapsed

        Me.dfControl.Visibility = Windows.Visibility.Visible

        Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Visible
        Me.gDocFolderTreeLabel.Visibility = Windows.Visibility.Visible
        Me.gDocFolderTreePin.Visibility = Windows.Visibility.Visible

        Dispatcher.Invoke(Sub() Globals.DummySub(), System.Windows.Threading.DispatcherPriority.Render)

        If mbNewMatterForDocfolders Then dfControl.ReloadTreeview()
        mbNewMatterForDocfolders = False


    End Sub

    ''' <summary>
    ''' Hides the tree again when the pointer leaves, but only while unpinned, which is when the
    ''' pin-set icon is showing.
    ''' </summary>
    Private Sub gdfControl_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles gdfControl.MouseLeave

        If Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Visible Then

            Me.dfControl.Visibility = Windows.Visibility.Collapsed
            Me.gDocFolderTreePin.Visibility = Windows.Visibility.Collapsed
            Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Collapsed
            Me.gDocFolderTreeLabel.Visibility = Windows.Visibility.Collapsed
            gDocFoldersToggle.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Pins the tree: swaps the icons, stores PinDocFolders as "True", and makes later matter
    ''' selections show the tree expanded.
    ''' </summary>
    Private Sub iDocFolderTreePinSet_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles iDocFolderTreePinSet.MouseLeftButtonUp
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Collapsed

        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing Then
            oReg.SetValue("PinDocFolders", "True")
            oReg.Close()
        End If

        Me.mbPinDocFolders = True

    End Sub

    ''' <summary>
    ''' Unpins the tree: swaps the icons back and stores "False". The tree then collapses on mouse
    ''' leave and hides behind the toggle on the next matter selection.
    ''' </summary>
    Private Sub iDocFolderTreeUnPin_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles iDocFolderTreeUnPin.MouseLeftButtonUp
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Collapsed

        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If Not oReg Is Nothing Then
            oReg.SetValue("PinDocFolders", "False")
            oReg.Close()
        End If

        Me.mbPinDocFolders = False
    End Sub


#Region "CustomSkinText"
    ''' <summary>
    ''' Read-only captions composed from the configurable labels in Globals, so the text changes
    ''' with the configured terms.
    ''' </summary>
    Public ReadOnly Property MatterLabel As String
        Get
            Return Globals.MatterLabel

        End Get
    End Property
    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel

        End Get
    End Property
    Public ReadOnly Property ClientNameLabel As String
        Get
            Return Globals.ClientLabel & " Name"

        End Get
    End Property
    Public ReadOnly Property ClientAddressLabel As String
        Get
            Return Globals.ClientLabel & " Address"

        End Get
    End Property
    Public ReadOnly Property ClientEmailLabel As String
        Get
            Return Globals.ClientLabel & " Email"

        End Get
    End Property
    ''' <summary>
    ''' The tooltip texts include the configured matter label where they name it.
    ''' </summary>
    Public ReadOnly Property AlwaysExpandTooltip As String
        Get
            Return "Always show the advanced " & Globals.MatterLabel & " search options immediately when a " & Globals.MatterLabel & " code was found in the Subject"

        End Get
    End Property
    Public ReadOnly Property AcceptTooltip As String
        Get
            Return "Assign this e-mail to the matter that was found in the Subject Line." & vbCrLf & vbCrLf & "Click ""Change""; to pick a different " & Globals.MatterLabel & vbCrLf & "or to change how you Save the email."

        End Get
    End Property
    Public ReadOnly Property ChangeTooltip As String
        Get
            Return "Expands this dialog to show the " & Globals.MatterLabel & " list," & vbCrLf & "and/or lets you choose whether to ""Save"" or ""save with options"""

        End Get
    End Property


#End Region

End Class
