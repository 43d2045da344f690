''' <summary>
''' Shows handler rows read from the database in a list view and reports a double-clicked row to
''' listeners. FillHandlerlist loads the rows through an SQL statement stored in the assembly's
''' resources and preselects the caller's current handler. The double-click handler then raises
''' HandlerSelected with the clicked row's HandlerListItem.
''' </summary>
Public Class HandlerListview
  Inherits System.Windows.Controls.UserControl


  ''' <summary>
  ''' Event raised when user selects handler in handler list via mouse double click.
  ''' </summary>
  Public Event HandlerSelected(ByVal oItem As HandlerListItem)
  ''' <summary>
  ''' Returns listview control.
  ''' </summary>
  Public ReadOnly Property MyListView As System.Windows.Controls.ListView
    Get
      Return Me.lvItems
    End Get
  End Property
  ''' <summary>
  ''' Returns gridview control.
  ''' </summary>
  Public ReadOnly Property MyView As System.Windows.Controls.GridView
    Get
      Return Me.gItemsView
    End Get
  End Property
  ''' <summary>
  ''' Fill this userControl with information from the database.
  ''' </summary>
  Public Sub FillHandlerlist(ByVal sCurrentHandler As String)
    Dim res As System.Resources.ResourceManager = Nothing

    Try
      ' The query text is not in code; it is read from the "RalroRia.SQL" resource set under the
      ' key "AllHandlerList".
      res = New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly())
    Catch : End Try

    If res Is Nothing Then
      lvItems.ItemsSource = Nothing
      Exit Sub
    End If

    Dim data As EvlavelData.KHData = Nothing

    Try
      data = New EvlavelData.KHData
    Catch : End Try
    Dim rs As DataSet = Nothing
    Dim lstItems As New List(Of HandlerListItem)
    Dim oCurrentHandlerListItem As HandlerListItem = Nothing

    If data IsNot Nothing Then
      Try
        ' If creating the connection or running the query fails, rs stays Nothing, so the list is
        ' bound to an empty collection instead of throwing.
        rs = data.FillDataSetFromStatementWithoutTransaction(res.GetString("AllHandlerList"))
      Catch : End Try
    End If
    If rs IsNot Nothing Then
      If rs.Tables IsNot Nothing _
          AndAlso rs.Tables.Count > 0 _
          AndAlso rs.Tables(0).Rows IsNot Nothing Then

        For Each dr As DataRow In rs.Tables(0).Rows
          Dim oListItem As New HandlerListItem
          oListItem.Code = dr("Code").ToString
          oListItem.Description = dr("Description").ToString
          oListItem.Team = dr("Team").ToString
          lstItems.Add(oListItem)
          ' The match ignores case and surrounding spaces, so " abc " selects row "ABC". If
          ' several rows match, the last one wins. sCurrentHandler must not be Nothing once rows
          ' are returned.
          If oListItem.Code.Trim.ToLower = sCurrentHandler.Trim.ToLower Then
            oCurrentHandlerListItem = oListItem
          End If
        Next
      End If
      Try
        rs.Dispose()
      Catch : End Try
      rs = Nothing
    End If
    res = Nothing

    If data IsNot Nothing Then
      Try
        data.Dispose()
      Catch : End Try
    End If

    ' Selection is set after ItemsSource, so the chosen item already belongs to the bound list.
    lvItems.ItemsSource = lstItems
    If oCurrentHandlerListItem IsNot Nothing Then
      lvItems.SelectedItem = oCurrentHandlerListItem
    End If
  End Sub
  ''' <summary>
  ''' Handles double click in list, raising handlerselected event.
  ''' </summary>
  Private Sub lvItems_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvItems.MouseDoubleClick
    ' OriginalSource is the clicked visual element and is read late-bound. The event fires only
    ' when that element has a DataContext property holding a HandlerListItem, as the elements
    ' inside a row do.
    If e IsNot Nothing _
        AndAlso e.OriginalSource IsNot Nothing _
        AndAlso e.OriginalSource.GetType IsNot Nothing _
        AndAlso e.OriginalSource.GetType.GetProperty("DataContext") IsNot Nothing _
        AndAlso TypeOf e.OriginalSource.DataContext Is HandlerListItem Then


      Try
        ' Exceptions thrown by subscribers to HandlerSelected are swallowed here.
        RaiseEvent HandlerSelected(e.OriginalSource.DataContext)
      Catch : End Try
    End If
  End Sub

End Class
