' A window that lets the user pick a matter from a searchable list and choose a document class,
' work type and action for a named document. The caller reads the choices back through the public
' properties, and Cancelled is False only when all of them were captured. The constructor makes
' sure a stored procedure exists, fills the class and work-type combos and the user prompt labels,
' remembers which entries to preselect, and lists matters. The first Activated event applies those
' presets, loads the actions for the selected work type and preselects one action, with
' mbInitialising keeping the two steps in that order. The remaining handlers give the borderless
' window its drag, minimise, maximise and close behaviour.
Imports System.Resources
Imports System.Reflection
Imports EvlavelData
Imports System.Windows.Input
Imports System.Windows.Controls

Partial Public Class MatterSearchForCaseDocuments
    ''' <summary>
    ''' Holds the Ticks of the last left press on FormHeader. It is the baseline
    ''' for the double-click test.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by FormHeader_MouseDown when two left presses land within 2,000,000 ticks.
    ''' FormHeader_MouseUp reads it to toggle between maximised and normal.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    Private oConn As EvlavelData.KHData
    ''' <summary>
    ''' True from construction until the first Activated run finishes. While it is True,
    ''' Combo_WorkTypes_SelectionChanged does not reload actions, and Activated does its setup only
    ''' once.
    ''' </summary>
    Private mbInitialising As Boolean
    ''' <summary>
    ''' Combo indexes of the entries to preselect once the window is shown. Each is -1 when there is
    ''' no such entry or after it has been applied.
    ''' </summary>
    Private mnPresetGen As Integer
    Private mnPresetWKT As Integer
    Private mnPresetADMKD As Integer
    Private msHandler As String
    Private msHandlerTeam As String
    ''' <summary>
    ''' Starts True and is set False only at the end of ProcessSelectedItem, so any other way of
    ''' closing reports a cancel.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property DocumentName() As String
    Public Property DocumentClass() As String
    Public Property DocumentWorkType() As String
    Public Property DocumentAction() As String
    ''' <summary>
    ''' The matter chosen in lvMatters. ProcessSelectedItem resets it to Nothing when any other
    ''' required choice is missing.
    ''' </summary>
    Public Property SelectedItem() As MatterListEntry

    Public Sub New(ByVal poConn As EvlavelData.KHData, ByVal sHandler As String, ByVal sTeam As String, ByVal sDocumentName As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Dim bOK As Boolean
        Dim oRM As ResourceManager
        Dim oCD As CodeDesc

        msHandler = sHandler
        msHandlerTeam = sTeam

        txtDocName.Text = sDocumentName

        mbInitialising = True
        ' Defaults to cancelled, so the caller sees a cancel unless a complete selection is
        ' confirmed.
        Cancelled = True
        Me.SelectedItem = Nothing

        ' Ensure the requisite SQL definition exists
        oRM = New ResourceManager("RalroRia.SQL", Assembly.GetExecutingAssembly())
        Me.oConn = poConn

        ' The CheckProc template has %01 and %02 placeholders and returns a TOTAL column. When
        ' TOTAL is "0", the CheckExistenceGetTAList2 script is run. If the check query itself
        ' fails, nothing is created.
        Dim sCheck As String = oRM.GetString("CheckProc")
        sCheck = sCheck.Replace("%01", "ky_WDGetTAList2")
        sCheck = sCheck.Replace("%02", "TF")
        If Me.oConn.GetSQLTable(sCheck) Then
            If Me.oConn.RowItemString("TOTAL") = "0" Then
                'Add the SQL proc if it doesn't exist
                sCheck = oRM.GetString("CheckExistenceGetTAList2")
                Me.oConn.RunSQLCommand(sCheck)
            End If
        End If

        ' The double-click baseline starts at construction time, so only presses after this moment
        ' are compared against it.
        Me.mnLastHeaderLeftButtonDown = Now.Ticks

        Me.mnPresetGen = -1
        ' Rows are read with ReadFirst and then ReadNext until one returns False. If several rows
        ' have code "GEN", the index of the last one is kept.
        If oConn.GetSQLTable(oRM.GetString("DocumentClasses")) = True Then
            bOK = oConn.ReadFirst()
            Do While bOK = True
                oCD = New CodeDesc
                oCD.Code = oConn.RowItemString("ClassCode")
                oCD.Description = oConn.RowItemString("ClassDescription")
                Me.Combo_DocumentClasses.Items.Add(oCD)
                If oCD.Code = "GEN" Then
                    ' Count - 1 is the index of the item just added; for example, the third item
                    ' added gives index 2.
                    mnPresetGen = Me.Combo_DocumentClasses.Items.Count - 1
                End If
                bOK = oConn.ReadNext()
            Loop
        End If

        Me.mnPresetWKT = -1
        If oConn.GetSQLTable(oRM.GetString("WorkTypes")) = True Then
            bOK = oConn.ReadFirst()
            Do While bOK = True
                oCD = New CodeDesc
                oCD.Code = oConn.RowItemString("WKCODE")
                oCD.Description = oConn.RowItemString("WKDESC")
                Me.Combo_WorkTypes.Items.Add(oCD)
                If oCD.Code = "SYS" Then
                    mnPresetWKT = Me.Combo_WorkTypes.Items.Count - 1
                End If
                bOK = oConn.ReadNext()
            Loop
        End If

        ' Only the current row of the prompt query is used. Colons are stripped, so "Ref:" shows
        ' as "Ref". An empty prompt leaves the label's designer text unchanged.
        If (oConn.GetSQLTable(oRM.GetString("UserPrompts")) = True) Then
            Dim sUserPrompt As String
            sUserPrompt = oConn.RowItemString("UserPrompt1").Replace(":", "")
            If Not String.IsNullOrEmpty(sUserPrompt) Then
                If Not sUserPrompt = "" Then
                    lblUserPrompt1.Content = sUserPrompt
                End If
            End If
            sUserPrompt = oConn.RowItemString("UserPrompt2").Replace(":", "")
            If Not String.IsNullOrEmpty(sUserPrompt) Then
                If Not sUserPrompt = "" Then
                    lblUserPrompt2.Content = sUserPrompt
                End If
            End If
            sUserPrompt = oConn.RowItemString("UserPrompt3").Replace(":", "")
            If Not String.IsNullOrEmpty(sUserPrompt) Then
                If Not sUserPrompt = "" Then
                    lblUserPrompt3.Content = sUserPrompt
                End If
            End If
        End If

        ' The first listing runs with the search box as the designer left it.
        ListMatters()
    End Sub


    ''' <summary>
    ''' Clears the list and fills it from the RecentMatterSearch template, with the handler and
    ''' search text in its {pHandler} and {pSearch} placeholders. Single quotes are doubled, so
    ''' O'Brien goes into the SQL literal as O''Brien. If the query fails, the list stays empty.
    ''' </summary>
    Private Sub ListMatters()
        Dim bOK As Boolean
        Dim oML As MatterListEntry
        Dim sSearchTerm As String = ""
        Dim oRM As ResourceManager
        Dim sSQL As String

        Try
            ' If reading the text box throws, the search term stays "".
            sSearchTerm = Me.txtSearch.Text
        Catch ex As Exception

        End Try

        oRM = New ResourceManager("RalroRia.SQL", Assembly.GetExecutingAssembly())
        Me.lvMatters.Items.Clear()

        sSQL = oRM.GetString("RecentMatterSearch").Replace("{pHandler}", Me.msHandler.Replace("'", "''")).Replace("{pSearch}", sSearchTerm.Replace("'", "''"))

        If Me.oConn.GetSQLTable(sSQL) = True Then
            bOK = Me.oConn.ReadFirst()
            Do While bOK = True
                ' Each result row becomes a new MatterListEntry shown as one list item.
                oML = New MatterListEntry
                oML.Description = Me.oConn.RowItemString("MatterDescription")
                oML.Address = Me.oConn.RowItemString("ClientAddress")
                oML.ClientCode = Me.oConn.RowItemString("ClientCode")
                oML.Dept = Me.oConn.RowItemString("DepartmentCode")
                oML.DeptDescription = Me.oConn.RowItemString("Department")
                oML.FE = Me.oConn.RowItemString("FeeEarnerCode")
                oML.FEDescription = Me.oConn.RowItemString("FeeEarner")
                oML.Matter = Me.oConn.RowItemString("MatterCode")
                oML.Name = Me.oConn.RowItemString("ClientName")
                oML.OldRef = Me.oConn.RowItemString("OldRef")
                oML.Team = Me.oConn.RowItemString("FeeEarnerTeam")
                oML.TeamDescription = Me.oConn.RowItemString("TeamName")
                oML.User1 = Me.oConn.RowItemString("User1")
                oML.User2 = Me.oConn.RowItemString("User2")
                oML.User3 = Me.oConn.RowItemString("User3")
                Me.lvMatters.Items.Add(oML)
                bOK = Me.oConn.ReadNext()
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Tells a drag from a double press on the header. A single press starts DragMove. A second
    ''' press within 2,000,000 ticks (0.2 seconds, at 100 ns per tick) only sets the flag that
    ''' MouseUp acts on.
    ''' </summary>
    Private Sub FormHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim bDoubleClick As Boolean
        Dim nNow As Long
        ' Cleared on every press, so MouseUp toggles the window only right after a detected double
        ' press.
        Me.gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            nNow = Now.Ticks
            ' If the clock has gone back past the stored time, the baseline is reset and the press
            ' neither drags nor toggles.
            If nNow < Me.mnLastHeaderLeftButtonDown Then
                Me.mnLastHeaderLeftButtonDown = nNow
            Else
                ' For example, presses at ticks 10,000,000 and 11,500,000 differ by 1,500,000,
                ' which counts as a double press. Presses at 10,000,000 and 12,500,000 start a
                ' drag.
                If nNow - Me.mnLastHeaderLeftButtonDown < 2000000 Then
                    bDoubleClick = True
                End If
                ' The baseline is updated before DragMove, because DragMove does not return until
                ' the button is released.
                Me.mnLastHeaderLeftButtonDown = nNow
                If Not bDoubleClick Then
                    Me.DragMove()
                Else
                    Me.gbHeaderDoubleClicked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing with the title-bar X always reports a cancel.
    ''' </summary>
    Private Sub XButton_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles XButton.MouseLeftButtonUp
        Me.Cancelled = True
        Me.Close()
    End Sub

    Private Sub MinButton_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MinButton.MouseLeftButtonUp
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    ''' <summary>
    ''' Max and Restore buttons swap visibility so that only the one matching the new window state
    ''' is shown.
    ''' </summary>
    Private Sub MaxButton_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MaxButton.MouseLeftButtonUp
        MaxButton.Visibility = Windows.Visibility.Hidden
        RestoreButton.Visibility = Windows.Visibility.Visible
        Me.WindowState = Windows.WindowState.Maximized
    End Sub

    Private Sub RestoreButton_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles RestoreButton.MouseLeftButtonUp
        RestoreButton.Visibility = Windows.Visibility.Hidden
        MaxButton.Visibility = Windows.Visibility.Visible
        Me.WindowState = Windows.WindowState.Normal
    End Sub

    ''' <summary>
    ''' The header corners only drag the window; they do no double-click detection.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub FormTopRight_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopRight.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub


    Private Sub FormHeader_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseLeftButtonUp
    End Sub

    ''' <summary>
    ''' Toggles maximised and normal after a double press. The flag is not cleared here; the next
    ''' MouseDown clears it.
    ''' </summary>
    Private Sub FormHeader_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        If (Me.gbHeaderDoubleClicked = True) Then
            If Me.WindowState = Windows.WindowState.Maximized Then
                Me.MaxButton.Visibility = Windows.Visibility.Visible
                Me.RestoreButton.Visibility = Windows.Visibility.Hidden
                Me.WindowState = Windows.WindowState.Normal

            Else
                Me.MaxButton.Visibility = Windows.Visibility.Hidden
                Me.RestoreButton.Visibility = Windows.Visibility.Visible
                Me.WindowState = Windows.WindowState.Maximized
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a matter does the same as OK.
    ''' </summary>
    Private Sub lvMatters_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        ProcessSelectedItem()
    End Sub

    Private Sub lvMatters_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvMatters.SelectionChanged

    End Sub

    '****************************************************************************************************************************************************************

    Private Sub MatterSearchForCaseDocuments_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Does its work only on the first activation, while mbInitialising is still True.
        Dim nIndex As Integer
        Dim oAction As WTAction

        If Not Me.mbInitialising Then
            Exit Sub
        End If

        ' DoEvents runs the Windows Forms message pump so the window is drawn before the slower
        ' loading below.
        System.Windows.Forms.Application.DoEvents() '' Forces a drawing of the form before we move to do any other processing

        ' Setting SelectedIndex here fires the combo SelectionChanged handlers. Because
        ' mbInitialising is still True, the work-type handler skips ListActions, which is called
        ' once explicitly below.
        If mnPresetGen >= 0 Then
            Combo_DocumentClasses.SelectedIndex = mnPresetGen
            mnPresetGen = -1
        End If

        If Me.mnPresetWKT >= 0 Then
            Me.Combo_WorkTypes.SelectedIndex = mnPresetWKT
            Me.mnPresetWKT = -1
        End If

        ' Need to continue processing the Actions after the screen is up so that the user can see the screen
        ' and get the feedback that we are displaying what was requested.
        ListActions() '' Must call after the WorkType

        ' Set the ADMKD Action as the selected Action
        Me.mnPresetADMKD = -1

        ' Picks the first loaded action whose code is "ADMKD". If none matches, the action combo
        ' stays unselected.
        For nIndex = 0 To Me.Combo_Actions.Items.Count - 1
            oAction = Nothing
            oAction = TryCast(Me.Combo_Actions.Items(nIndex), WTAction)
            If Not oAction Is Nothing Then
                If oAction.ActionCode = "ADMKD" Then
                    Me.mnPresetADMKD = nIndex
                    Exit For
                End If
            End If
        Next

        If Me.mnPresetADMKD >= 0 Then
            System.Windows.Forms.Application.DoEvents() '' Forces a drawing of the form before we move to do any other processing
            Me.Combo_Actions.SelectedIndex = Me.mnPresetADMKD
            Me.mnPresetADMKD = -1
        End If

        ' From now on, changing the work type reloads the actions.
        Me.mbInitialising = False
    End Sub


    ''' <summary>
    ''' Replaces the action list with the actions for the selected work type, using the {WorkType}
    ''' placeholder of the ActionsForWorkType template with single quotes doubled.
    ''' </summary>
    Private Sub ListActions()
        Dim bOK As Boolean
        Dim oRM As New ResourceManager("RalroRia.SQL", Assembly.GetExecutingAssembly())
        Dim oCD As CodeDesc
        Dim sSQL As String

        Me.Combo_Actions.Items.Clear()
        oCD = New CodeDesc

        Try
            oCD = Nothing
            ' If no work type is selected, TryCast gives Nothing and reading Code throws. The
            ' catch then leaves Combo_Actions empty.
            oCD = TryCast(Me.Combo_WorkTypes.SelectedItem, CodeDesc)
            ' Must be called AFTER List WorkType and 'ListMatters'
            sSQL = oRM.GetString("ActionsForWorkType")
            sSQL = sSQL.Replace("{WorkType}", oCD.Code.Replace("'", "''"))
        Catch ex As Exception
            ' If it errors, no work type is selected.
            Exit Sub
        End Try

        If Me.oConn.GetSQLTable(sSQL) Then
            bOK = Me.oConn.ReadFirst
            Do While bOK = True
                ' Each row becomes a WTAction, and the action list shows these objects directly.
                Dim oATN As New WTAction
                oATN.ActionCode = Me.oConn.RowItemString("ActionCode")
                oATN.DESC = Me.oConn.RowItemString("DESC")
                oATN.ActionCategory = Me.oConn.RowItemString("ActionCategory")
                oATN.Status = Me.oConn.RowItemString("Status")
                oATN.Priority = Me.oConn.RowItemString("Priority")
                oATN.Publisher = Me.oConn.RowItemString("Publisher")
                oATN.Highlighted = Me.oConn.RowItemString("Highlighted")
                oATN.Billable = Me.oConn.RowItemString("Billable")
                Me.Combo_Actions.Items.Add(oATN)
                bOK = Me.oConn.ReadNext()
            Loop
        End If

    End Sub

    ''' <summary>
    ''' A user change of work type clears the action list and reloads it, so any earlier action
    ''' choice is lost.
    ''' </summary>
    Private Sub Combo_WorkTypes_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_WorkTypes.SelectionChanged
        If Not Me.mbInitialising Then
            ListActions()
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the header label toggles the window state the same way as a double press on
    ''' FormHeader.
    ''' </summary>
    Private Sub lblHeader_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.MaxButton.Visibility = Windows.Visibility.Visible
            Me.RestoreButton.Visibility = Windows.Visibility.Hidden
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.MaxButton.Visibility = Windows.Visibility.Hidden
            Me.RestoreButton.Visibility = Windows.Visibility.Visible
            Me.WindowState = Windows.WindowState.Maximized
        End If
    End Sub

    Private Sub lblHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub


    ''' <summary>
    ''' Clears the search box and lists matters again with an empty search term.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        Me.txtSearch.Text = ""
        ListMatters()
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        ListMatters()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Pressing Enter in the search box runs the search.
    ''' </summary>
    Private Sub txtSearch_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Accepts only when a matter is selected, the document name is not blank, and all three combos
    ''' hold a selection. On any failure the window stays open with Cancelled unchanged. Properties
    ''' already assigned before the failing step keep their new values.
    ''' </summary>
    Private Sub ProcessSelectedItem()
        Dim oDocumentClass As CodeDesc
        Dim oWorkType As CodeDesc
        Dim oAction As WTAction

        Try
            Me.SelectedItem = TryCast(Me.lvMatters.SelectedItem, MatterListEntry)
        Catch ex As Exception
            Me.SelectedItem = Nothing
            Exit Sub
        End Try

        If Me.SelectedItem Is Nothing Then
        Else
            ' A name of only spaces trims to "" and is rejected.
            If Me.txtDocName.Text.Trim = "" Then
                Me.SelectedItem = Nothing
            Else
                Me.DocumentName = Me.txtDocName.Text.Trim

                Try
                    oDocumentClass = Nothing
                    ' When nothing is selected, TryCast gives Nothing and reading Code throws. The
                    ' catch treats that as an incomplete selection.
                    oDocumentClass = TryCast(Me.Combo_DocumentClasses.SelectedItem, CodeDesc)
                    Me.DocumentClass = oDocumentClass.Code
                Catch ex As Exception
                    Me.SelectedItem = Nothing
                    Exit Sub
                End Try

                Try
                    oWorkType = Nothing
                    oWorkType = TryCast(Me.Combo_WorkTypes.SelectedItem, CodeDesc)
                    Me.DocumentWorkType = oWorkType.Code
                Catch ex As Exception
                    Me.SelectedItem = Nothing
                    Exit Sub
                End Try

                Try
                    oAction = Nothing
                    oAction = TryCast(Me.Combo_Actions.SelectedItem, WTAction)
                    Me.DocumentAction = oAction.ActionCode
                Catch ex As Exception
                    Me.SelectedItem = Nothing
                    Exit Sub
                End Try

                ' This is the only place Cancelled becomes False, once all four values are set.
                Me.Cancelled = False
                Me.Close()
            End If
        End If
    End Sub

End Class
