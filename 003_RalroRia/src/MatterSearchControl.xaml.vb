' Drives a matter search panel. It fills the And/Or selectors once, rebuilds the matter-list SQL
' from the current search values, and schedules list loading through a newly created Windows Forms
' timer before calling ThreadedData.LoadControl2. FillMatterList runs that SQL on a new KHData
' connection and maps each returned row into a MatterListEntry. It returns the shared cached list
' when the same SQL was read less than 30 seconds earlier. State passes through shared values such
' as msMatterListSQL, msLastSQL, mdLastTimeListRead and mdtFillMatterList, so the SQL is rebuilt
' before each load is scheduled.
Imports EvlavelData
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class MatterSearchControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Guards the one-time filling of the And/Or combo boxes. Without it, each LoadControl call
    ''' would append another And/Or pair to every combo.
    ''' </summary>
    Private gbLoaded As Boolean


    ''' <summary>
    ''' Shared by all instances. FillMatterList's 30-second cache check returns it only when it is
    ''' not Nothing.
    ''' </summary>
    Private Shared _matterListEntries As List(Of MatterListEntry)



    ''' <summary>
    ''' When bImmediateLoad is True, clearing ItemsSource makes the later Nothing test pass, so the
    ''' control always re-lists the matters and reloads its data. A plain call re-lists only after a
    ''' cleared search or when no list is bound yet.
    ''' </summary>
    Public Sub LoadControl(bImmediateLoad As Boolean)
        If bImmediateLoad Then
            lvMatters.ItemsSource = Nothing
        End If
        ' Each of the twelve combos gets the items "And" and "Or", with "And" selected as the
        ' default at index 0.
        If gbLoaded = False Then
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
        End If
        gbLoaded = True

        ' The SQL is rebuilt on every call, even when no reload follows, so msMatterListSQL
        ' matches the current search fields.
        msMatterListSQL = SetMatterSearchValues(msSearch, msDefaultMaxResult, Me)

        ' The flag is reset before listing, so one cleared search triggers only one reload.
        If mbSearchCleared Or lvMatters.ItemsSource Is Nothing Then
            mbSearchCleared = False

            ListMatters()

            LoadControlData(bImmediateLoad)
        End If
    End Sub

    Public Sub LoadControl()
        LoadControl(False)
    End Sub

    Public Shared Function FillMatterList(sMatterListSQL As String) As List(Of MatterListEntry)
        Dim bUseColours As Boolean
        Dim oConvertedList As List(Of MatterListEntry)
        Dim oDS As System.Data.DataSet
        Dim oKHData As EvlavelData.KHData
        Dim nFileColourInt As Integer
        Dim sColour As String
        Dim oMLE As MatterListEntry

        ' All four conditions must hold. For example, a second call with identical SQL 12 seconds
        ' after the last read returns the stored list without touching the database. At 30 seconds
        ' or more, or with different SQL, the query runs again.
        If mdLastTimeListRead > Date.MinValue Then
            If DateDiff(DateInterval.Second, mdLastTimeListRead, Date.Now) < 30 Then
                If sMatterListSQL = msLastSQL Then
                    If Not _matterListEntries Is Nothing Then
                        Return _matterListEntries
                    End If
                End If
            End If
        End If

        oKHData = New EvlavelData.KHData
        SetCurrentHandler(oKHData, msCurrentHandler)
        ' A connection that is unusable or not open yields a fresh empty list without updating the
        ' read time or the last SQL, so the next call tries the database again.
        If Not oKHData.UsableConnection Then
            Try
                oKHData.CloseConnection()
            Catch
            End Try
            Try
                oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
            Return New List(Of MatterListEntry)
        End If
        If Not oKHData.ConnectionIsOpen Then
            Try
                oKHData.CloseConnection()
            Catch
            End Try
            Try
                oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
            Return New List(Of MatterListEntry)
        End If

        ' Stamped before the query runs, so the 30-second window counts from the start of this
        ' read whatever the query's outcome.
        mdLastTimeListRead = Date.Now
        msLastSQL = sMatterListSQL

        oConvertedList = New List(Of MatterListEntry)
        bUseColours = True

        If oKHData Is Nothing Then
            Return oConvertedList
        Else
            oDS = Nothing
            Try
                ' Any query exception is swallowed and leaves oDS as Nothing. A database error
                ' therefore reaches the caller as an empty list, the same as no matches.
                oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sMatterListSQL)
            Catch
            End Try

            ' Each empty outcome disposes of the data set and the connection and returns the same
            ' empty list. The empty outcomes are no data set, no tables collection, zero tables,
            ' no rows collection and zero rows.
            If oDS Is Nothing Then
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.dispose()
                Catch
                End Try
                oKHData = Nothing
                Return oConvertedList
            ElseIf oDS.Tables Is Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try

                oKHData = Nothing
                Return oConvertedList
            ElseIf oDS.Tables.Count = 0 Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try

                oKHData = Nothing
                Return oConvertedList
            ElseIf oDS.Tables(0).Rows Is Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try

                oKHData = Nothing
                Return oConvertedList
            ElseIf oDS.Tables(0).Rows.Count = 0 Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Try
                    oKHData.CloseConnection()
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try

                oKHData = Nothing
                Return oConvertedList
            Else
                ' Rows are mapped by column name. A column missing from the result makes the
                ' DataRow indexer throw, and that exception is not caught here.
                For Each oRow As DataRow In oDS.Tables(0).Rows
                    sColour = oRow("FileColour").ToString
                    ' A failure converting FileRGBColour turns bUseColours off for the rest of the
                    ' loop. For example, if the third row's value cannot be converted, that row
                    ' and every later row get -1, even where their own values are valid.
                    Try
                        If bUseColours Then
                            If IsDBNull(oRow("FileRGBColour")) Then
                                nFileColourInt = -1
                            Else
                                nFileColourInt = CInt(oRow("FileRGBColour"))
                            End If
                        Else
                            nFileColourInt = -1
                        End If
                    Catch ex As Exception
                        bUseColours = False
                        nFileColourInt = -1
                    End Try

                    oMLE = New MatterListEntry
                    oMLE.Time = oRow("Time").ToString
                    oMLE.Description = oRow("Description").ToString
                    oMLE.Address = oRow("Address").ToString
                    oMLE.Email = oRow("Email").ToString
                    oMLE.ClientCode = oRow("ClientCode").ToString
                    ' Code columns are paired with description columns: DepartmentCode with Dept,
                    ' FeeCode with Fe, and FeeEarnerTeam with TeamName. The Code column becomes
                    ' the Matter field.
                    oMLE.Dept = oRow("DepartmentCode").ToString
                    oMLE.DeptDescription = oRow("Dept").ToString
                    oMLE.WorkType = oRow("WorkType").ToString
                    oMLE.FE = oRow("FeeCode").ToString
                    oMLE.FEDescription = oRow("Fe").ToString
                    oMLE.Matter = oRow("Code").ToString
                    oMLE.Name = oRow("Name").ToString
                    oMLE.OldRef = oRow("OldRef").ToString
                    oMLE.Team = oRow("FeeEarnerTeam").ToString
                    oMLE.TeamDescription = oRow("TeamName").ToString
                    oMLE.User1 = oRow("User1").ToString
                    oMLE.User2 = oRow("User2").ToString
                    oMLE.User3 = oRow("User3").ToString
                    oMLE.FileColourName = sColour
                    oMLE.FileColourInt = nFileColourInt
                    oMLE.FileColourCode = oRow("BackgroundColour").ToString

                    oConvertedList.Add(oMLE)
                Next
                ' The data set and the connection are released only after every row has been
                ' copied into plain MatterListEntry objects, so the returned list does not depend
                ' on either of them.
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Try
                    oKHData.CloseConnection()
                Catch
                End Try

                Try
                    oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing

                Return oConvertedList
            End If
        End If
    End Function

    ''' <summary>
    ''' Any existing fill timer is stopped and disposed rather than reused, so only the newest timer
    ''' remains pending. Stop and Dispose failures are ignored so that a new timer is always
    ''' created.
    ''' </summary>
    Private Sub ListMatters()
        msMatterListSQL = SetMatterSearchValues(msSearch, msDefaultMaxResult, Me)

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

        mdtFillMatterList = New System.Windows.Forms.Timer
        ' The first fill waits 200 ms and later fills wait 15000 ms. The flag itself is not
        ' changed here.
        If mbFirstTimeFillMatterList Then
            mdtFillMatterList.Interval = 200
        Else
            mdtFillMatterList.Interval = 15000
        End If
        mdtFillMatterList.Start()
        ThreadedData.LoadControl2()
    End Sub

    ''' <summary>
    ''' Follows the same sequence as ListMatters but with a fixed 10 ms interval, whatever the value
    ''' of mbFirstTimeFillMatterList.
    ''' </summary>
    Private Sub ListMattersImmediate()
        msMatterListSQL = SetMatterSearchValues(msSearch, msDefaultMaxResult, Me)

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

        mdtFillMatterList = New System.Windows.Forms.Timer
        mdtFillMatterList.Interval = 10
        mdtFillMatterList.Start()
        ThreadedData.LoadControl2()
    End Sub

    ''' <summary>
    ''' Builds the SQL with Nothing in place of a control. Both ByRef arguments go straight to
    ''' SetMatterSearchValues, so any change it makes to them reaches this method's caller.
    ''' </summary>
    Private Shared Function SetDefaultMatterSearchValues(ByRef sSearch As String, ByRef sDefaultMaxResult As String) As String
        Return SetMatterSearchValues(sSearch, sDefaultMaxResult, Nothing)
    End Function


End Class
