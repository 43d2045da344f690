' A dialog that lists one matter's documents of a given file extension, narrows them as the user
' types, and returns one chosen document with a required version comment. The constructor loads
' the full list into moDocs once, and DoDocumentSearch filters that cached list into lvDocs at
' startup and on every search-text change. Cancelled starts True, and only a validated OK sets it
' False, so callers read Cancelled, SelectedDocument and VersionComment after the window closes.
' Window_Loaded builds the FormHandler for the header controls before AfterLoad clears the
' sub-header.
Imports EvlavelData
Imports ComponentLogon
Imports KHDocumentClassControls
Imports KHCommonControls
Imports KHDocFolderTree
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class MatterSearchSelectDocWindow
    Private msHandler As String
    Private gbLoaded As Boolean
    Property SelectedDocument As DocumentListItem
    Property VersionComment As String

    Property CanMinimise As Boolean = False

    Private mbInitialising As Boolean
    Private msDocumentExtension As String


    ''' <summary>
    ''' Every document for the matter and extension, fetched once in the constructor; searches
    ''' filter this list without querying again, and an empty search returns this same list object.
    ''' </summary>
    Private moDocs As List(Of DocumentListItem)

    ''' <summary>
    ''' Set True in the constructor, so closing by the X button, Cancel or the window frame reports
    ''' cancellation.
    ''' </summary>
    Public Property Cancelled As Boolean


    Private oFormHandler As FormHandler
    Public Sub HandleCancel()

    End Sub

    Public Sub HandleAccepted()

    End Sub


    Private Sub AfterLoad()

        FormSubHeaderCaption.Content = ""

    End Sub

    Public Sub New(ByVal oMatter As MatterListEntry, ByVal sHandler As String, ByVal sDocumentExtension As String)

        InitializeComponent()

        Me.Title = "Advanced " & Globals.MatterLabel & " Search"

        msHandler = sHandler

        ' Makes the first Activated event force a render pass.
        mbInitialising = True
        Cancelled = True

        ' The extension is upper-cased before the lookup, and ToUpper throws if the caller passes
        ' Nothing.
        msDocumentExtension = sDocumentExtension.ToUpper
        Dim SQLScripts As System.Resources.ResourceManager = New System.Resources.ResourceManager("RalroRia.SQL", System.Reflection.Assembly.GetExecutingAssembly)



        moDocs = DocumentListItem.ListDocumentsForExtension(oMatter.Matter, msDocumentExtension)
        ' The first binding goes through the search so any text already in the search box is
        ' applied, while an empty box shows the full list.
        lvDocs.ItemsSource = DoDocumentSearch()

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean)

    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        oFormHandler = New FormHandler(Me, FormHeaderCaption, SizeButtonImg, FormHeader, FormSubHeaderCaption, FormTopLeft, xButton, SizeButton, Nothing)
        Call AfterLoad()
    End Sub
    Public Sub SaveWindowState()

    End Sub

    Private Sub xTheButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xTheButton.Click
        Me.KillMyTimers(True)

        Try
            Cancelled = True
        Catch ex As Exception
        End Try

        Try
            Me.HandleCancel()
        Catch ex As Exception
        End Try

        Me.Close()

    End Sub

    Private Sub Window_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If mbInitialising Then
            ' Invoking an empty delegate at Render priority blocks until the dispatcher reaches
            ' that priority, letting the window paint once; clearing the flag limits this to the
            ' first activation.
            Me.Dispatcher.Invoke(Sub() Globals.DummySub(), System.Windows.Threading.DispatcherPriority.Render)
            mbInitialising = False
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        ' Whitespace-only comments are rejected, but the untrimmed text is what gets stored.
        If txtVersionComment.Text.Trim = "" Then
            MsgBox("Please enter a Version Comment", vbInformation, "Cannot save to Case".Replace("Case", Globals.CaseLabel))
            Exit Sub
        Else
            VersionComment = txtVersionComment.Text
        End If

        If lvDocs.SelectedItems Is Nothing Then
            MsgBox("Please select a Document", vbInformation, "Cannot save to Case".Replace("Case", Globals.CaseLabel))
            Exit Sub
        End If

        ' Rejects both no selection (Count 0) and more than one selected item, so SelectedItem
        ' below is the single chosen row.
        If lvDocs.SelectedItems.Count <> 1 Then
            MsgBox("Please select a Document", vbInformation, "Cannot save to Case".Replace("Case", Globals.CaseLabel))
            Exit Sub
        End If


        SelectedDocument = lvDocs.SelectedItem

        ' Cleared only after both checks pass, which is what tells the caller the selection is
        ' valid.
        Cancelled = False

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        Cancelled = True

        Me.Close()

    End Sub

    Private Sub lvDocs_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvDocs.MouseDoubleClick

        Dim oDocument As DocumentListItem = Nothing

        Try
            oDocument = TryCast(e.OriginalSource.DataContext, DocumentListItem)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Keeps documents whose DocumentName, FilePath, Source or DocumentClass contains the trimmed
    ''' search text, ignoring case under the current culture. Fields are tried in that order and the
    ''' rest are skipped after a hit, so "lease" keeps a document named "Lease Agreement" at index 0
    ''' without checking its path.
    ''' </summary>
    Private Function DoDocumentSearch() As List(Of DocumentListItem)

        Dim sDocumentSearchText As String = ""
        ' If the text box cannot be read, the search stays empty and the full list is returned.
        Try
            sDocumentSearchText = txtDocumentSearch.Text.Trim
        Catch
        End Try

        If sDocumentSearchText = "" Then
            Return moDocs
        Else
            Dim oDoclist As New List(Of DocumentListItem)
            For Each oDoc As DocumentListItem In moDocs

                Dim bMatchesSearch As Boolean = False

                ' Each field has its own Try, so a field that makes IndexOf throw, such as
                ' Nothing, only counts as no match instead of dropping the whole search.
                Try
                    If oDoc.DocumentName.IndexOf(sDocumentSearchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bMatchesSearch = True
                    End If
                Catch
                End Try

                If bMatchesSearch = False Then
                    Try
                        If oDoc.FilePath.IndexOf(sDocumentSearchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            bMatchesSearch = True
                        End If
                    Catch
                    End Try
                End If

                If bMatchesSearch = False Then
                    Try
                        If oDoc.Source.IndexOf(sDocumentSearchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            bMatchesSearch = True
                        End If
                    Catch
                    End Try
                End If

                If bMatchesSearch = False Then
                    Try
                        If oDoc.DocumentClass.IndexOf(sDocumentSearchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            bMatchesSearch = True
                        End If
                    Catch
                    End Try
                End If

                If bMatchesSearch = True Then
                    oDoclist.Add(oDoc)
                End If

            Next

            Return oDoclist

        End If

    End Function


    Private Sub txtDocumentSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtDocumentSearch.TextChanged
        ' The list is rebuilt and rebound on every keystroke, and rebinding replaces the current
        ' selection.
        lvDocs.ItemsSource = DoDocumentSearch()
    End Sub
End Class
