' Handles the matter search control's data and input work: saving and loading each handler's
' matter grid column layout, turning filter typing into a delayed list refresh, scheduling list
' loads on timers, filling the and/or drop-down lists from cached tables, matching handler search
' text, and supplying the folder tree data set. Every database call follows one pattern: create a
' KHData, bind it to the current handler, release it and leave if the connection is unusable or
' not open, make one call with errors swallowed, then close and dispose.
' GetMattersViewControlSettings reads with the same handler, control name and owner keys that
' ProcessColumnsChanged writes with, so a saved layout can be read back. Each timer is replaced by
' a new one rather than reset, and its Tick handler clears the field before doing the work.
Imports EvlavelData
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml


Partial Public Class MatterSearchControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Returns the first row's ControlSettings value for the current handler. It returns an empty
    ''' string when no handler is known, the connection fails, the procedure throws, or no such
    ''' column or row comes back. Every exit passes through ExitRoutine, so the data set and the
    ''' data object are released in one place.
    ''' </summary>
    Private Function GetMattersViewControlSettings() As String
        Dim oData As khData = Nothing
        Dim sSettings As String = String.Empty
        Dim oDS As DataSet = Nothing

        'MP5309 If Current Handler has not been spied on, at the startup of
        'Matter Search, default to Logged-On Handler
        If String.IsNullOrEmpty(msCurrentHandler) Then
            If Not String.IsNullOrEmpty(Globals.LoggedOnHandlerCode) Then
                msCurrentHandler = Globals.LoggedOnHandlerCode
            End If
        End If


        ' With no handler code from either source, nothing is queried and the empty string is
        ' returned.
        If Not String.IsNullOrEmpty(msCurrentHandler) Then

            ' The parameters are positional. Their order and the 'gMatterList' and
            ' 'AdvancedMatterSearch' keys must stay the same as in ProcessColumnsChanged, or a
            ' saved layout will not be found.
            Dim oPars() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@handler", System.Data.OleDb.OleDbType.VarChar), New System.Data.OleDb.OleDbParameter("@controlname", System.Data.OleDb.OleDbType.VarChar), New System.Data.OleDb.OleDbParameter("@ownername", System.Data.OleDb.OleDbType.VarChar)}
            oPars(0).Value = msCurrentHandler
            oPars(1).Value = "gMatterList"
            oPars(2).Value = "AdvancedMatterSearch"

            oData = New EvlavelData.KHData
            'MP5309
            SetCurrentHandler(oData, msCurrentHandler)

            'Connection string usable?
            If Not oData.UsableConnection() Then
                Try
                    oData.CloseConnection()
                Catch
                End Try

                Try
                    oData.Dispose()
                Catch
                End Try

                ' Clearing oData stops ExitRoutine from closing and disposing it a second time.
                oData = Nothing

                GoTo ExitRoutine
            End If

            ' A connection string can be usable and still fail to open; that case is released in
            ' the same way.
            If Not oData.ConnectionIsOpen() Then
                Try
                    oData.CloseConnection()
                Catch
                End Try

                Try
                    oData.Dispose()
                Catch
                End Try

                oData = Nothing

                GoTo ExitRoutine
            End If

            Try
                ' If this throws, oDS stays Nothing and the method returns an empty string.
                oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerControlSettings]", oPars, True)
            Catch ex As Exception

            End Try

            If oDS IsNot Nothing Then
                If oDS.Tables IsNot Nothing Then
                    If oDS.Tables.Count <> 0 Then
                        If oDS.Tables(0).Columns IsNot Nothing Then
                            If oDS.Tables(0).Columns.Contains("ControlSettings") Then
                                If oDS.Tables(0).Rows IsNot Nothing Then
                                    If oDS.Tables(0).Rows.Count <> 0 Then
                                        Try
                                            ' CStr throws on a DBNull value; the catch then leaves
                                            ' sSettings empty.
                                            sSettings = CStr(oDS.Tables(0).Rows(0).Item("ControlSettings"))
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

