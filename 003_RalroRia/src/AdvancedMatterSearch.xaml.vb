Imports System.Windows.Controls
Imports System.Windows

Partial Public Class AdvancedMatterSearch

    ''' <summary>
    ''' Starts as True in the constructor and becomes False only in ProcessSelectedItem, just before
    ''' the window closes with a row selected. The close button, the cancel button and any other way
    ''' of closing the window all leave it True, so the caller can read it after the window closes
    ''' to tell a pick from a cancel.
    ''' </summary>
    Property Cancelled As Boolean
    ''' <summary>
    ''' Holds the MatterListEntry picked in lvMatters when ProcessSelectedItem runs. It is Nothing
    ''' until then, and it stays Nothing if no row was selected.
    ''' </summary>
    Property SelectedItem As MatterListEntry

    ''' <summary>
    ''' Holds the DateTime ticks of the last left press on FormHeader. The constructor seeds it with
    ''' the current time so that the first press has a value to compare against.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by FormHeader_MouseDown and read by FormHeader_MouseUp. It is cleared on every press, so
    ''' only a press that follows another press quickly enough makes the release toggle between
    ''' maximised and normal.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' The data connection passed to the constructor and used for every query in this window. Each
    ''' GetSQLTable call replaces the current result, so the ReadFirst, ReadNext and RowItemString
    ''' calls that follow it always read that latest table.
    ''' </summary>
    Private oConn As EvlavelData.KHData
    ''' <summary>
    ''' The handler code from the constructor, substituted into {pCurrentHandler} each time
    ''' ListMatters runs.
    ''' </summary>
    Private msHandler As String
    ''' <summary>
    ''' Stays False while the constructor fills and preselects the combo boxes, so the
    ''' SelectionChanged handlers skip searching until every list they read has been populated.
    ''' </summary>
    Private gbLoaded As Boolean
    ''' <summary>
    ''' Matter code found in the subject line, or "" when none was found. ListMatters compares each
    ''' row's MatterCode with it to preselect the matching row.
    ''' </summary>
    Private gsMatterFoundInSubject As String
    ''' <summary>
    ''' Choices offered next to the result list. Loaded copies them, in order, into cboChoice, and
    ''' ChoiceMade relies on that same order when it indexes this list by cboChoice.SelectedIndex.
    ''' </summary>
    Property oChoices As List(Of MatterSearchChoice)
    ''' <summary>
    ''' Read only in the Loaded handler, so it has to be set after construction and before the
    ''' window is shown.
    ''' </summary>
    Property ShowMatterChoices As Boolean = False
    ''' <summary>
    ''' Also read only in the Loaded handler, where it decides whether MinButton is visible.
    ''' </summary>
    Property CanMinimise As Boolean = False

    ''' <summary>
    ''' Builds the dialog in a fixed order: it reads MaxResult, runs a setup query, loads user
    ''' prompts and the handler, department and work type lists, adds the And/Or options, sets
    ''' gbLoaded, looks for a matter in sSubject and finally runs the first search. gbLoaded must
    ''' become True only after every combo has its items and selection, and the subject lookup must
    ''' come before ListMatters so its match can be preselected.
    ''' </summary>
    Public Sub New(ByVal poConn As EvlavelData.KHData, ByVal sHandler As String, ByVal sSubject As String)
        Dim bOK As Boolean
        Dim oReg As Microsoft.Win32.RegistryKey
        Dim oSoftware As Microsoft.Win32.RegistryKey
        Dim oEvlavel As Microsoft.Win32.RegistryKey
        InitializeComponent()

        ' Starts empty so that ListMatters preselects nothing unless the subject lookup further
        ' down finds a matter.
        gsMatterFoundInSubject = ""
        gbLoaded = False
        oSoftware = Nothing
        Try
            ' Opens HKEY_CURRENT_USER\software for read and write. Any exception leaves the key as
            ' Nothing, so the steps below fall back to the default maximum of 100.
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            oSoftware = Nothing
        End Try

        oEvlavel = Nothing
        If Not (oSoftware Is Nothing) Then
            Try
                oEvlavel = oSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavel = Nothing
            End Try
        End If
        ' Creates the subkey when opening it failed or it did not exist. If oSoftware is Nothing
        ' the call throws, and the Catch leaves oEvlavel as Nothing.
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavel = Nothing
            End Try

        End If
        ' The parent key is closed as soon as the child key has been opened, because only the
        ' child key is used after this point.
        If Not (oSoftware Is Nothing) Then oSoftware.Close()

        oReg = Nothing
        If Not (oEvlavel Is Nothing) Then
            Try
                oReg = oEvlavel.OpenSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oReg = Nothing
            End Try
        End If
        ' Same open-or-create step one level down; a failure here leaves oReg as Nothing, and the
        ' max result then falls back to "100".
        If oReg Is Nothing Then
            Try
                oReg = oEvlavel.CreateSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oReg = Nothing
            End Try
        End If
        If Not (oEvlavel Is Nothing) Then oEvlavel.Close()

        ' With no registry key the box shows "100". Otherwise it shows the stored MaxResult,
        ' falling back to 100 when that value is missing or empty. Setting the text raises
        ' txtMaxResult_TextChanged, which turns it into a whole number.
        If oReg Is Nothing Then
            txtMaxResult.Text = "100"
        Else
            Dim sValue As String
            sValue = oReg.GetValue("MaxResult")
            If String.IsNullOrEmpty(sValue) Then
                ' The integer 100 is converted to the string "100" on assignment.
                sValue = 100
            End If
            txtMaxResult.Text = sValue
            oReg.Close()
        End If

        msHandler = sHandler

        ' A fresh dialog counts as cancelled until a row is actually picked.
        Cancelled = True
        SelectedItem = Nothing

        ' The SQL statements are text templates stored by name in the RalroRia.SQL resource of
        ' this assembly. The code below fills in their placeholders with plain string replacement.
        Dim rm As New System.Resources.ResourceManager("RalroRia.SQL", _
               System.Reflection.Assembly.GetExecutingAssembly())
        oConn = poConn
        Dim sSQL As String

        sSQL = rm.GetString("CheckProc")
        ' %01 and %02 in the CheckProc template are filled with a name and a type letter.
        sSQL = sSQL.Replace("%01", "ky_AdvancedMatterSearch")
        sSQL = sSQL.Replace("%02", "P")
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            ' When the TOTAL column of the result reads exactly "0", the
            ' CheckExistenceAdvancedMatterSearchProc script runs. Its result is not checked.
            bOK = (oConn.RowItemString("TOTAL") = "0")
            If bOK Then
                sSQL = rm.GetString("CheckExistenceAdvancedMatterSearchProc")
                oConn.RunSQLCommand(sSQL)
            End If
        End If
        ' Seeds the header click timer, so a first press on the header made within 0.2 seconds of
        ' opening counts as a double click.
        mnLastHeaderLeftButtonDown = Now().Ticks

        ' User prompts
        sSQL = rm.GetString("UserPrompts")
        ' Each user prompt has any colons removed and is used only when the result is not empty.
        ' For example, "Ref No:" becomes "Ref No" on the prompt label and "Ref No:" on the And/Or
        ' label. The labels keep their design-time text when a prompt is empty.
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            Dim sValue As String
            sValue = oConn.RowItemString("UserPrompt1").Replace(":", "")
            If Not String.IsNullOrEmpty(sValue) Then
                If sValue <> "" Then
                    lblUserPrompt1.Content = sValue
                    lblAndOrUser1.Content = sValue & ":"
                    ' Only the first prompt also renames a checkbox; prompts 2 and 3 change only
                    ' their labels.
                    CBX_User1.Content = sValue
                End If
            End If
            sValue = oConn.RowItemString("UserPrompt2").Replace(":", "")
            If Not String.IsNullOrEmpty(sValue) Then
                If sValue <> "" Then
                    lblUserPrompt2.Content = sValue
                    lblAndOrUser2.Content = sValue & ":"
                End If
            End If
            sValue = oConn.RowItemString("UserPrompt3").Replace(":", "")
            If Not String.IsNullOrEmpty(sValue) Then
                If sValue <> "" Then
                    lblUserPrompt3.Content = sValue
                    lblAndOrUser3.Content = sValue & ":"
                End If
            End If
        End If

        Dim ohc As HandlerListItem
        sSQL = rm.GetString("HandlerList")
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            ' ReadFirst and ReadNext return False once there are no more rows, which ends the
            ' loop. An empty result therefore leaves the combo box with no items.
            bOK = oConn.ReadFirst
            While bOK
                ohc = New HandlerListItem
                ohc.Code = oConn.RowItemString("Code")
                ohc.Description = oConn.RowItemString("Description")
                ohc.Team = oConn.RowItemString("Team")
                Combo_AndOrHandlerList.Items.Add(ohc)
                bOK = oConn.ReadNext
            End While
        End If
        ' Preselects the first row returned. ListMatters reads the Code of whichever item is
        ' selected here and passes it to the search.
        Combo_AndOrHandlerList.SelectedIndex = 0

        Dim ocd As CodeDesc
        sSQL = rm.GetString("Departments")
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            bOK = oConn.ReadFirst
            While bOK
                ocd = New CodeDesc
                ocd.Code = oConn.RowItemString("Code")
                ocd.Description = oConn.RowItemString("Description")
                Combo_AndOrDeptList.Items.Add(ocd)
                bOK = oConn.ReadNext
            End While
        End If
        ' Same rule for departments: the first row returned is the starting department filter.
        Combo_AndOrDeptList.SelectedIndex = 0

        sSQL = rm.GetString("WTWorkTypes")
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            bOK = oConn.ReadFirst
            While bOK
                ocd = New CodeDesc
                ocd.Code = oConn.RowItemString("Code")
                ocd.Description = oConn.RowItemString("Description")
                Combo_AndOrWorktypeList.Items.Add(ocd)
                bOK = oConn.ReadNext
            End While
        End If
        ' Same rule for work types: the first row returned is the starting filter.
        Combo_AndOrWorktypeList.SelectedIndex = 0


        ' Every And/Or combo holds "And" at index 0 and "Or" at index 1. ListMatters turns index 0
        ' into "1" and anything else into "0" in the SQL.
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

        ' Setting the SelectedIndex values above raised SelectionChanged on each combo. Those
        ' handlers did nothing because this flag was still False. Without that guard, a search
        ' could run while later lists were still empty.
        gbLoaded = True

        sSQL = rm.GetString("MatterFromSubject")
        ' Single quotes in the subject are doubled so they stay inside the SQL string literal; for
        ' example, it's becomes it''s.
        sSQL = sSQL.Replace("{pSubject}", sSubject.Replace("'", "''"))
        bOK = oConn.GetSQLTable(sSQL)
        If bOK Then
            bOK = oConn.ReadFirst
            If bOK Then
                ' Only the first row of the lookup is used. Its code becomes the matter that
                ' ListMatters will preselect, and the label shows "code - description".
                gsMatterFoundInSubject = oConn.RowItemString("Code")
                LBL_FoundInSubject.Content = "Matter found in Subject line: " + gsMatterFoundInSubject + " - " + Me.oConn.RowItemString("Description")
                LBL_FoundInSubject.Visibility = Windows.Visibility.Visible
            End If
        End If

        ' Runs the first search with the defaults that have just been set.
        ListMatters()
    End Sub

    ''' <summary>
    ''' Rebuilds lvMatters from one query. It saves the max result to the registry, fills every
    ''' placeholder of the AdvancedMatterSearch template from the current controls, reads each row
    ''' into a MatterListEntry, and selects the row whose matter code matches
    ''' gsMatterFoundInSubject. Every button, checkbox, radio button and most combo or text-field
    ''' events call this method.
    ''' </summary>
    Private Sub ListMatters()
        ' Stays -1 unless a row matches the subject matter; -1 means no row gets preselected.
        Dim nMatterIndex As Integer = -1

        ' Clearing the list drops any selection, so the choice controls are disabled here.
        ' lvMatters_SelectionChanged enables them again once a row is selected, including the
        ' automatic selection made at the end of this method.
        cboChoice.IsEnabled = False
        btnDefaultOption.IsEnabled = False
        recDisabledChoices.Visibility = Visibility.Visible

        Dim sSearchChars As String = ""
        ' Any exception while reading the search box falls back to an empty search string.
        Try
            sSearchChars = txtSearch.Text
        Catch ex As Exception

        End Try
        ' Opens or creates software\Evlavel\AdvancedMatterSearch using the same steps as the
        ' constructor, this time to store the max result.
        Dim oSoftware As Microsoft.Win32.RegistryKey
        Dim oEvlavel As Microsoft.Win32.RegistryKey
        Dim oReg As Microsoft.Win32.RegistryKey
        oSoftware = Nothing
        Try
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            oSoftware = Nothing
        End Try

        oEvlavel = Nothing
        If Not (oSoftware Is Nothing) Then
            Try
                oEvlavel = oSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavel = Nothing
            End Try
        End If
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavel = Nothing
            End Try

        End If
        If Not (oSoftware Is Nothing) Then oSoftware.Close()

        oReg = Nothing
        If Not (oEvlavel Is Nothing) Then
            Try
                oReg = oEvlavel.OpenSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oReg = Nothing
            End Try
        End If
        If oReg Is Nothing Then
            Try
                oReg = oEvlavel.CreateSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oReg = Nothing
            End Try
        End If
        If Not (oEvlavel Is Nothing) Then oEvlavel.Close()

  
        ' save max result
        Dim sMaxResult As String
        sMaxResult = txtMaxResult.Text
        ' An empty box is saved and searched as 100. txtMaxResult_TextChanged already keeps the
        ' text either empty or a whole number.
        If sMaxResult = "" Then
            sMaxResult = 100
        End If
        If Not (oReg Is Nothing) Then
            ' The value is stored as a string, which the constructor reads back on the next open.
            ' Nothing is saved when the registry key could not be opened.
            oReg.SetValue("MaxResult", sMaxResult, Microsoft.Win32.RegistryValueKind.String)
            oReg.Close()
        End If
        Dim rm As New System.Resources.ResourceManager("RalroRia.SQL", _
                   System.Reflection.Assembly.GetExecutingAssembly())

        ' The old rows are removed before the query runs, so a failed query leaves the list empty.
        lvMatters.Items.Clear()

        Dim sSQL As String
        sSQL = rm.GetString("AdvancedMatterSearch")
        ' Each text value has its single quotes doubled before it replaces a {…} placeholder. Flag
        ' placeholders get "1" or "0".
        sSQL = sSQL.Replace("{pCurrentHandler}", msHandler.Replace("'", "''"))
        sSQL = sSQL.Replace("{pSearch}", sSearchChars.Replace("'", "''"))
        ' Closed cases give 2 and open cases give 1. Any other state, including the recent-cases
        ' option, gives 0.
        If RAD_CasesClosed.IsChecked Then
            sSQL = sSQL.Replace("{pSearchWhat}", "2")
        ElseIf RAD_CasesOpen.IsChecked Then
            sSQL = sSQL.Replace("{pSearchWhat}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchWhat}", "0")
        End If

        ' Inserted as it stands; the TextChanged handler limits it to digits with an optional
        ' sign.
        sSQL = sSQL.Replace("{pMaxResult}", sMaxResult)

        ' Checkboxes
        If CBX_CaseDesc.IsChecked Then
            sSQL = sSQL.Replace("{pSearchMatterDesc}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchMatterDesc}", "0")
        End If
        If CBX_ClientName.IsChecked Then
            sSQL = sSQL.Replace("{pSearchClientName}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchClientName}", "0")
        End If
        If CBX_ClientAddress.IsChecked Then
            sSQL = sSQL.Replace("{pSearchClientAddress}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchClientAddress}", "0")
        End If
        If CBX_OldRef.IsChecked Then
            sSQL = sSQL.Replace("{pSearchOldRef}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchOldRef}", "0")
        End If
        If CBX_User1.IsChecked Then
            sSQL = sSQL.Replace("{pSearchUser1}", "1")
        Else
            sSQL = sSQL.Replace("{pSearchUser1}", "0")
        End If
        ' User 2 and user 3 have no checkbox in this window, so their search flags are always 0.
        sSQL = sSQL.Replace("{pSearchUser2}", "0")
        sSQL = sSQL.Replace("{pSearchUser3}", "0")
        'And Or Client Name
        If Combo_AndOrClientname.SelectedIndex = 0 Then
            ' Index 0 ("And") gives 1, and "Or" gives 0. Every And/Or pair below follows the same
            ' mapping.
            sSQL = sSQL.Replace("{pAndOrClientName}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrClientName}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrClientName}", txtAndOrClientName.Text.Replace("'", "''"))

        'And Or Matter Description
        If Combo_AndOrCaseDesc.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterDescription}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterDescription}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterDescription}", txtAndOrCaseDesc.Text.Replace("'", "''"))

        ' And Or client address
        If Combo_AndOrClientAddress.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrClientAddress}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrClientAddress}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrClientAddress}", txtAndOrClientAddress.Text.Replace("'", "''"))

        'And Or Matter Code
        If Combo_AndOrCaseCode.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterCode}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterCode}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterCode}", txtAndOrCaseCode.Text.Replace("'", "''"))

        'And Or Matter Old ref
        If Combo_AndOrOldRef.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterOldRef}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterOldRef}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterOldRef}", txtAndOrOldRef.Text.Replace("'", "''"))

        'And Or Matter Your ref
        If Combo_AndOrYourRef.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterYourRef}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterYourRef}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterYourRef}", txtAndOrYourRef.Text.Replace("'", "''"))

        'And Or Matter User1
        If Combo_AndOrUser1.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterUser1}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterUser1}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterUser1}", txtAndOrUser1.Text.Replace("'", "''"))

        'And Or Matter User2
        If Combo_AndOrUser2.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterUser2}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterUser2}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterUser2}", txtAndOrUser2.Text.Replace("'", "''"))

        'And Or Matter User3
        If Combo_AndOrUser3.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterUser3}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterUser3}", "0")
        End If
        sSQL = sSQL.Replace("{pSearchAndOrMatterUser3}", txtAndOrUser3.Text.Replace("'", "''"))

        'And Or Handler
        Dim ohcItem As HandlerListItem

        ' The handler, department and work type filters take their values from the Code of the
        ' item selected in a list, not from a text box.
        If Combo_AndOrHandler.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterFECode}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterFECode}", "0")
        End If
        ' Reads the selected handler item; the constructor preselected its first entry.
        ohcItem = Combo_AndOrHandlerList.SelectedItem
        sSQL = sSQL.Replace("{pSearchAndOrMatterFECode}", ohcItem.Code.Replace("'", "''"))

        'And Or Dept
        Dim ocdItem As CodeDesc

        If Combo_AndOrDept.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterDept}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterDept}", "0")
        End If
        ' ocdItem is reused, first for the department list and then for the work type list.
        ocdItem = Combo_AndOrDeptList.SelectedItem
        sSQL = sSQL.Replace("{pSearchAndOrMatterDept}", ocdItem.Code.Replace("'", "''"))

        'And Or Work type
        If Combo_AndOrWorkType.SelectedIndex = 0 Then
            sSQL = sSQL.Replace("{pAndOrMatterWType}", "1")
        Else
            sSQL = sSQL.Replace("{pAndOrMatterWType}", "0")
        End If
        ocdItem = Combo_AndOrWorktypeList.SelectedItem
        sSQL = sSQL.Replace("{pSearchAndOrMatterWType}", ocdItem.Code.Replace("'", "''"))

        Dim mle As MatterListEntry

        ' Every column is read with RowItemString. The query result must therefore include all
        ' fifteen column names listed below.
        Dim bOK As Boolean = oConn.GetSQLTable(sSQL)
        If bOK Then
            bOK = oConn.ReadFirst
            While bOK
                mle = New MatterListEntry
                mle.Description = oConn.RowItemString("MatterDescription")
                mle.Address = oConn.RowItemString("ClientAddress")
                mle.ClientCode = oConn.RowItemString("ClientCode")
                mle.Dept = oConn.RowItemString("DepartmentCode")
                mle.DeptDescription = oConn.RowItemString("Department")
                mle.FE = oConn.RowItemString("FeeEarnerCode")
                mle.FEDescription = oConn.RowItemString("FeeEarner")
                mle.Matter = oConn.RowItemString("MatterCode")
                mle.Name = oConn.RowItemString("ClientName")
                mle.OldRef = oConn.RowItemString("OldRef")
                mle.Team = oConn.RowItemString("FeeEarnerTeam")
                mle.TeamDescription = oConn.RowItemString("TeamName")
                mle.User1 = oConn.RowItemString("User1")
                mle.User2 = oConn.RowItemString("User2")
                mle.User3 = oConn.RowItemString("User3")
                ' Items.Count before the Add is the index the new row will get. If several rows
                ' match, the last one is selected; for example, matches at rows 2 and 7 end with
                ' index 7.
                If mle.Matter = gsMatterFoundInSubject Then
                    nMatterIndex = lvMatters.Items.Count
                End If
                lvMatters.Items.Add(mle)
                bOK = oConn.ReadNext
            End While
        End If
        ' Selecting the row raises lvMatters_SelectionChanged, which enables the choice controls.
        ' Scrolling brings the row into view in long result lists.
        If nMatterIndex > -1 Then
            lvMatters.SelectedIndex = nMatterIndex
            lvMatters.ScrollIntoView(lvMatters.Items.Item(nMatterIndex))
        End If

    End Sub

  
    ''' <summary>
    ''' Detects a double click on the header by hand: a second left press less than 2,000,000 ticks
    ''' (0.2 s) after the previous one sets gbHeaderDoubleClicked, and FormHeader_MouseUp acts on
    ''' it. A single press drags the window instead.
    ''' </summary>
    Private Sub FormHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim lnNow As Long = Now.Ticks
            ' If the clock has gone backwards since the last press, the time is stored and the
            ' press is ignored, so a negative gap cannot count as a double click.
            If lnNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnNow
                Exit Sub
            End If
            ' Ticks are 100 ns, so 2,000,000 is 0.2 s. For example, presses 150 ms apart differ by
            ' 1,500,000 ticks and count as a double click, while presses 300 ms apart do not.
            If lnNow - mnLastHeaderLeftButtonDown < 2000000 Then
                gbHeaderDoubleClicked = True
            End If
            mnLastHeaderLeftButtonDown = lnNow
            If Not gbHeaderDoubleClicked Then
                ' DragMove is used only for single presses. A second quick press skips it, so the
                ' following MouseUp can toggle the window state.
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The top-left area only drags the window; it never toggles maximise.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub FormHeader_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseLeftButtonUp
    End Sub

    ''' <summary>
    ''' Acts only after a press that FormHeader_MouseDown marked as a double click. It flips between
    ''' maximised and normal and writes the new state to the registry.
    ''' </summary>
    Private Sub FormHeader_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        If gbHeaderDoubleClicked Then
            If Me.WindowState = Windows.WindowState.Maximized Then
                Me.WindowState = Windows.WindowState.Normal
            Else
                Me.WindowState = Windows.WindowState.Maximized
            End If
            SaveWindowState()
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a row has the same effect as the default option button.
    ''' </summary>
    Private Sub lvMatters_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Toggles maximise just as SizeButton and the header double click do, and saves the result so
    ''' the next window opens the same way.
    ''' </summary>
    Private Sub lblHeader_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    Private Sub lblHeader_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub
  
    ''' <summary>
    ''' Only the main search text is cleared; checkboxes, And/Or fields and list selections keep
    ''' their values for the new search.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        txtSearch.Text = ""
        ListMatters()
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        ListMatters()
    End Sub

    Private Sub txtSearch_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        ' Key.Enter and Key.Return have the same value in WPF, so this runs the search when Enter
        ' is pressed.
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    ''' <summary>
    ''' Makes sure at least one choice is marked Selected, and then returns the highlighted row as
    ''' the result. If no choice is selected, every choice marked DefaultOption becomes selected. If
    ''' that still leaves none, or the list is empty or missing, oChoices is replaced by a single
    ''' "Ok" choice. The choices are updated even when no row is selected.
    ''' </summary>
    Private Sub ProcessSelectedItem()
        Dim bSelected As Boolean = False
        Try
            ' If oChoices was never assigned, this Count call throws. The Catch below then builds
            ' the same one-item "Ok" list.
            If oChoices.Count = 0 Then
                oChoices = New List(Of MatterSearchChoice)
                Dim omsc As MatterSearchChoice
                omsc = New MatterSearchChoice With {.ButtonOption = "Ok", .DefaultOption = True, .Selected = True}
                oChoices.Add(omsc)
            Else
                For Each omsc As MatterSearchChoice In oChoices
                    If omsc.Selected Then
                        bSelected = True
                    End If
                Next
                ' Falls back to the default option; if more than one choice is marked
                ' DefaultOption, all of them become selected.
                If Not bSelected Then
                    For Each omsc As MatterSearchChoice In oChoices
                        If omsc.DefaultOption Then
                            omsc.Selected = True
                            bSelected = True
                        End If
                    Next
                End If
                ' Reaching here means the list has items but none is selected or default, so it is
                ' replaced rather than amended.
                If Not bSelected Then
                    oChoices = New List(Of MatterSearchChoice)
                    Dim omsc As MatterSearchChoice
                    omsc = New MatterSearchChoice With {.ButtonOption = "Ok", .DefaultOption = True, .Selected = True}
                    oChoices.Add(omsc)
                End If
            End If
        Catch ex As Exception
            oChoices = New List(Of MatterSearchChoice)
            Dim omsc As MatterSearchChoice
            omsc = New MatterSearchChoice With {.ButtonOption = "Ok", .DefaultOption = True, .Selected = True}
            oChoices.Add(omsc)
        End Try
        
        Try
            ' TryCast gives Nothing when no row is selected or the item is not a MatterListEntry.
            SelectedItem = TryCast(Me.lvMatters.SelectedItem, MatterListEntry)
        Catch ex As Exception
            SelectedItem = Nothing
            Exit Sub
        End Try
        ' With no row selected, the window stays open and Cancelled stays True.
        If SelectedItem Is Nothing Then
            Exit Sub
        End If
        ' This is the only path that clears Cancelled, and it runs only when a row has been
        ' selected.
        Cancelled = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Enter in the max result box reruns the search, which also saves the new value.
    ''' </summary>
    Private Sub txtMaxResult_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtMaxResult.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the box as an integer or empty. Val reads leading numeric characters, and the text is
    ''' replaced by the integer form. For example, "25abc" becomes "25" and "abc" becomes "0".
    ''' Convert.ToInt32 rounds halves to even, so "12.5" becomes "12" and "13.5" becomes "14". A
    ''' value too large for Int32 throws and clears the box.
    ''' </summary>
    Private Sub txtMaxResult_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtMaxResult.TextChanged
        Dim nValue As Integer
        Dim sText As String
        ' An empty box is left as it is, and ListMatters later treats it as 100.
        If txtMaxResult.Text = "" Then
            Exit Sub
        End If
        sText = txtMaxResult.Text
        Try
            nValue = Convert.ToInt32(Val(sText))
            ' Setting Text raises this handler again, but on that second call the text already
            ' equals nValue.ToString, so no further change happens.
            If txtMaxResult.Text <> nValue.ToString Then
                txtMaxResult.Text = nValue.ToString
                ' Puts the caret at the end, so that typing can continue after the text has been
                ' rewritten.
                txtMaxResult.SelectionStart = txtMaxResult.Text.Length
            End If
        Catch ex As Exception
            ' Clearing the text raises this handler once more, and it then exits at the empty
            ' check.
            txtMaxResult.Text = ""
        End Try

    End Sub

    ''' <summary>
    ''' Each radio button and search checkbox reruns the search as soon as it is clicked.
    ''' </summary>
    Private Sub RAD_CasesRecent_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RAD_CasesRecent.Click
        ListMatters()
    End Sub

    Private Sub RAD_CasesOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RAD_CasesOpen.Click
        ListMatters()
    End Sub

    Private Sub RAD_CasesClosed_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RAD_CasesClosed.Click
        ListMatters()
    End Sub

    Private Sub CBX_ClientName_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_ClientName.Click
        ListMatters()
    End Sub

    Private Sub CBX_CaseCode_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_CaseCode.Click
        ListMatters()
    End Sub

    Private Sub CBX_CaseDesc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_CaseDesc.Click
        ListMatters()
    End Sub

    Private Sub CBX_ClientAddress_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_ClientAddress.Click
        ListMatters()
    End Sub

    Private Sub CBX_OldRef_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_OldRef.Click
        ListMatters()
    End Sub

    Private Sub CBX_User1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CBX_User1.Click
        ListMatters()
    End Sub

    ''' <summary>
    ''' Each And/Or text box searches on Enter instead of on every keystroke.
    ''' </summary>
    Private Sub txtAndOrCaseCode_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrCaseCode.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrCaseDesc_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrCaseDesc.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrClientAddress_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrClientAddress.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrClientName_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrClientName.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrOldRef_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrOldRef.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrUser1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser1.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrUser2_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser2.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrUser3_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrUser3.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    Private Sub txtAndOrYourRef_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtAndOrYourRef.KeyUp
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            ListMatters()
        End If
    End Sub

    ''' <summary>
    ''' Switching between And and Or matters only when its text box has a value, so the search
    ''' reruns only in that case. This handler and the ones below do nothing during construction,
    ''' while gbLoaded is False.
    ''' </summary>
    Private Sub Combo_AndOrCaseCode_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrCaseCode.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrCaseCode.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrCaseDesc_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrCaseDesc.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrCaseDesc.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrClientAddress_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrClientAddress.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrClientAddress.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrClientname_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrClientname.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrClientName.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrOldRef_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrOldRef.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrOldRef.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrUser1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser1.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrUser1.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrUser2_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser2.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrUser2.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrUser3_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrUser3.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrUser3.Text <> "" Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrYourRef_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrYourRef.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If txtAndOrYourRef.Text <> "" Then
            ListMatters()
        End If
    End Sub

    ''' <summary>
    ''' Picking a handler always reruns the search, because the chosen code is sent straight to
    ''' {pSearchAndOrMatterFECode}.
    ''' </summary>
    Private Sub Combo_AndOrHandlerList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrHandlerList.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        ListMatters()
    End Sub

    ''' <summary>
    ''' Switching And/Or for the handler reruns the search only when an entry other than the first
    ''' is selected in the handler list. The department and work type pairs below follow the same
    ''' rule.
    ''' </summary>
    Private Sub Combo_AndOrHandler_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrHandler.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If Combo_AndOrHandlerList.SelectedIndex > 0 Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrDept_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrDept.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If Combo_AndOrDeptList.SelectedIndex > 0 Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrDeptList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrDeptList.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        ListMatters()
    End Sub

    Private Sub Combo_AndOrWorkType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrWorkType.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        If Combo_AndOrWorktypeList.SelectedIndex > 0 Then
            ListMatters()
        End If
    End Sub

    Private Sub Combo_AndOrWorktypeList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Combo_AndOrWorktypeList.SelectionChanged
        If Not gbLoaded Then
            Exit Sub
        End If
        ListMatters()
    End Sub

    ''' <summary>
    ''' Same as btnCancel: the window closes with Cancelled True and SelectedItem unchanged.
    ''' </summary>
    Private Sub xButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The new state is written at once, so it is restored the next time the window loads.
    ''' </summary>
    Private Sub SizeButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' Minimising is not saved; only the maximised or normal state is stored.
    ''' </summary>
    Private Sub MinButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Restores the saved maximised state from software\Evlavel\RALRORIA. It then shows or hides
    ''' the choice grid and the minimise button, and copies oChoices into cboChoice. This runs after
    ''' the caller has set ShowMatterChoices, CanMinimise and oChoices.
    ''' </summary>
    Private Sub AdvancedMatterSearch_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oReg As Microsoft.Win32.RegistryKey = GetRalroRiaRegistryKey()

        ' restore state (if maximized)
        If Not (oReg Is Nothing) AndAlso oReg.GetValue("AdvancedMatterSearch_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        If Not (oReg Is Nothing) Then oReg.Close()

        ' Hidden keeps the grid's layout space while it is not shown.
        If Not ShowMatterChoices Then
            grdMatterChoices.Visibility = Windows.Visibility.Hidden
        Else
            grdMatterChoices.Visibility = Windows.Visibility.Visible
        End If

        If CanMinimise Then
            MinButton.Visibility = Windows.Visibility.Visible
        Else
            MinButton.Visibility = Windows.Visibility.Hidden
        End If

        ' Items go into cboChoice in the same order as oChoices, which ChoiceMade relies on when
        ' it indexes the list.
        cboChoice.Items.Clear()
        Try
            For Each omsc As MatterSearchChoice In oChoices
                cboChoice.Items.Add(omsc)
                ' If several choices are marked DefaultOption, the last one in the list provides
                ' the button caption.
                If omsc.DefaultOption Then
                    btnDefaultOption.Content = omsc.ButtonOption
                End If
            Next
        Catch ex As Exception
            ' Reached when oChoices is Nothing; both choice controls are then hidden.
            btnDefaultOption.Visibility = Windows.Visibility.Hidden
            cboChoice.Visibility = Windows.Visibility.Hidden
        End Try

    End Sub

    ''' <summary>
    ''' Uses the current choice flags; ProcessSelectedItem falls back to the default option when no
    ''' choice is selected.
    ''' </summary>
    Private Sub btnDefaultOption_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDefaultOption.Click
        ProcessSelectedItem()
    End Sub

    Private Sub ChoiceMade(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Finds the choice by position, so it depends on cboChoice holding oChoices in the same
        ' order.
        Dim oChoice As MatterSearchChoice =
            oChoices(cboChoice.SelectedIndex)
        oChoice.Selected = True
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Makes the ticked choice selected and default, and clears DefaultOption on every choice that
    ''' is not selected. Choices that were already selected keep their default flag.
    ''' </summary>
    Private Sub ChoiceMadeCheck(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oChoice As MatterSearchChoice =
            CType(sender.DataContext, MatterSearchChoice)
        oChoice.Selected = True
        oChoice.DefaultOption = True
        For Each o As MatterSearchChoice In oChoices
            If Not o.Selected Then
                o.DefaultOption = False
            End If
        Next
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Marks the choice bound to the pressed button and completes the selection; the default flags
    ''' are left as they are.
    ''' </summary>
    Private Sub ChoiceMadeButton(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oChoice As MatterSearchChoice =
            CType(sender.DataContext, MatterSearchChoice)
        oChoice.Selected = True
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Shows or hides the extra filter grid. Collapsed also gives up its layout space, unlike
    ''' Hidden.
    ''' </summary>
    Private Sub btnExpand_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExpand.Click
        If grdExtraOptions.Visibility = Windows.Visibility.Collapsed Then
            grdExtraOptions.Visibility = Windows.Visibility.Visible
        Else
            grdExtraOptions.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The choice controls work only while a row is selected. The overlay rectangle is shown
    ''' whenever they are disabled.
    ''' </summary>
    Private Sub lvMatters_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvMatters.SelectionChanged
        If lvMatters.SelectedItems.Count = 0 Then
            cboChoice.IsEnabled = False
            btnDefaultOption.IsEnabled = False
            recDisabledChoices.Visibility = Windows.Visibility.Visible
        Else
            ' The dropdown is enabled only when there is more than one choice to pick from, while
            ' the default button works with any selection.
            cboChoice.IsEnabled = (cboChoice.Items.Count > 1)
            btnDefaultOption.IsEnabled = True
            recDisabledChoices.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ' save state (if maximized)
    Private Sub SaveWindowState()
        ' Writes "yes" or "no" under software\Evlavel\RALRORIA; the Loaded handler treats anything
        ' other than "yes" as normal size. Nothing is saved if the key cannot be opened.
        Dim oReg As Microsoft.Win32.RegistryKey = GetRalroRiaRegistryKey()
        If oReg Is Nothing Then Exit Sub
        If Me.WindowState = Windows.WindowState.Maximized Then
            oReg.SetValue("AdvancedMatterSearch_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("AdvancedMatterSearch_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        oReg.Close()
    End Sub

    ''' <summary>
    ''' Opens or creates HKEY_CURRENT_USER\Software\Evlavel\RALRORIA with read and write access. It
    ''' returns Nothing as soon as any level cannot be opened or created. The caller owns the
    ''' returned key and must close it.
    ''' </summary>
    Private Function GetRalroRiaRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oSoftware As Microsoft.Win32.RegistryKey
        Dim oEvlavel As Microsoft.Win32.RegistryKey
        Dim oRALRORIA As Microsoft.Win32.RegistryKey

        oSoftware = Nothing
        Try
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey _
            ("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            ' do nothing
        End Try
        ' Unlike the other registry code in this window, this method also creates Software itself
        ' when opening it fails.
        If oSoftware Is Nothing Then
            Try
                oSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey _
                    ("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oSoftware Is Nothing Then
            Return Nothing
        End If

        oEvlavel = Nothing

        Try
            oEvlavel = oSoftware.OpenSubKey _
                ("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            ' do nothing
        End Try
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey _
                ("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        ' Intermediate keys are closed once their child has been opened, so only the returned key
        ' stays open.
        oSoftware.Close()

        If oEvlavel Is Nothing Then
            Return Nothing
        End If

        oRALRORIA = Nothing
        Try
            oRALRORIA = oEvlavel.OpenSubKey _
                ("RALRORIA", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            ' do nothing
        End Try
        If oRALRORIA Is Nothing Then
            Try
                oRALRORIA = oEvlavel.CreateSubKey _
                ("RALRORIA", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        ' Only the RALRORIA key remains open at this point, and it is handed to the caller.
        oEvlavel.Close()

        If oRALRORIA Is Nothing Then
            Return Nothing
        End If

        Return oRALRORIA
    End Function

End Class
