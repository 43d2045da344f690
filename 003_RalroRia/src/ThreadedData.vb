' Loads lookup data and matter lists from the database on background STA threads, then hands the
' results back to the thread that asked for them through that thread's Dispatcher. LoadControl2
' starts DoLoadControl2, which fills the shared prompt strings and the handler, department and
' work type tables. FillMatterList starts DoFillMatterList, which runs the given SQL and turns
' each row into a MatterListEntry. Each public sub runs at most one worker of its kind at a time.
' Each worker clears its thread field and raises its event through BeginInvoke. A worker that
' fails to connect or query exits without raising its event.
Imports System.Threading
Imports System.Windows.Threading
Imports EvlavelData

Class ThreadedData

#Region "Variables"
#Region "Bound data"
	''' <summary>
	''' While msUserPrompt1 is Nothing the prompts count as not loaded. DoLoadControl2 sets all four
	''' strings to String.Empty before querying, so even a failed query marks them as loaded and it
	''' is not retried.
	''' </summary>
	Public Shared msUserPrompt1 As String = Nothing
	Public Shared msUserPrompt2 As String = Nothing
	Public Shared msUserPrompt3 As String = Nothing
	Public Shared msYourRef As String = String.Empty
	''' <summary>
	''' Each table stays Nothing if its query throws or returns no table, so a later DoLoadControl2
	''' run fetches only the tables still missing.
	''' </summary>
	Public Shared moDTHandler As DataTable = Nothing
	Public Shared moDTDept As DataTable = Nothing
	Public Shared moDTWork As DataTable = Nothing
#End Region 'Bound data

#Region "Threading"
	''' <summary>
	''' Starts are gated on IsAlive as well as Nothing. A worker that has ended but whose field is
	''' not yet cleared, or that exited early and never cleared it, does not block a new start.
	''' </summary>
	Private Shared moLoadControlThread As Thread = Nothing
	Private Shared moFillMatterListThread As Thread = Nothing
#End Region 'Threading

#Region "More complex things"
	''' <summary>
	''' Both are written only after the connection checks pass and before the matter list query
	''' runs, so they record the attempt even when that query fails.
	''' </summary>
	Private Shared mdLastTimeListRead As DateTime = DateTime.MinValue
	Private Shared msLastSQL As String = String.Empty
#End Region 'More complex things
#End Region 'Variables

	''' <summary>
	''' Kicked off once from MatterSearchControl as an App starts to get relevant info asynchronously and then bung into vars
	''' </summary>
	Private Shared Sub DoLoadControl2(oDispatcher As Dispatcher)
		Globals.ReadSettings()
		Dim oData As New KHData
		Globals.SetCurrentHandler(oData, MatterSearchControl.msCurrentHandler)

		' These early exits raise no Control2Loaded, so callers waiting on the event get no
		' signal.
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
			Exit Sub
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
			Exit Sub
		End If

		' The SQL text for each lookup is read by name from the RalroRia.SQL resources embedded in
		' this assembly.
		Dim oResourceManager As New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())
		If msUserPrompt1 Is Nothing Then
			Dim oUPDS As DataSet = Nothing
			msUserPrompt1 = String.Empty
			msUserPrompt2 = String.Empty
			msUserPrompt3 = String.Empty
			msYourRef = String.Empty
			Try
				oUPDS = oData.FillDataSetFromStatementWithoutTransaction(oResourceManager.GetString("UserPrompts"))
			Catch
			End Try
			If Not oUPDS Is Nothing Then
				If Not oUPDS.Tables Is Nothing AndAlso
				  oUPDS.Tables.Count > 0 AndAlso
				  Not oUPDS.Tables(0).Rows Is Nothing AndAlso
				  oUPDS.Tables(0).Rows.Count > 0 Then
					With oUPDS.Tables(0).Rows(0)
						' Colons are stripped from each label, so a stored "Ref:" becomes "Ref". A
						' DBNull column leaves the String.Empty set above.
						If Not IsDBNull(.Item("UserPrompt1")) Then msUserPrompt1 = .Item("UserPrompt1").ToString.Replace(":", String.Empty)
						If Not IsDBNull(.Item("UserPrompt2")) Then msUserPrompt2 = .Item("UserPrompt2").ToString.Replace(":", String.Empty)
						If Not IsDBNull(.Item("UserPrompt3")) Then msUserPrompt3 = .Item("UserPrompt3").ToString.Replace(":", String.Empty)
						If Not IsDBNull(.Item("YourRef")) Then msYourRef = .Item("YourRef").ToString.Replace(":", String.Empty)
					End With
				End If
				Try
					oUPDS.Dispose()
				Catch
				End Try
				oUPDS = Nothing
			End If
		End If

		If moDTHandler Is Nothing Then
			Dim oHandlerDS As DataSet = Nothing
			Try
				oHandlerDS = oData.FillDataSetFromStatementWithoutTransaction(oResourceManager.GetString("HandlerList"))
			Catch
			End Try
			If Not oHandlerDS Is Nothing Then
				' Only the first table is kept. Its reference is held after the DataSet that
				' contained it is disposed.
				If Not oHandlerDS.Tables Is Nothing AndAlso oHandlerDS.Tables.Count > 0 Then moDTHandler = oHandlerDS.Tables(0)
				Try
					oHandlerDS.Dispose()
				Catch
				End Try
				oHandlerDS = Nothing
			End If
		End If

		If moDTDept Is Nothing Then
			Dim oDeptDS As DataSet = Nothing
			Try
				oDeptDS = oData.FillDataSetFromStatementWithoutTransaction(oResourceManager.GetString("Departments"))
			Catch
			End Try
			If Not oDeptDS Is Nothing Then
				If Not oDeptDS.Tables Is Nothing AndAlso oDeptDS.Tables.Count > 0 Then moDTDept = oDeptDS.Tables(0)
				Try
					oDeptDS.Dispose()
				Catch
				End Try
				oDeptDS = Nothing
			End If
		End If

		If moDTWork Is Nothing Then
			Dim oWorkDS As DataSet = Nothing
			Try
				oWorkDS = oData.FillDataSetFromStatementWithoutTransaction(oResourceManager.GetString("WTWorkTypes"))
			Catch
			End Try
			If Not oWorkDS Is Nothing Then
				If Not oWorkDS.Tables Is Nothing AndAlso oWorkDS.Tables.Count > 0 Then moDTWork = oWorkDS.Tables(0)
				Try
					oWorkDS.Dispose()
				Catch
				End Try
				oWorkDS = Nothing
			End If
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
		' Both callbacks are queued at the same priority, so the thread field is cleared before
		' Control2Loaded handlers run on the dispatcher thread.
		oDispatcher.BeginInvoke(New VoidCallback(Sub()
													 moLoadControlThread = Nothing
												 End Sub), DispatcherPriority.Normal)
		oDispatcher.BeginInvoke(New VoidCallback(Sub() RaiseEvent Control2Loaded()), DispatcherPriority.Normal)

	End Sub

	Private Shared Sub DoFillMatterList(sMatterListSQL As String, oDispatcher As Dispatcher)
		Dim oData As New KHData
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
			Exit Sub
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
			Exit Sub
		End If

		' A call while a list load is running never reaches here, because FillMatterList drops it.
		mdLastTimeListRead = DateTime.Now
		msLastSQL = sMatterListSQL
		Dim oMLEs As New List(Of MatterListEntry)

		If Not oData Is Nothing Then
			Dim oDS As DataSet = Nothing
			Try
				oDS = oData.FillDataSetFromStatementWithoutTransaction(sMatterListSQL)
			Catch
			End Try
			' None of these four branches raises MatterListLoaded. A table with zero rows goes to
			' the Else branch instead and raises the event with an empty list.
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
			ElseIf oDS.Tables Is Nothing Then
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
				Exit Sub
			ElseIf oDS.Tables.Count = 0 Then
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
				Exit Sub
			ElseIf oDS.Tables(0).Rows Is Nothing Then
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
				Exit Sub
			Else
				Dim bUseColours As Boolean = True
				' bUseColours stays True only until a FileRGBColour value fails to convert. After
				' that, every later row gets -1 without trying. A DBNull value also gives -1
				' but does not stop later rows.
				For Each oRow As DataRow In oDS.Tables(0).Rows
					' FileColour is read with ToString, so a DBNull value gives an empty name.
					Dim sFileColourName As String = oRow.Item("FileColour").ToString
					Dim iFileColour As Integer
					Try
						If bUseColours Then
							If IsDBNull(oRow.Item("FileRGBColour")) Then
								iFileColour = -1
							Else
								' A value that cannot convert to Integer, such as non-numeric
								' text, lands in the Catch and turns colour conversion off for the
								' rest of the rows.
								iFileColour = CType(oRow.Item("FileRGBColour"), Integer)
							End If
						Else
							iFileColour = -1
						End If
					Catch ex As Exception
						bUseColours = False
						iFileColour = -1
					End Try
					Dim oMLE As New MatterListEntry
					' Each column goes through ToString, so DBNull fields become empty strings. A
					' column name missing from the result throws outside any Try and ends the
					' worker.
					oMLE.Time = oRow.Item("Time").ToString
					oMLE.Description = oRow.Item("Description").ToString
					oMLE.Address = oRow.Item("Address").ToString
					oMLE.Email = oRow.Item("Email").ToString
					oMLE.ClientCode = oRow.Item("ClientCode").ToString
					oMLE.Dept = oRow.Item("DepartmentCode").ToString
					oMLE.DeptDescription = oRow.Item("Dept").ToString
					oMLE.WorkType = oRow.Item("WorkType").ToString
					oMLE.FE = oRow.Item("FeeCode").ToString
					oMLE.FEDescription = oRow.Item("Fe").ToString
					oMLE.Matter = oRow.Item("Code").ToString
					oMLE.Name = oRow.Item("Name").ToString
					oMLE.OldRef = oRow.Item("OldRef").ToString
					oMLE.Team = oRow.Item("FeeEarnerTeam").ToString
					oMLE.TeamDescription = oRow.Item("TeamName").ToString
					oMLE.User1 = oRow.Item("User1").ToString
					oMLE.User2 = oRow.Item("User2").ToString
					oMLE.User3 = oRow.Item("User3").ToString

					oMLE.FileColourName = sFileColourName
					oMLE.FileColourInt = iFileColour
					' FileColourCode comes from BackgroundColour and is kept as text, apart from
					' the integer colour above.
					oMLE.FileColourCode = oRow.Item("BackgroundColour").ToString

					oMLEs.Add(oMLE)
				Next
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

				oDispatcher.BeginInvoke(New VoidCallback(Sub()
															 moFillMatterListThread = Nothing
														 End Sub), DispatcherPriority.Normal)
				' oMLEs is fully built before this point and the worker does not touch it
				' afterwards. Handlers receive it on the dispatcher thread.
				oDispatcher.BeginInvoke(New VoidCallback(Sub() RaiseEvent MatterListLoaded(oMLEs)), DispatcherPriority.Normal)
			End If
		End If
	End Sub