' Reached both by the GoTo exits and by the normal flow, so cleanup is written once.
ExitRoutine:
        If oDS IsNot Nothing Then
            Try
                oDS.Dispose()
            Catch
            End Try

            Try
                oDS = Nothing
            Catch
            End Try
        End If

        If oData IsNot Nothing Then
            Try
                oData.CloseConnection()
            Catch
            End Try

            Try
                oData.Dispose()
            Catch
            End Try
        End If

        Return sSettings
    End Function

    'MP5309 New function
    Private Sub lvMatters_PreviewMouseUp(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles lvMatters.PreviewMouseUp
        ' A mouse-up whose source is a column header or a Thumb, such as a header resize grip,
        ' ends a drag or resize, so the layout is saved. A mouse-up anywhere else in the list does
        ' nothing.
        If TypeOf (e.OriginalSource) Is System.Windows.Controls.GridViewColumnHeader Then
            ProcessColumnsChanged()
        ElseIf TypeOf (e.OriginalSource) Is System.Windows.Controls.Primitives.Thumb Then
            ProcessColumnsChanged()
        End If

    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only where it is attached with AddHandler. It saves the
    ''' layout on each change to the columns collection.
    ''' </summary>
    Private Sub gMattersViewColumnsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ProcessColumnsChanged()
    End Sub
    ''' <summary>
    ''' Writes the current grid layout as XML and stores it for the current handler. Each column is
    ''' recorded by its position in moMatterGridColumnsOriginalOrder (OriginalIndex), its current
    ''' position in gMattersView (NewIndex) and its rendered width. For example, if the third
    ''' original column was dragged to the front, its element reads OriginalIndex="2" NewIndex="0".
    ''' </summary>
    Private Sub ProcessColumnsChanged()
        Dim xmlDoc As New XmlDocument()

        Dim xColumns As XmlElement = xmlDoc.CreateElement("GridViewColumns")
        xmlDoc.AppendChild(xColumns)
        Dim xAttribute As XmlAttribute = xmlDoc.CreateAttribute("version")
        xAttribute.Value = mnMatterGridColumnsVersion.ToString().Trim()
        xColumns.Attributes.SetNamedItem(xAttribute)

        Dim nColumns As Integer = gMattersView.Columns.Count


        ' The loop count comes from the view, so moMatterGridColumnsOriginalOrder must hold at
        ' least that many columns.
        For nIndex = 0 To nColumns - 1
            Dim colOriginal As System.Windows.Controls.GridViewColumn = moMatterGridColumnsOriginalOrder.Item(nIndex)
            Dim xColumn As XmlElement = xmlDoc.CreateElement("Column")
            xColumns.AppendChild(xColumn)
            xAttribute = xmlDoc.CreateAttribute("OriginalIndex")
            xAttribute.Value = nIndex.ToString().Trim()
            xColumn.Attributes.SetNamedItem(xAttribute)

            xAttribute = xmlDoc.CreateAttribute("NewIndex")
            ' IndexOf gives -1 if that original column is no longer in the view.
            xAttribute.Value = gMattersView.Columns.IndexOf(colOriginal).ToString().Trim()
            xColumn.Attributes.SetNamedItem(xAttribute)

            xAttribute = xmlDoc.CreateAttribute("Width")
            ' ActualWidth is the width as rendered. ToString uses the current culture, so the
            ' decimal separator follows the user's settings.
            xAttribute.Value = colOriginal.ActualWidth.ToString().Trim()
            xColumn.Attributes.SetNamedItem(xAttribute)
        Next

        ' Without a handler code, the XML is built but not stored.
        If Not String.IsNullOrEmpty(msCurrentHandler) Then

            Dim oPars() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@handler", System.Data.OleDb.OleDbType.VarChar), New System.Data.OleDb.OleDbParameter("@controlname", System.Data.OleDb.OleDbType.VarChar), New System.Data.OleDb.OleDbParameter("@ownername", System.Data.OleDb.OleDbType.VarChar), New System.Data.OleDb.OleDbParameter("@settings", System.Data.OleDb.OleDbType.VarChar)}
            oPars(0).Value = msCurrentHandler
            oPars(1).Value = "gMatterList"
            oPars(2).Value = "AdvancedMatterSearch"
            ' OuterXml returns the whole document as one string: the GridViewColumns root with one
            ' Column child per column.
            oPars(3).Value = xmlDoc.OuterXml

            Dim oData As khData = Nothing

            oData = New EvlavelData.KHData
            'MP5309
            SetCurrentHandler(oData, msCurrentHandler)

            'Connection string usable?
            If Not oData.UsableConnection() Then
                Try
                    oData.CloseConnection()
                Catch
                End Try

                Try
                    oData.Dispose()
                Catch
                End Try

                oData = Nothing

                Exit Sub
            End If

            If Not oData.ConnectionIsOpen() Then
                Try
                    oData.CloseConnection()
                Catch
                End Try

                Try
                    oData.Dispose()
                Catch
                End Try

                oData = Nothing

                Exit Sub
            End If

            If oData IsNot Nothing Then
                Try
                    ' A failed save is swallowed, so the user gets no error and this layout is
                    ' simply not stored.
                    oData.ExecuteNonQuery("[dbo].[ky_NETSPSaveHandlerControlSettings]", oPars, True)
                Catch

                End Try
                Try
                    oData.CloseConnection()
                Catch

                End Try
                Try
                    oData.Dispose()
                Catch

                End Try

                Try
                    oData = Nothing
                Catch

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Delays the refresh while the user types. Each call discards any pending timer and starts a
    ''' new 100 ms one, so several quick keystrokes end in a single ListMattersImmediate call 100 ms
    ''' after the last one.
    ''' </summary>
    Private Sub gHCode_DoFilter(ByVal sFilter As String) Handles gHCode.DoFilter
        If mdtDelayedListMatters IsNot Nothing Then
            mdtDelayedListMatters.Stop()
            mdtDelayedListMatters = Nothing
        End If
        ' The field has a Handles clause on it, so assigning the new timer attaches
        ' mdtDelayedListMatters_Tick to it.
        mdtDelayedListMatters = New System.Windows.Forms.Timer()
        mdtDelayedListMatters.Interval = 100
        mdtDelayedListMatters.Start()
    End Sub

    Private Sub gHCode_HideFilterPopup() Handles gHCode.HideFilterPopup
        ghCodePopup.IsOpen = False

    End Sub

    ''' <summary>
    ''' Answers the caller through the ByRef flag: True while the popup is open, False otherwise.
    ''' </summary>
    Private Sub gHCode_IsFilterPopupVisible(ByRef bVisible As Boolean) Handles gHCode.IsFilterPopupVisible
        If ghCodePopup.IsOpen = True Then
            bVisible = True
        Else
            bVisible = False
        End If

    End Sub

    ''' <summary>
    ''' Opens the popup and puts the caret after the existing text, with nothing selected, so new
    ''' typing is added to the end.
    ''' </summary>
    Private Sub gHCode_ShowFilterPopup() Handles gHCode.ShowFilterPopup
        ghCodePopup.IsOpen = True

        'MP8095
        gHCodeFilter.SelectionStart = gHCodeFilter.Text.Length
        gHCodeFilter.SelectionLength = 0
        gHCodeFilter.Focus()

    End Sub
    ''' <summary>
    ''' Tab, Enter and Escape each close the filter popup, and any other key leaves it open; the
    ''' text itself is handled in TextChanged. gHCodePopup and ghCodePopup name the same field,
    ''' because Visual Basic identifiers are not case-sensitive.
    ''' </summary>
    Private Sub gHCodeFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles gHCodeFilter.KeyUp
        If e.Key = Key.Tab Then

            ghCodePopup.IsOpen = False

            Exit Sub
        End If
        If e.Key = Key.Enter Then
            gHCodePopup.IsOpen = False
            Exit Sub
        End If


        If e.Key = Key.Enter Then
            ghCodePopup.IsOpen = False
            Exit Sub
        End If


        If e.Key = Key.Escape Then
            ghCodePopup.IsOpen = False
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Keeps three controls in step with the filter text: the case code checkbox is ticked whenever
    ''' there is text and unticked when the text is cleared, the and/or case code box shows the same
    ''' text, and gHCode receives it as its filter.
    ''' </summary>
    Private Sub gHCodeFilter_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles gHCodeFilter.TextChanged
        If gHCodeFilter.Text <> "" Then
            CBX_CaseCode.IsChecked = True
        Else
            CBX_CaseCode.IsChecked = False
        End If
        txtAndOrCaseCode.Text = gHCodeFilter.Text
        gHCode.Filter = gHCodeFilter.Text

    End Sub

    ''' <summary>
    ''' The timer fires only once: it is stopped and dropped before the list is built, so each burst
    ''' of DoFilter calls lists once.
    ''' </summary>
    Private Sub mdtDelayedListMatters_Tick(sender As Object, e As System.EventArgs) Handles mdtDelayedListMatters.Tick
        If mdtDelayedListMatters IsNot Nothing Then
            mdtDelayedListMatters.Stop()
            mdtDelayedListMatters = Nothing
        End If

        ListMattersImmediate()


    End Sub
    ''' <summary>
    ''' Turns a case code with a slash into a wildcard pattern by putting % on both sides of each
    ''' part; text without a slash comes back unchanged. Example: "1234/01" becomes "%1234%/%01%",
    ''' "1234/" becomes "%1234%/%", and "/01" becomes "%/%01%". Only the first slash splits the
    ''' text, and the argument must not be Nothing.
    ''' </summary>
    Private Shared Function ParseAndOrCaseCode(ByVal sOriginal As String) As String

        If sOriginal.IndexOf("/") > -1 Then
            'Case Code Search - do in an increasingly imprecise manner
            ' so that "1234" will find "1234/01", "1234/010", "12345/01", etc.
            Dim sCaseNumberSearch As String = sOriginal.Substring(0, sOriginal.IndexOf("/"))
            Dim sAreaOfWorkSearch As String = sOriginal.Substring(sOriginal.IndexOf("/") + 1)

            If sCaseNumberSearch <> "" Then
                sCaseNumberSearch = "%" & sCaseNumberSearch

            End If
            ' A trailing % is added even to an empty part, so that side matches anything.
            sCaseNumberSearch = sCaseNumberSearch & "%"

            If sAreaOfWorkSearch <> "" Then
                sAreaOfWorkSearch = "%" & sAreaOfWorkSearch
            End If
            sAreaOfWorkSearch = sAreaOfWorkSearch & "%"
            sOriginal = sCaseNumberSearch & "/" & sAreaOfWorkSearch
        End If
        Return sOriginal

    End Function

    ''' <summary>
    ''' A sort request lists the matters at once, without the filter delay.
    ''' </summary>
    Private Sub gHCode_Sort() Handles gHCode.Sort
        ListMattersImmediate()
    End Sub

    ''' <summary>
    ''' Schedules a list fill instead of running one now. Any existing fill timer is stopped and
    ''' disposed, and a new one starts at 10 ms for an immediate load, at 200 ms the first time, and
    ''' at 15000 ms otherwise. Because the method is Shared, the fill timer and the search text it
    ''' uses are shared fields, common to every instance of the control.
    ''' </summary>
    Public Shared Sub LoadControlData(bImmediateLoad As Boolean)
        ' Make sure that there is a saved search for this Case/Matter list

        Dim sSearch As String = ""
        Dim sMaxResult As String = ""

        ' The default search is built only when none exists yet; later calls keep msMatterListSQL
        ' as it is.
        If String.IsNullOrEmpty(msMatterListSQL) Then

            msMatterListSQL = SetDefaultMatterSearchValues(sSearch, sMaxResult)

        End If

        If mdtFillMatterList IsNot Nothing Then
            Try
                mdtFillMatterList.Stop()
            Catch

            End Try

            Try
                mdtFillMatterList.Dispose()
            Catch

            End Try
        End If

        mdtFillMatterList = New System.Windows.Forms.Timer()

        If bImmediateLoad Then
            mdtFillMatterList.Interval = 10
        Else
            ' The choice between 200 ms and 15000 ms depends on mbFirstTimeFillMatterList, which
            ' this method only reads.
            If mbFirstTimeFillMatterList Then
                mdtFillMatterList.Interval = 200
            Else
                mdtFillMatterList.Interval = 15000
            End If

        End If
        mdtFillMatterList.Start()

    End Sub

    ''' <summary>
    ''' Overload that asks for the delayed load rather than the immediate one.
    ''' </summary>
    Public Shared Sub LoadControlData()
        LoadControlData(False)


    End Sub

    ''' <summary>
    ''' Fills the search inputs from cached state while gbLoaded is False, so setting SelectedIndex
    ''' here cannot start a listing through SelectForProcessing. gbLoaded becomes True only at the
    ''' end.
    ''' </summary>
    Private Sub LoadControl2()

        gbLoaded = False

        ' The maximum result count is read from the registry only when the box is empty. It falls
        ' back to "100" when the key or the value is missing.
        If Me.txtMaxResult.Text = "" Then
            Dim oKey As Microsoft.Win32.RegistryKey = GetAdvancedMatterSearchRegistryKey()
            Dim sMaxResult As String = "100"

            If oKey IsNot Nothing Then
                sMaxResult = CStr(oKey.GetValue("MaxResult", sMaxResult))
                oKey.Close()

            End If
            'set Max number of Matters returned
            Me.txtMaxResult.Text = sMaxResult
        End If

        ' Each custom prompt replaces the existing label text only when prompt text exists. Only
        ' the first prompt also renames the CBX_User1 checkbox.
        If Not String.IsNullOrEmpty(msUserPrompt1) Then
            lblUserPrompt1.Content = msUserPrompt1
            lblAndOrUser1.Text = msUserPrompt1 & ":"
            CBX_User1.Content = msUserPrompt1

        End If
        If Not String.IsNullOrEmpty(msUserPrompt2) Then
            lblUserPrompt2.Content = msUserPrompt2
            lblAndOrUser2.Text = msUserPrompt2 & ":"

        End If
        If Not String.IsNullOrEmpty(msUserPrompt3) Then
            lblUserPrompt3.Content = msUserPrompt3
            lblAndOrUser3.Text = msUserPrompt3 & ":"

        End If

        If Not String.IsNullOrEmpty(msYourRef) Then '#5772
            lblYourRef.Content = msYourRef
            lblAndOrYourRef.Text = msYourRef & ":"
        End If

        ' Each list is built only while its combo has no selection, so a reload keeps the user's
        ' choice. Every row must have Code, Description and Team columns, because the row indexer
        ' throws on a missing column; DBNull values become empty strings through ToString.
        If moDTHandler IsNot Nothing AndAlso Combo_AndOrHandlerList.SelectedIndex < 0 Then
            Dim oHandlerListview As New HandlerListview
            Combo_AndOrHandlerList.DropList = oHandlerListview
            Dim itemList As List(Of HandlerListItem) = New List(Of HandlerListItem)
            For Each row As DataRow In moDTHandler.Rows

                Dim oListItem As New HandlerListItem
                oListItem.Code = row("Code").ToString
                oListItem.Description = row("Description").ToString
                oListItem.Team = row("Team").ToString
                itemList.Add(oListItem)
            Next

            Combo_AndOrHandlerList.ItemsSource = itemList

            ' The first handler is preselected while gbLoaded is still False, so this does not
            ' list matters.
            If moDTHandler.Rows IsNot Nothing AndAlso moDTHandler.Rows.Count > 0 Then
                Combo_AndOrHandlerList.SelectedIndex = 0
            End If
        End If

        If moDTDept IsNot Nothing AndAlso Combo_AndOrDeptList.SelectedIndex < 0 Then
            Dim itemList As List(Of CodeDesc) = New List(Of CodeDesc)
            For Each row As DataRow In moDTDept.Rows

                Dim oListItem As New CodeDesc
                oListItem.Code = row("Code").ToString
                oListItem.Description = row("Description").ToString
                itemList.Add(oListItem)
            Next

            Combo_AndOrDeptList.ItemsSource = itemList

            If moDTDept.Rows IsNot Nothing AndAlso moDTDept.Rows.Count > 0 Then
                Combo_AndOrDeptList.SelectedIndex = 0
            End If
        End If

        ' Work types follow the same pattern as departments, using the Code and Description
        ' columns only.
        If moDTWork IsNot Nothing AndAlso Combo_AndOrWorktypeList.SelectedIndex < 0 Then
            Dim itemList As List(Of CodeDesc) = New List(Of CodeDesc)
            For Each row As DataRow In moDTWork.Rows
                Dim oListItem As New CodeDesc
                oListItem.Code = row("Code").ToString
                oListItem.Description = row("Description").ToString
                itemList.Add(oListItem)
            Next

            Combo_AndOrWorktypeList.ItemsSource = itemList

            If moDTWork.Rows IsNot Nothing AndAlso moDTWork.Rows.Count > 0 Then
                Combo_AndOrWorktypeList.SelectedIndex = 0
            End If
        End If


        gbLoaded = True

    End Sub

    ''' <summary>
    ''' Treats text as a case code when it has a slash among its first ten characters, no spaces,
    ''' and the part after the first slash, with "1." put in front, reads as a number. Examples:
    ''' "1234/01" gives "1.01", so it returns True; "1234/AB" gives "1.AB", so it returns False; "12
    ''' 4/01" returns False because of the space.
    ''' </summary>
    Public Shared Function IsCaseCodeSearch(ByVal sOriginal As String) As Boolean
        If String.IsNullOrEmpty(sOriginal) Then
            Return False
        End If

        If sOriginal.IndexOf("/") = -1 Then
            Return False
        End If

        ' IndexOf counts from zero, so "1234567890/1" has its slash at index 10 and is rejected.
        If sOriginal.IndexOf("/") >= 10 Then
            Return False
        End If

        If sOriginal.IndexOf(" ") > -1 Then
            Return False
        End If

        Dim sAreaOfWorkSearch As String = sOriginal.Substring(sOriginal.IndexOf("/") + 1)
        sAreaOfWorkSearch = "1." & sAreaOfWorkSearch

        Try
            If Not IsNumeric(sAreaOfWorkSearch) Then
                Return False
            End If
        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Clears SearchString on every item so none keeps the previous search text. Each item must be
    ''' a HandlerListItem, or the typed loop throws.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_ClearSearch() Handles Combo_AndOrHandlerList.ClearSearch
        If Combo_AndOrHandlerList.ItemsSource IsNot Nothing Then

            For Each oItem As HandlerListItem In Combo_AndOrHandlerList.ItemsSource
                oItem.SearchString = ""
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reports the selected handler's description, or an empty string when nothing is selected or
    ''' the selection is not a HandlerListItem.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_GetDescription(ByRef sDescription As String) Handles Combo_AndOrHandlerList.GetDescription
        Dim oItem As HandlerListItem = Nothing
        Try
            oItem = TryCast(Me.Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
        Catch
            'explicitly allow empty string to be set as selected value
            sDescription = ""
            Exit Sub
        End Try

        If oItem Is Nothing Then
            sDescription = ""
            Exit Sub
        End If

        sDescription = oItem.Description

    End Sub

    ''' <summary>
    ''' Decides whether a handler passes the typed filter by checking the description, then the
    ''' team, then the code. Each check is a case-insensitive substring test under the current
    ''' culture, and the first hit wins. Example: "sm" matches a handler described as "Smith" before
    ''' the team or code are tried. An empty search matches every item, and each call stores the
    ''' search text on the item.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_IsMatch(ByVal oObject As Object, ByVal sSearch As String, ByRef bIsMatch As Boolean) Handles Combo_AndOrHandlerList.IsMatch
        'For  Combo_AndOrHandlerList
        Dim oItem As HandlerListItem = TryCast(oObject, HandlerListItem)

        If oItem Is Nothing Then
            bIsMatch = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(sSearch) Then
            oItem.SearchString = "" 'this is set in case the code filter is typed after the team filter
            bIsMatch = True
            Exit Sub
        End If

        oItem.SearchString = sSearch

        'Match against description
        bIsMatch = oItem.Description.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1

        'Match against team 
        If Not bIsMatch Then 'Always look for matches on team search string. #13338
            bIsMatch = oItem.Team.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1
        End If

        'Match against handler code
        If Not bIsMatch Then
            bIsMatch = oItem.Code.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1
        End If

    End Sub

    ''' <summary>
    ''' Lists matters only after LoadControl2 has finished, and only when the selected handler has a
    ''' code that is not blank.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_SelectForProcessing() Handles Combo_AndOrHandlerList.SelectForProcessing
        If gbLoaded = True Then

            Dim oHandler As HandlerListItem = CType(Combo_AndOrHandlerList.SelectedItem, HandlerListItem)
            If oHandler IsNot Nothing Then
                If oHandler.Code.Trim() <> "" Then
                    ListMattersImmediate()

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' The timer fires only once: it is stopped, disabled and dropped before ProcessSelectedItem
    ''' runs, so a second tick cannot repeat the action.
    ''' </summary>
    Private Sub moMatterDoubleclicked_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moMatterDoubleclicked.Tick
        If moMatterDoubleclicked IsNot Nothing Then
            moMatterDoubleclicked.Stop()
            moMatterDoubleclicked.Enabled = False
            moMatterDoubleclicked = Nothing
        End If
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Passes the tree control's icon request to GetFolderIcon; the image comes back through the
    ''' ByRef array.
    ''' </summary>
    Private Sub dfControl_GetFolderIcon(nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        GetFolderIcon(nID, oImg)

    End Sub

    ''' <summary>
    ''' Passes the image to StoreFolderIcon, and the new id comes back through NewId.
    ''' </summary>
    Private Sub dfControl_StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer) Handles dfControl.StoreFolderIcon
        StoreFolderIcon(oImg, NewId)

    End Sub

    ''' <summary>
    ''' Fills oDS with the folder tree for dfControl.KeyValue by running the procedure as a text
    ''' statement. A failed connection, a missing table, or a result with no rows sets oDS to
    ''' Nothing. Every path closes and disposes the data object before it returns.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        ' Single quotes in the key are doubled so that the key stays inside its quoted literal.
        Dim sCMD As String = "[dbo].[ky_NETSPGetMatterDocFolderTree] '" & Replace(dfControl.KeyValue, "'", "''") & "'"

        Dim oData As khData = Nothing
        oData = New EvlavelData.KHData

        SetCurrentHandler(oData, msCurrentHandler)

        'Connection string usable?
        If Not oData.UsableConnection() Then
            Try
                oData.CloseConnection()
            Catch
            End Try

            Try
                oData.Dispose()
            Catch

            End Try

            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If

        If Not oData.ConnectionIsOpen() Then
            Try
                oData.CloseConnection()
            Catch
            End Try

            Try
                oData.Dispose()
            Catch

            End Try

            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If
        If oData Is Nothing Then

            oDS = Nothing

            Exit Sub
        End If

        Try
            ' If the fill throws, oDS keeps the value it had on entry.
            oDS = oData.FillDataSetFromStatementWithoutTransaction(sCMD)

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

            Exit Sub
        End If

        If oDS.Tables Is Nothing Then

            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If

        If oDS.Tables.Count = 0 Then

            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If

        If oDS.Tables(0).Rows Is Nothing Then

            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If

        If oDS.Tables(0).Rows.Count = 0 Then

            Try
                oData.CloseConnection()
            Catch

            End Try
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing

            oDS = Nothing
            Exit Sub
        End If

        ' On success the data set goes back through oDS and only the data object is released here;
        ' the data set is not disposed, so the caller owns it.
        If oData IsNot Nothing Then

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
    ''' Stores the tree's multi-select state before raising DocFoldersSelected, so code that handles
    ''' the event sees the new value in moMultiSelectDocFolders.
    ''' </summary>
    Private Sub dfControl_MultiSelectChanged() Handles dfControl.MultiSelectChanged
        moMultiSelectDocFolders = dfControl.MultiSelect
        RaiseEvent DocFoldersSelected()
    End Sub
    ''' <summary>
    ''' Hovering over the collapsed toggle opens the folder panel. The empty Invoke at Render
    ''' priority lets queued work of higher priority, such as layout of the newly shown controls,
    ''' finish before the tree reloads. The tree reloads only when mbNewMatterForDocfolders is set,
    ''' and the flag is cleared either way.
    ''' </summary>
    Private Sub gDocFoldersToggle_MouseEnter(sender As Object, e As MouseEventArgs) Handles gDocFoldersToggle.MouseEnter
        gDocFoldersToggle.Visibility = Visibility.Collapsed
        dfControl.Visibility = Visibility.Visible
        gDocFolderTreeBorder.Visibility = Visibility.Visible
        gDocFolderTreeLabel.Visibility = Visibility.Visible
        gDocFolderTreePin.Visibility = Visibility.Visible
        Me.Dispatcher.Invoke(Sub()
                                 DummySub()

                             End Sub, System.Windows.Threading.DispatcherPriority.Render)  'Wait for all other processing to finish before Databinding to this large structure. Should stop some WPF bugs.
        If mbNewMatterForDocfolders = True Then
            dfControl.ReloadTreeview()
        End If
        mbNewMatterForDocfolders = False

    End Sub
    ''' <summary>
    ''' Folds the panel back to its toggle when the mouse leaves, but only while
    ''' iDocFolderTreePinSet is visible; otherwise the panel stays open.
    ''' </summary>
    Private Sub gdfControl_MouseLeave(sender As Object, e As MouseEventArgs) Handles gdfControl.MouseLeave
        If iDocFolderTreePinSet.Visibility = Visibility.Visible Then
            dfControl.Visibility = Visibility.Collapsed
            gDocFolderTreePin.Visibility = Visibility.Collapsed
            gDocFolderTreeBorder.Visibility = Visibility.Collapsed
            gDocFolderTreeLabel.Visibility = Visibility.Collapsed
            gDocFoldersToggle.Visibility = Visibility.Visible
        End If
    End Sub
End Class
