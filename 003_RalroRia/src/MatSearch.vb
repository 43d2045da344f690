' Opens the matter search dialogs for a calling application and hands back what the user picked
' through ByRef arguments. Each public method builds its window, attaches it to an owner given as
' a WPF window or a native handle, and shows it modally. It then copies Cancelled and the
' selections out, clearing outputs on cancel. While the advanced search dialog is open, it is held
' in a WithEvents field so that its RequestAction events are raised again from this class.
Imports System.Xml
Imports System.Windows.Window
Imports System.Windows

Public Class MatSearch

#Region "Save As Version attribute"
  'public attribute to tell framework we are saving as version
  Public Property SaveAsVersion As Boolean


#End Region
  ''' <summary>
  ''' This is set only while AdvancedMatterSearchForFramework has its dialog open. RequestAction
  ''' from that window reaches DoRequestAction during that time and not afterwards.
  ''' </summary>
  Private WithEvents moAdvancedSearchWindow As RalroRia.AdvancedMatterSearchWindow
  ''' <summary>
  ''' Event to make request for action back to calling application.
  ''' </summary>
  Public Event RequestAction(ByVal sActionRequest As String)

  Public Sub DoRequestAction(ByVal sActionRequest As String) Handles moAdvancedSearchWindow.RequestAction
    RaiseEvent RequestAction(sActionRequest)
  End Sub

  Public Sub SelectMatterForSaveAsVersion(nOwner As IntPtr, sHandler As String, sHandlerTeam As String, sDocumentExtension As String,
                                          ByRef bCancelled As String, ByRef oSelectedItem As RalroRia.MatterListEntry,
                                          ByRef oSelectedDocument As RalroRia.DocumentListItem, ByRef sVersionComment As String)
    ' The incoming oSelectedItem is handed to the window. When the dialog is not cancelled, it is
    ' returned unchanged and only the document and comment are read back.
    Dim oWindow As New RalroRia.MatterSearchSelectDocWindow(oSelectedItem, sHandler, sDocumentExtension)

    ' A zero handle leaves the dialog without an owner.
    If nOwner <> IntPtr.Zero Then
      Dim helper As New System.Windows.Interop.WindowInteropHelper(oWindow)
      helper.Owner = nOwner
    End If

    oWindow.ShowDialog()
    bCancelled = oWindow.Cancelled

    If bCancelled Then
      oSelectedItem = Nothing
      oSelectedDocument = Nothing
      sVersionComment = ""
    Else
      oSelectedDocument = oWindow.SelectedDocument
      sVersionComment = oWindow.VersionComment
    End If

    oWindow = Nothing

  End Sub
  
  Public Sub SelectMatterForSaveToCase(oOwner As Object, _
                                       ByVal sHandler As String, ByVal sHandlerTeam As String, _
                                       ByRef bCancelled As Boolean, _
                                       ByRef sDocumentName As String, ByRef sDocumentClass As String, _
                                       ByRef sDocumentAction As String, _
                                       ByRef sDocumentWorkType As String, _
                                       ByRef oSelectedItem As RalroRia.MatterListEntry _
                                       , ByRef oDocFolders As XmlDocument)

    If String.IsNullOrEmpty(sDocumentName) Then sDocumentName = ""

    ' The save-to-case screen works on an open connection under the caller's handler.
    Dim oConn As New EvlavelData.KHData
    ' The window receives this connection in its constructor. The connection stays open through
    ' ShowDialog and is closed and disposed only after the dialog returns.
    Globals.SetCurrentHandler(oConn, sHandler)
    Dim oWFSelect As New RalroRia.MatterSearchForCaseDocuments(oConn, sHandler, sHandlerTeam, sDocumentName)

    If oOwner IsNot Nothing Then
      Dim hOwner As IntPtr = IntPtr.Zero
      Try
        ' A String owner is converted to a numeric window handle, so "1234" becomes that IntPtr.
        ' Any other object goes to OLEWindow.GetHwnd. Failures are ignored and the dialog opens
        ' unowned.
        If TypeOf oOwner Is String Then
          hOwner = CType(CInt(oOwner), IntPtr)
        Else
          hOwner = OLEWindow.GetHwnd(oOwner)
        End If
        Dim helper As New System.Windows.Interop.WindowInteropHelper(oWFSelect)
        helper.Owner = hOwner
      Catch : End Try
    End If

    oWFSelect.ShowDialog()
    bCancelled = oWFSelect.Cancelled
    oConn.CloseConnection()
    oConn.Dispose()

    ' On cancel, oDocFolders is left as passed in; it is set to Nothing only on success.
    If bCancelled Then
      oSelectedItem = Nothing
      sDocumentAction = ""
      sDocumentClass = ""
      sDocumentName = ""
      sDocumentWorkType = ""
    Else
      oDocFolders = Nothing ' this screen picks no doc folders
      oSelectedItem = oWFSelect.SelectedItem
      sDocumentAction = oWFSelect.DocumentAction
      sDocumentClass = oWFSelect.DocumentClass

      ' This also sets SaveAsVersion, which is left untouched on cancel. For example, DocumentName
      ' "Letter" replaces sDocumentName and sets SaveAsVersion False, while an empty name keeps
      ' the incoming sDocumentName and sets it True.
      If oWFSelect.DocumentName <> "" Then
        sDocumentName = oWFSelect.DocumentName
        SaveAsVersion = False
      Else
        SaveAsVersion = True
      End If

      sDocumentWorkType = oWFSelect.DocumentWorkType
    End If

    oWFSelect = Nothing
  End Sub

  Public Sub AdvancedMatterSearchForFramework(oOwner As System.Windows.Window, ByVal hOwner As IntPtr, _
                                              ByVal sHandler As String, _
                                              ByVal sSubject As String, _
                                              ByVal sTitle As String, _
                                              ByRef bCancelled As Boolean, _
                                              ByRef oChoices As List(Of MatterSearchChoice), _
                                              ByRef oSelectedItem As RalroRia.MatterListEntry, _
                                              ByVal bShowMatterChoices As Boolean, _
                                              ByVal bCanMinimise As Boolean, _
                                              ByVal bUseDocFolders As Boolean, _
                                              ByVal bMustSelectOneDocFolder As Boolean, _
                                              ByVal sDocFolderDefaultRootName As String, _
                                              ByRef moMSDocumentFolders As XmlDocument)

    If String.IsNullOrEmpty(sSubject) Then sSubject = ""

    Dim oWFSelect As New RalroRia.AdvancedMatterSearchWindow(sHandler, sSubject)

    If Not String.IsNullOrEmpty(sTitle) Then oWFSelect.Title = sTitle

    oWFSelect.UseDocFolders = bUseDocFolders
    oWFSelect.MustSelectOneDocFolder = bMustSelectOneDocFolder
    oWFSelect.DocFolderDefaultRootName = sDocFolderDefaultRootName

    ' A WPF owner takes precedence; hOwner is used only when oOwner is Nothing.
    If oOwner IsNot Nothing Then
      oWFSelect.Owner = oOwner
    Else
      Dim helper As New System.Windows.Interop.WindowInteropHelper(oWFSelect)
      helper.Owner = hOwner
    End If

    oWFSelect.ShowMatterChoices = bShowMatterChoices
    oWFSelect.CanMinimise = bCanMinimise
    ' oChoices goes into the window and is read back on success, so the caller receives the
    ' window's list afterwards. On cancel the caller gets Nothing.
    oWFSelect.oChoices = oChoices

    moAdvancedSearchWindow = oWFSelect

    oWFSelect.ShowDialog()

    moAdvancedSearchWindow = Nothing

    bCancelled = oWFSelect.Cancelled
    If bCancelled Then
      oSelectedItem = Nothing
      oChoices = Nothing
    Else
      ' moMSDocumentFolders is replaced only on success and left as passed in on cancel.
      moMSDocumentFolders = oWFSelect.MultiSelectDocFolders
      oSelectedItem = oWFSelect.SelectedItem
      oChoices = oWFSelect.oChoices
    End If
    oWFSelect = Nothing
  End Sub


End Class