#Region "Event handling"
	''' <summary>
	''' The events are Shared, so every subscriber receives every raise, whichever caller started
	''' the load.
	''' </summary>
	Public Delegate Sub Control2LoadedEventHandler()
	Public Shared Event Control2Loaded As Control2LoadedEventHandler
	Public Delegate Sub MatterListLoadedEventHandler(oMLEs As List(Of MatterListEntry))
	Public Shared Event MatterListLoaded As MatterListLoadedEventHandler
#End Region 'Event handling

#Region "Public subs"
	Public Shared Sub LoadControl2()
		' Once loaded, the event is raised at once on the calling thread rather than through
		' the dispatcher. While a load still runs, the event it raises when done answers this call.
		If Not msUserPrompt1 Is Nothing AndAlso (moLoadControlThread Is Nothing OrElse Not moLoadControlThread.IsAlive) Then
			RaiseEvent Control2Loaded()
		ElseIf moLoadControlThread Is Nothing OrElse Not moLoadControlThread.IsAlive Then
			' The dispatcher is captured on the calling thread. That thread must run a dispatcher
			' loop, or the BeginInvoke callbacks that clear the field and raise the event never
			' run.
			Dim oDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
			moLoadControlThread = New Thread(Sub() DoLoadControl2(oDispatcher))
			' The apartment state must be set before Start. The worker runs as STA.
			moLoadControlThread.SetApartmentState(System.Threading.ApartmentState.STA)
			moLoadControlThread.Start()
		End If
	End Sub

	Public Shared Sub FillMatterList(sMatterListSQL As String)
		' A call made while a fill is still alive is dropped, not queued. Its SQL is never run,
		' and no MatterListLoaded answers it.
		If moFillMatterListThread Is Nothing OrElse Not moFillMatterListThread.IsAlive Then
			Dim oDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
			moFillMatterListThread = New Thread(Sub() DoFillMatterList(sMatterListSQL, oDispatcher))
			moFillMatterListThread.SetApartmentState(System.Threading.ApartmentState.STA)
			moFillMatterListThread.Start()
		End If
	End Sub
#End Region 'Public subs
End Class
