' Stand-in for the maker's KHDocFolderTree library: a WPF control showing the document folders of one matter
' (KeyValue) as a tree. The host hands the folders back through the GetTreeView event as a DataSet whose first
' table has one row per folder: ID, ParentID (0 or NULL for a top folder), Name and, optionally, ImageID (an
' uploaded folder icon, fetched from the host through GetFolderIcon). One folder is selected at a time; in
' multi-select mode folders are ticked. MultiSelect lists the chosen folders as
' <selectedfolders><folder id="" name="" path=""/>...</selectedfolders>.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Xml

Namespace KHDocFolderTree
    Public Enum DocFolderMaintenanceMode
        None
    End Enum

    Public Class DocFolderControl
        Inherits UserControl

        Public Event GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet)
        Public Event GetFolderIcon(nID As Integer, ByRef oImg() As Byte)
        ' Raised when a folder gets a new icon, which only folder maintenance does; this stand-in has none.
        Public Event StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer)
        Public Event MultiSelectChanged()
        Public Event SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)

        ' The matter whose folders are shown, and the folder to select on the next load (0 = the first one).
        Public Property KeyValue As String = ""
        Public Property FolderID As Integer

        Private WithEvents moTree As New TreeView
        Private mbMultiSelectMode As Boolean
        Private mbStartExpanded As Boolean

        ' What a tree item stands for; its tick box shows only in multi-select mode.
        Private Class FolderNode
            Public nID As Integer
            Public sName As String
            Public oCheck As CheckBox
        End Class

        Public Sub New()
            Content = moTree
        End Sub

        Public Property MultiSelectMode As Boolean
            Get
                Return mbMultiSelectMode
            End Get
            Set(value As Boolean)
                mbMultiSelectMode = value
                For Each oItem As TreeViewItem In AllItems(moTree.Items)
                    CType(oItem.Tag, FolderNode).oCheck.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
                Next
            End Set
        End Property

        ' The ticked folders in multi-select mode, else the selected folder.
        Public ReadOnly Property MultiSelect As XmlDocument
            Get
                Dim oDoc As New XmlDocument
                Dim oRoot As XmlElement = oDoc.AppendChild(oDoc.CreateElement("selectedfolders"))
                For Each oItem As TreeViewItem In AllItems(moTree.Items)
                    Dim oNode As FolderNode = oItem.Tag
                    If If(mbMultiSelectMode, oNode.oCheck.IsChecked = True, oItem.IsSelected) Then
                        Dim oFolder As XmlElement = oRoot.AppendChild(oDoc.CreateElement("folder"))
                        oFolder.SetAttribute("id", oNode.nID.ToString)
                        oFolder.SetAttribute("name", oNode.sName)
                        oFolder.SetAttribute("path", FolderPath(oItem))
                    End If
                Next
                Return oDoc
            End Get
        End Property

        ' Folders loaded from now on open with their sub-folders shown.
        Public Sub SetStartExpanded()
            mbStartExpanded = True
        End Sub

        Public Sub Clear()
            moTree.Items.Clear()
        End Sub

        ' Asks the host for the folders of KeyValue, rebuilds the tree and selects FolderID (or the first folder).
        Public Sub ReloadTreeview()
            Dim oDS As DataSet = Nothing
            Clear()
            RaiseEvent GetTreeView(DocFolderMaintenanceMode.None, KeyValue, FolderID, oDS)
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 Then Return

            Dim oTable As DataTable = oDS.Tables(0)
            Dim oItems As New Dictionary(Of Integer, TreeViewItem)
            For Each oRow As DataRow In oTable.Rows
                oItems(CInt(oRow("ID"))) = NewItem(oRow, oTable.Columns.Contains("ImageID"))
            Next
            For Each oRow As DataRow In oTable.Rows
                Dim nID As Integer = CInt(oRow("ID"))
                Dim nParent As Integer = If(IsDBNull(oRow("ParentID")), 0, CInt(oRow("ParentID")))
                If nParent <> nID AndAlso oItems.ContainsKey(nParent) Then
                    oItems(nParent).Items.Add(oItems(nID))
                Else
                    moTree.Items.Add(oItems(nID))
                End If
            Next

            Dim oSelect As TreeViewItem = Nothing
            If Not oItems.TryGetValue(FolderID, oSelect) AndAlso moTree.Items.Count > 0 Then oSelect = moTree.Items(0)
            If oSelect IsNot Nothing Then
                Dim oParent As TreeViewItem = TryCast(oSelect.Parent, TreeViewItem)
                Do While oParent IsNot Nothing
                    oParent.IsExpanded = True
                    oParent = TryCast(oParent.Parent, TreeViewItem)
                Loop
                oSelect.IsSelected = True
            End If
        End Sub

        Private Function NewItem(oRow As DataRow, bHasImage As Boolean) As TreeViewItem
            Dim oNode As New FolderNode With {.nID = CInt(oRow("ID")), .sName = oRow("Name").ToString}
            oNode.oCheck = New CheckBox With {.VerticalAlignment = VerticalAlignment.Center,
                .Visibility = If(mbMultiSelectMode, Visibility.Visible, Visibility.Collapsed)}
            AddHandler oNode.oCheck.Click, Sub() RaiseEvent MultiSelectChanged()

            Dim oHeader As New StackPanel With {.Orientation = Orientation.Horizontal}
            oHeader.Children.Add(oNode.oCheck)
            If bHasImage AndAlso Not IsDBNull(oRow("ImageID")) AndAlso CInt(oRow("ImageID")) > 0 Then
                Dim oImg() As Byte = Nothing
                RaiseEvent GetFolderIcon(CInt(oRow("ImageID")), oImg)
                If oImg IsNot Nothing AndAlso oImg.Length > 0 Then
                    Try
                        Dim oBitmap As New BitmapImage
                        oBitmap.BeginInit()
                        oBitmap.CacheOption = BitmapCacheOption.OnLoad
                        oBitmap.StreamSource = New IO.MemoryStream(oImg)
                        oBitmap.EndInit()
                        oHeader.Children.Add(New Image With {.Source = oBitmap, .Width = 16, .Height = 16, .Margin = New Thickness(2, 0, 2, 0)})
                    Catch
                        ' An icon that can't be read is left out.
                    End Try
                End If
            End If
            oHeader.Children.Add(New TextBlock With {.Text = oNode.sName, .Margin = New Thickness(2, 0, 0, 0)})
            Return New TreeViewItem With {.Header = oHeader, .Tag = oNode, .IsExpanded = mbStartExpanded}
        End Function

        ' Every item of the tree, depth first.
        Private Function AllItems(oItems As ItemCollection) As List(Of TreeViewItem)
            Dim oAll As New List(Of TreeViewItem)
            For Each oItem As TreeViewItem In oItems
                oAll.Add(oItem)
                oAll.AddRange(AllItems(oItem.Items))
            Next
            Return oAll
        End Function

        ' The names from the top folder down to this one, joined by "\".
        Private Function FolderPath(oItem As TreeViewItem) As String
            Dim sPath As String = CType(oItem.Tag, FolderNode).sName
            Dim oParent As TreeViewItem = TryCast(oItem.Parent, TreeViewItem)
            Do While oParent IsNot Nothing
                sPath = CType(oParent.Tag, FolderNode).sName & "\" & sPath
                oParent = TryCast(oParent.Parent, TreeViewItem)
            Loop
            Return sPath
        End Function

        Private Sub moTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles moTree.SelectedItemChanged
            Dim oItem As TreeViewItem = TryCast(moTree.SelectedItem, TreeViewItem)
            If oItem Is Nothing Then Return
            Dim oNode As FolderNode = oItem.Tag
            FolderID = oNode.nID
            RaiseEvent SelectedFolderChanged(oNode.nID, oNode.sName, FolderPath(oItem))
        End Sub
    End Class
End Namespace
