' Shows a PDF one rendered page at a time in a WPF user control, with page navigation and zoom.
' SetDocument stores the file name on an idle-priority timer. The timer's tick validates the name
' and, for a new file, runs LoadGrid on an STA thread. LoadGrid renders pages in batches through
' KHMUPDFWrapper.MUPDFWrapper, and reads msCurrentPDF and mnLastPage and updates the controls
' through the application dispatcher. moThread is a busy flag: ticks, Next clicks and zoom edits
' wait until Terminate clears it. Next queues another batch past the last loaded page, and the
' tbZoom text drives the zoom.
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class KHPDFViewer
    ''' <summary>
    ''' Name of the document on show, which the loader thread reads through GetCurrentPDF. It is set
    ''' only to a name ending in .pdf, to an empty string when a request is rejected, or to the
    ''' "---exit---" marker when the owner window closes. MustTerminate stops a load as soon as this
    ''' no longer equals the name the load began with.
    ''' </summary>
    Private msCurrentPDF As String = String.Empty
    ''' <summary>
    ''' Loader thread, also used as a busy flag: while it is not Nothing, the timer ticks,
    ''' btnNext_Click and tbZoom_TextChanged return early. Terminate, TerminatePasswordProtected and
    ''' the failure paths of LoadGrid and MustTerminate set it back to Nothing. The unthreaded path
    ''' of LoadGrid never sets it.
    ''' </summary>
    Private moThread As Thread = Nothing
    ''' <summary>
    ''' Rendered pages of the current document, where index n holds page n. AddFirstImage starts a
    ''' new list with page 0, and LoadGrid ends a batch at the first page that fails to render, so
    ''' later batches append without gaps.
    ''' </summary>
    Private moImages As List(Of ImageSource)
    ''' <summary>
    ''' Page count reported when the document was last opened. It is set to 0 when the open result
    ''' is neither OK nor password.
    ''' </summary>
    Private mnPages As Integer
    ''' <summary>
    ''' Zero-based index of the last page added to moImages. dtShowDocument_Tick sets it to -1 for a
    ''' new file, which LoadGrid reads as "start at page 0 and set up navigation". btnNext_Click
    ''' compares the next page index against it to decide whether another batch is needed.
    ''' </summary>
    Private mnLastPage As Integer

    ''' <summary>
    ''' Window that holds this control, looked up when the control is loaded. WithEvents lets
    ''' MainWindow_Closing handle its Closing event.
    ''' </summary>
    Private WithEvents m_oOwnerWindow As Window

    Private mbFitToWidth As Boolean = True
    ''' <summary>
    ''' Zoom as a percentage, so 150 means the page width times 1.5 (the grid width is mdCurrentZoom
    ''' * page width / 100). It keeps its last value while fit to width is on, and ZoomFactor hides
    ''' it then.
    ''' </summary>
    Private mdCurrentZoom As Double

    ''' <summary>
    ''' Raised by the properties, by tbZoom_TextChanged and by the plus and minus steps. It carries
    ''' no data, so listeners read FitToWidth and ZoomFactor.
    ''' </summary>
    Public Event ZoomSettingChanged()

    ''' <summary>
    ''' Setting this only stores the flag and raises ZoomSettingChanged. The page is not re-laid out
    ''' here; the flag takes effect when AddFirstImage, sbPage_ValueChanged or Terminate next read
    ''' it.
    ''' </summary>
    Public Property FitToWidth As Boolean
        Get
            Return mbFitToWidth
        End Get
        Set(value As Boolean)
            mbFitToWidth = value
            RaiseEvent ZoomSettingChanged()
        End Set
    End Property

    ''' <summary>
    ''' Reads 0 while fit to width is on, which is the same value tbZoom_TextChanged treats as fit
    ''' to width; otherwise it returns the stored percentage. Setting a value stores it without
    ''' switching fit to width off.
    ''' </summary>
    Public Property ZoomFactor As Double
        Get
            If mbFitToWidth Then
                Return 0
            Else
                Return mdCurrentZoom
            End If
        End Get
        Set(value As Double)
            mdCurrentZoom = value
            RaiseEvent ZoomSettingChanged()
        End Set
    End Property


    '
    '   Stop additional pages being loaded
    '
    Private Sub GetLastPage(ByRef npLastPage As Integer)
        ' GetLastPage, SetLastPage and GetCurrentPDF let the loader thread reach mnLastPage and
        ' msCurrentPDF through Dispatcher.Invoke. The lambda captures LoadGrid's local, so the
        ' ByRef assignment made on the UI thread lands in that same local, and Invoke returns only
        ' after it is done.
        npLastPage = mnLastPage
    End Sub

    Private Sub SetLastPage(ByVal npLastPage As Integer)
        mnLastPage = npLastPage
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	LoadGrid ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	A thread separate from the UIControl
    ''					to load in the PDF, 
    ''					then add the first page to the UIControl
    ''					then add the other pages to the UIControl
    ''
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub LoadGrid(ByVal bThreaded As Boolean)
        ' bFirstBatch stays True only when nothing of this document has been loaded yet (nLastPage <
        ' 0). Only in that case are the page navigation controls set up, so later batches leave
        ' the current page and buttons alone.
        Dim bFirstBatch As Boolean = True
        Dim sPDF As String = String.Empty
        Dim nLastPage As Integer = 0

#Region "GetPDF"
        ' The three reads below follow one pattern. When threaded and a dispatcher exists, the
        ' helper runs through the dispatcher; otherwise it is called directly. Any exception
        ' clears moThread and abandons the load, leaving the controls as they are.
        Try
            If bThreaded = False Then
                GetCurrentPDF(sPDF)
            Else
                If Application.Current IsNot Nothing Then
                    If Application.Current.Dispatcher IsNot Nothing Then
                        Application.Current.Dispatcher.Invoke(Sub() GetCurrentPDF(sPDF), Windows.Threading.DispatcherPriority.Normal)
                    Else
                        GetCurrentPDF(sPDF)
                    End If
                Else
                    GetCurrentPDF(sPDF)
                End If
            End If
        Catch
            Try
                moThread = Nothing
            Catch
            End Try
            Exit Sub
        End Try
#End Region

#Region "GetLastPage"
        Try
            If bThreaded = False Then
                GetLastPage(nLastPage)
            Else
                If Application.Current IsNot Nothing Then
                    If Application.Current.Dispatcher IsNot Nothing Then
                        Application.Current.Dispatcher.Invoke(Sub() GetLastPage(nLastPage), Windows.Threading.DispatcherPriority.Normal)
                    Else
                        GetLastPage(nLastPage)
                    End If
                Else
                    GetLastPage(nLastPage)
                End If
            End If
        Catch
            Try
                moThread = Nothing
            Catch
            End Try
            Exit Sub
        End Try
#End Region

#Region "Check document and last page but one, in case ---exit--- set"
        ' This check comes before the grid is touched, so a load that starts just after the owner
        ' window began closing changes nothing.
        If MustTerminate(sPDF) Then
            Exit Sub
        End If

        ' For a fresh document, ClearGrid collapses the navigation controls and resets the page
        ' scroll bar to 0 before any page arrives.
        Try
            If bThreaded = False Then
                If nLastPage < 0 Then
                    ClearGrid()
                Else
                    bFirstBatch = False
                End If
            Else
                If Application.Current IsNot Nothing Then
                    If Application.Current.Dispatcher IsNot Nothing Then
                        If nLastPage < 0 Then
                            Application.Current.Dispatcher.Invoke(Sub() ClearGrid(), Windows.Threading.DispatcherPriority.Normal)
                        Else
                            bFirstBatch = False
                        End If
                    Else
                        If nLastPage < 0 Then
                            ClearGrid()
                        Else
                            bFirstBatch = False
                        End If
                    End If
                Else
                    If nLastPage < 0 Then
                        ClearGrid()
                    Else
                        bFirstBatch = False
                    End If
                End If
            End If
        Catch
            Try
                moThread = Nothing
            Catch
            End Try
            Exit Sub
        End Try

#End Region

        If MustTerminate(sPDF) = False Then
#Region "Load PDF into memory, add first page, and count remaining pages"
            ' The wrapper holds one open document here. openfile opens it, PageCount and
            ' PageImageSource read from it, and closefile runs at the end of the OK branch, or
            ' inside MustTerminate when the load is cut short.
            Select Case KHMUPDFWrapper.MUPDFWrapper.openfile(sPDF)
                Case KHMUPDFWrapper.MUPDFWrapper.openfileresult.KOpen_OK
                    If MustTerminate(sPDF) Then
                        Exit Sub
                    End If
                    Dim nPages As Integer = KHMUPDFWrapper.MUPDFWrapper.PageCount()
                    mnPages = nPages

                    If nPages > 0 Then
                        Dim nPageFrom As Integer
                        Dim nPageTo As Integer

                        ' For a fresh document nLastPage is -1, so the range is pages 0 to 1
                        ' (nPageTo = 2), or only page 0 for a one-page file. A later batch starts
                        ' after the last loaded page and takes up to 17 pages: with nLastPage = 1
                        ' and 50 pages it loads 2 to 18, and with 10 pages it loads 2 to 9.
                        If nLastPage < 0 Then
                            nPageFrom = 0
                            If mnPages > nLastPage + 2 Then
                                nPageTo = nLastPage + 3
                            Else
                                nPageTo = mnPages
                            End If
                        Else
                            nPageFrom = nLastPage + 1
                            If mnPages > nLastPage + 17 Then
                                nPageTo = nLastPage + 18
                            Else
                                nPageTo = mnPages
                            End If
                        End If

                        ' nLastPage moves to each page before it is rendered. MustTerminate is
                        ' checked before the render, after it and after the add, so a closing
                        ' window stops the loop within one page.
                        For i As Integer = nPageFrom To nPageTo - 1
                            Dim oImage As ImageSource = Nothing
                            nLastPage = i
                            If MustTerminate(sPDF) Then
                                Exit Sub
                            End If

                            ' A page that fails to render ends the batch. nLastPage steps back to
                            ' the previous page, so the next batch starts again at this page and
                            ' moImages keeps no gap.
                            oImage = KHMUPDFWrapper.MUPDFWrapper.PageImageSource(i)
                            If oImage Is Nothing Then
                                nLastPage -= 1
                                Exit For
                            Else
                                If MustTerminate(sPDF) Then
                                    Exit Sub
                                End If
                                Try
                                    If bThreaded = False Then
                                        Try
                                            ' Page 0 goes through AddFirstImage, which also
                                            ' replaces moImages and shows the page; every other
                                            ' page is only appended.
                                            If i = 0 Then
                                                AddFirstImage(oImage, nPages)
                                            Else
                                                AddFurtherImage(oImage)
                                            End If
                                        Catch
                                            Try
                                                moThread = Nothing
                                            Catch
                                            End Try
                                            Exit Sub
                                        End Try
                                    Else
                                        If Application.Current IsNot Nothing Then
                                            If Application.Current.Dispatcher IsNot Nothing Then
                                                If i = 0 Then
                                                    ' Invoke at Render priority waits until the page has
                                                    ' been added on the UI thread, so the next page is
                                                    ' rendered only after this one is in moImages. An
                                                    ' exception thrown inside the call comes back
                                                    ' through Invoke to the outer Catch.
                                                    Application.Current.Dispatcher.Invoke(Sub() AddFirstImage(oImage, nPages), Windows.Threading.DispatcherPriority.Render)
                                                Else
                                                    Application.Current.Dispatcher.Invoke(Sub() AddFurtherImage(oImage), Windows.Threading.DispatcherPriority.Render)
                                                End If
                                            Else
                                                Try
                                                    If i = 0 Then
                                                        AddFirstImage(oImage, nPages)
                                                    Else
                                                        AddFurtherImage(oImage)
                                                    End If
                                                Catch
                                                    Try
                                                        moThread = Nothing
                                                    Catch
                                                    End Try
                                                    Exit Sub
                                                End Try
                                            End If
                                        Else
                                            Try
                                                If i = 0 Then
                                                    AddFirstImage(oImage, nPages)
                                                Else
                                                    AddFurtherImage(oImage)
                                                End If
                                            Catch
                                                Try
                                                    moThread = Nothing
                                                Catch
                                                End Try
                                                Exit Sub
                                            End Try
                                        End If
                                    End If
                                Catch
                                    ' msCurrentPDF only ever holds an empty string, a .pdf name or
                                    ' "---exit---", so it never equals this marker. MustTerminate
                                    ' therefore closes the file, runs Terminate and returns True,
                                    ' and the load ends.
                                    If MustTerminate("----error----") Then
                                        Exit Sub
                                    End If
                                End Try
                            End If
                            If MustTerminate(sPDF) Then
                                Exit Sub
                            End If
                        Next
                    End If
                    ' Reached after the loop finishes or breaks on a page that failed to render.
                    ' Exits taken through MustTerminate close the file there instead.
                    KHMUPDFWrapper.MUPDFWrapper.closefile()
                ' A locked document: the password panel replaces the image and the load stops
                ' here. mnLastPage keeps -1, and SetLastPage, SetUpPageNavigation and Terminate
                ' are skipped.
                Case KHMUPDFWrapper.MUPDFWrapper.openfileresult.KOpen_Password
                    Try
                        If bThreaded = False Then
                            Try
                                TerminatePasswordProtected()
                            Catch
                                Try
                                    moThread = Nothing
                                Catch
                                End Try
                                Exit Sub
                            End Try
                        Else
                            If Application.Current IsNot Nothing Then
                                If Application.Current.Dispatcher IsNot Nothing Then
                                    Application.Current.Dispatcher.Invoke(Sub() TerminatePasswordProtected(), Windows.Threading.DispatcherPriority.Render)
                                Else
                                    Try
                                        TerminatePasswordProtected()
                                    Catch
                                        Try
                                            moThread = Nothing
                                        Catch
                                        End Try
                                        Exit Sub
                                    End Try
                                End If
                            Else
                                Try
                                    TerminatePasswordProtected()
                                Catch
                                    Try
                                        moThread = Nothing
                                    Catch
                                    End Try
                                    Exit Sub
                                End Try
                            End If
                        End If
                    Catch
                    End Try
                    Exit Sub
                Case Else
                    ' An unopenable file counts as zero pages. Terminate then hides the image and
                    ' SetUpPageNavigation hides the navigation.
                    mnPages = 0
            End Select
#End Region
#Region "load/show in UIControl all pages"
            Try
                If MustTerminate(sPDF) Then
                    Exit Sub
                End If
                If bThreaded = False Then
                    Try
                        ' SetUpPageNavigation works from mnPages, which was stored above before
                        ' any page was added.
                        If bFirstBatch = True Then SetUpPageNavigation()
                    Catch
                        Try
                            moThread = Nothing
                        Catch
                        End Try
                        Exit Sub
                    End Try
                Else
                    If Application.Current IsNot Nothing Then
                        If Application.Current.Dispatcher IsNot Nothing Then
                            ' The navigation is prepared only after the first batch.
                            If bFirstBatch = True Then
                                Application.Current.Dispatcher.Invoke(Sub() SetUpPageNavigation(), Windows.Threading.DispatcherPriority.Render)
                            End If
                        Else
                            Try
                                If bFirstBatch = True Then SetUpPageNavigation()
                            Catch
                                Try
                                    moThread = Nothing
                                Catch
                                End Try
                                Exit Sub
                            End Try
                        End If
                    Else
                        Try
                            If bFirstBatch = True Then SetUpPageNavigation()
                        Catch
                            Try
                                moThread = Nothing
                            Catch
                            End Try
                            Exit Sub
                        End Try
                    End If
                End If
            Catch
            End Try
#End Region
#Region "Set LastPage property - tell the controls we have stopped adding pages"
            Try
                If bThreaded = False Then
                    ' Storing the last loaded index tells btnNext_Click where the loaded pages
                    ' end. For a document with no pages, or one that failed to open, it stays -1.
                    SetLastPage(nLastPage)
                Else
                    If Application.Current IsNot Nothing Then
                        If Application.Current.Dispatcher IsNot Nothing Then
                            Application.Current.Dispatcher.Invoke(Sub() SetLastPage(nLastPage), Windows.Threading.DispatcherPriority.Normal)
                        Else
                            SetLastPage(nLastPage)
                        End If
                    Else
                        SetLastPage(nLastPage)
                    End If
                End If
            Catch
                Try
                    moThread = Nothing
                Catch
                End Try
                Exit Sub
            End Try
#End Region
#Region "Clear working variables"
            Try
                If bThreaded = False Then
                    ' Terminate clears moThread, which is what lets a waiting dtShowDocument or
                    ' dtShowMore tick start the next load. It also refreshes the image visibility
                    ' and the zoom text.
                    Terminate()
                Else
                    If Application.Current IsNot Nothing Then
                        If Application.Current.Dispatcher IsNot Nothing Then
                            Application.Current.Dispatcher.Invoke(Sub() Terminate(), Windows.Threading.DispatcherPriority.Render)
                        Else
                            Terminate()
                        End If
                    Else
                        Terminate()
                    End If
                End If
            Catch
                Try
                    moThread = Nothing
                Catch
                End Try
            End Try
#End Region
        End If
    End Sub

    Private Sub GetCurrentPDF(ByRef sCurrentPDF As String)
        sCurrentPDF = msCurrentPDF
    End Sub

    '
    '   track whether another PDF is to be imposed on this class
    '
    Private Function MustTerminate(sLastPDF As String) As Boolean
        ' Returns True when the load must stop, meaning msCurrentPDF differs from sLastPDF or
        ' reading it fails. Before returning True it closes the wrapper's file and runs Terminate
        ' on the UI thread, so callers in LoadGrid only need to exit. For example, after the owner
        ' window closes msCurrentPDF is "---exit---", so a loader started with a .pdf name gets
        ' True at its next check.
        Dim sNext As String = String.Empty

        Dim oApp As Application = Nothing
        If Not Application.Current Is Nothing Then
            oApp = Application.Current
        End If

        Try
            If Not (oApp Is Nothing) Then
                If oApp.Dispatcher Is Nothing Then
                    Try
                        GetCurrentPDF(sNext)
                    Catch
                        Try
                            KHMUPDFWrapper.MUPDFWrapper.closefile()
                        Catch
                        End Try
                        Try
                            moThread = Nothing
                        Catch
                        End Try
                        Return True
                    End Try
                Else
                    ' Read through the dispatcher, on the thread where msCurrentPDF is written.
                    oApp.Dispatcher.Invoke(Sub() GetCurrentPDF(sNext), Windows.Threading.DispatcherPriority.Normal)
                End If
            Else
                Try
                    GetCurrentPDF(sNext)
                Catch
                    Try
                        KHMUPDFWrapper.MUPDFWrapper.closefile()
                    Catch
                    End Try
                    Try
                        moThread = Nothing
                    Catch
                    End Try
                    Return True
                End Try
            End If
        Catch
            ' Any failure here, including one raised inside the dispatched read, counts as a
            ' reason to stop: the file is closed and the view reset.
            Try
                KHMUPDFWrapper.MUPDFWrapper.closefile()
            Catch
            End Try
            Try
                If Not (oApp Is Nothing) Then
                    If oApp.Dispatcher IsNot Nothing Then
                        oApp.Dispatcher.Invoke(Sub() Terminate(), Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            Terminate()
                        Catch
                            Try
                                moThread = Nothing
                            Catch
                            End Try
                            Return True
                        End Try
                    End If
                Else
                    Try
                        Terminate()
                    Catch
                        Try
                            moThread = Nothing
                        Catch
                        End Try
                        Return True
                    End Try
                End If
            Catch
                Try
                    moThread = Nothing
                Catch
                End Try
            End Try
            Return True
        End Try

        ' A changed name means the view has moved on, so the file is closed before Terminate
        ' resets the controls. Equal names return False, and the load carries on.
        If sNext <> sLastPDF Then
            Try
                KHMUPDFWrapper.MUPDFWrapper.closefile()
            Catch
            End Try
            Try
                If Not (oApp Is Nothing) Then
                    If oApp.Dispatcher IsNot Nothing Then
                        oApp.Dispatcher.Invoke(Sub() Terminate(), Windows.Threading.DispatcherPriority.Normal)
                    Else
                        Try
                            Terminate()
                        Catch
                            Try
                                moThread = Nothing
                            Catch
                            End Try
                            Return True
                        End Try
                    End If
                Else
                    Try
                        Terminate()
                    Catch
                        Try
                            moThread = Nothing
                        Catch
                        End Try
                        Return True
                    End Try
                End If
            Catch
                Try
                    moThread = Nothing
                Catch
                End Try
            End Try
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Shown for a document that needs a password. The fit button colour is refreshed the same way
    ''' Terminate does it, and clearing moThread lets later ticks run.
    ''' </summary>
    Private Sub TerminatePasswordProtected()
        imgImage.Visibility = Windows.Visibility.Collapsed
        gPW.Visibility = Windows.Visibility.Visible

        If mbFitToWidth = False Then
            gbtnFit.Background = Brushes.Transparent
        Else
            gbtnFit.Background = Brushes.LightBlue
        End If

        moThread = Nothing
    End Sub

    '
    '   reset variables ready for next time through
    '
    Private Sub Terminate()
        ' Runs on the UI thread at the end of each load and from MustTerminate. With mnPages = 0
        ' the previous image is dropped as well as hidden. Otherwise the image becomes visible
        ' again after SetDocument collapsed it.
        If mnPages = 0 Then
            imgImage.Source = Nothing
            imgImage.Visibility = Windows.Visibility.Collapsed
        Else
            imgImage.Visibility = Windows.Visibility.Visible
        End If
        gPW.Visibility = Windows.Visibility.Collapsed
        If mbFitToWidth = False Then
            gbtnFit.Background = Brushes.Transparent
        Else
            gbtnFit.Background = Brushes.LightBlue
        End If
        moThread = Nothing
        '
        '   show the zoom value in the text box
        '
        Dim dZoom As Double = 0
        ' The handler is detached while the text is written, so the value shown here does not feed
        ' back into tbZoom_TextChanged and change the zoom.
        RemoveHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged
        Try
            '   if we have taken a new zoom level (perhaps a new image has been loaded)
            '   then use this value as the zoom factor
            If Not (mdCurrentZoom = 0) Then
                ' Example: mdCurrentZoom 150 gives dZoom 1.5 and the text "150.00". With no stored
                ' zoom, the container width is divided by the page width, e.g. 900 / 600 = 1.5. A
                ' hidden image, a missing source or a NaN width leaves dZoom at 0 and the text
                ' untouched.
                dZoom = mdCurrentZoom / 100
            Else
                '   otherwise, use the width of the new image with the width of the scrollviewer 
                '   (if image at 100% of its width can be held in the grid)
                If imgImage.Visibility <> Visibility.Collapsed Then
                    If Not (imgImage.Source Is Nothing) Then
                        If Double.IsNaN(imgImage.Source.Width) = False Then
                            dZoom = gContainer.ActualWidth / imgImage.Source.Width
                        End If
                    End If
                End If
            End If
        Catch
        End Try
        ' In fit-to-width mode the text is "(auto)". Double.TryParse rejects it, so
        ' tbZoom_TextChanged and SetNextOrPreviousZoomValue both read it as fit to width.
        If Not dZoom = 0 Then
            If mbFitToWidth = False Then
                tbZoom.Text = Format(dZoom * 100, "N2")
            Else
                tbZoom.Text = "(auto)"
            End If
        End If
        AddHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	ClearGrid ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Clear the UIControl
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub ClearGrid()
        ' Collapses every navigation control and resets the scroll bar range to 0..0. It is used
        ' before the first batch of a new document and by dtShowDocument_Tick when a requested
        ' name is rejected.
        sbPage.IsEnabled = False
        sbPage.Visibility = Windows.Visibility.Collapsed

        btnNext.Visibility = Windows.Visibility.Collapsed
        imgNext.Visibility = Windows.Visibility.Collapsed
        btnPrevious.Visibility = Windows.Visibility.Collapsed
        imgPrevious.Visibility = Windows.Visibility.Collapsed
        tbPage.Visibility = Windows.Visibility.Collapsed

        sbPage.Value = 0
        sbPage.Minimum = 0
        sbPage.Maximum = 0
    End Sub


    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	AddFirstImage ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Add the first page of the PDF to the UIControl
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub AddFirstImage(ByVal oImage As ImageSource, ByVal nPages As Integer)
        ' Runs on the UI thread for page 0 only. In fit to width, horizontal scrolling is disabled
        ' so the page scales to the viewer. Otherwise scrolling is automatic and the grid width is
        ' the page width scaled by the stored percentage, e.g. 150% of a 600-wide page gives 900.
        imgImage.Source = oImage
        imgImage.Visibility = Windows.Visibility.Visible
        If mbFitToWidth = True Then
            If Not (svInnerContainer Is Nothing) Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            End If
        Else
            If Not (svInnerContainer Is Nothing) Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            End If
        End If
        If Not (oImage Is Nothing) Then
            If mbFitToWidth = False Then
                gContainer.Width = mdCurrentZoom * imgImage.Source.Width / 100
            End If
        End If
        ' A new list per document drops the previous document's pages, and index 0 of the new list
        ' is page 0. The forced collection lets the dropped images be reclaimed at once.
        moImages = New List(Of ImageSource)
        moImages.Add(oImage)
        GC.Collect()
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	AddFurtherImage ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Add further page to the UIControl	
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub AddFurtherImage(ByVal oImage As ImageSource)
        ' Appends in page order. It relies on AddFirstImage having created the list for page 0 of
        ' this document, earlier in this batch or in a previous one.
        moImages.Add(oImage)
    End Sub


    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	SetUpPageNavigation ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Prepare the controls ready for page navigation	
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub SetUpPageNavigation()
        ' Called once per document, after its first batch. Documents with zero or one page get no
        ' navigation at all. Otherwise the scroll bar range becomes 0 to mnPages - 1, the view
        ' starts on page 1 with Previous disabled, and rPages shows the total: a 10-page file
        ' gives Maximum 9 and "/10".
        If mnPages = 1 Then
            sbPage.Maximum = mnPages - 1
            sbPage.Visibility = Windows.Visibility.Collapsed

            btnPrevious.Visibility = Windows.Visibility.Collapsed
            imgPrevious.Visibility = Windows.Visibility.Collapsed

            btnNext.Visibility = Windows.Visibility.Collapsed
            imgNext.Visibility = Windows.Visibility.Collapsed

            tbPage.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        ElseIf mnPages = 0 Then
            sbPage.Maximum = 0
            sbPage.Visibility = Windows.Visibility.Collapsed

            btnPrevious.Visibility = Windows.Visibility.Collapsed
            imgPrevious.Visibility = Windows.Visibility.Collapsed

            btnNext.Visibility = Windows.Visibility.Collapsed
            imgNext.Visibility = Windows.Visibility.Collapsed

            tbPage.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        End If

        ' Only the scroll bar's Maximum is set here. Its Value is the zero-based page index that
        ' the Previous and Next buttons move.
        sbPage.Maximum = mnPages - 1

        btnPrevious.Visibility = Windows.Visibility.Visible
        imgPrevious.Visibility = Windows.Visibility.Visible
        btnPrevious.IsEnabled = False

        btnNext.Visibility = Windows.Visibility.Visible
        imgNext.Visibility = Windows.Visibility.Visible
        btnNext.IsEnabled = True

        rPage.Text = "1"
        rPages.Text = "/" & mnPages.ToString

        tbPage.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' dtShowDocument carries a requested file name in its Tag, and dtShowMore asks for the next
    ''' batch of the current file. KillTimers stops both and sets them to Nothing, and a dtShowMore
    ''' that is not Nothing blocks further Next clicks.
    ''' </summary>
    Private WithEvents dtShowDocument As DispatcherTimer
    Private WithEvents dtShowMore As DispatcherTimer

    '
    '   we want to display the data in a thread, so, set this up here ...
    '
    Public Sub SetDocument(ByVal sFileName As String)
        ' Public entry point. Cancelling both timers first means only the latest request is acted
        ' on. The image stays hidden until the tick decides whether the file is new or the same
        ' one.
        KillTimers()

        imgImage.Visibility = Windows.Visibility.Collapsed
        ' The tick runs no sooner than 100 ms, and only when the dispatcher has no higher-priority
        ' work queued.
        dtShowDocument = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        dtShowDocument.Interval = TimeSpan.FromMilliseconds(100)
        dtShowDocument.Tag = sFileName
        dtShowDocument.Start()
    End Sub

    '
    '   dispatchertimer callback - here we will start the actual display of 
    '   the new document if it is a new document
    '
    Private Sub dtShowDocument_Tick(sender As Object, e As EventArgs) Handles dtShowDocument.Tick
        Dim sFilename As String = String.Empty

        ' While a load is running the timer keeps going, so the tick repeats every 100 ms until
        ' moThread is cleared. A new file therefore waits for the running batch to finish.
        If moThread IsNot Nothing Then
            Exit Sub
        End If

        '
        '   get the pdfs file name from the timer
        '
        Try
            sFilename = CStr(dtShowDocument.Tag)
        Catch
        End Try
        ' Each rejection below clears msCurrentPDF, stops the timers and empties the view. A
        ' request is rejected for an empty name, a file that does not exist, a name with no
        ' extension, or an extension other than .pdf in any letter case.
        If String.IsNullOrEmpty(sFilename) Then
            msCurrentPDF = String.Empty
            KillTimers()
            ClearGrid()
            gPW.Visibility = Windows.Visibility.Collapsed
            imgImage.Source = Nothing
            Exit Sub
        End If

        '
        '   check if the file exists
        '
        If Not (IO.File.Exists(sFilename)) Then
            msCurrentPDF = String.Empty
            KillTimers()
            ClearGrid()
            gPW.Visibility = Windows.Visibility.Collapsed
            imgImage.Source = Nothing
            Exit Sub
        End If

        '
        '   check if the file is a PDF file
        '
        If String.IsNullOrEmpty(IO.Path.GetExtension(sFilename)) Then
            msCurrentPDF = String.Empty
            KillTimers()
            ClearGrid()
            gPW.Visibility = Windows.Visibility.Collapsed
            imgImage.Source = Nothing
            Exit Sub
        End If
        If IO.Path.GetExtension(sFilename).ToLower() <> ".pdf" Then
            msCurrentPDF = String.Empty
            KillTimers()
            ClearGrid()
            gPW.Visibility = Windows.Visibility.Collapsed
            imgImage.Source = Nothing
            Exit Sub
        End If

        ' Once the name passes the checks the timer has done its job, so it is stopped before the
        ' load starts.
        KillTimers()

        '
        '  check if we are loading a new file
        '
        If sFilename <> msCurrentPDF Then
            '
            '   it is a different file
            '
            msCurrentPDF = sFilename
            ' mnLastPage = -1 marks a fresh document for LoadGrid. Without an Application the load
            ' runs inline on this thread with bThreaded False. Otherwise a new STA thread runs it,
            ' and SetApartmentState has to be called before Start.
            mnLastPage = -1
            If Application.Current Is Nothing Then
                LoadGrid(False)
            Else
                moThread = New Thread(Sub() LoadGrid(True))
                moThread.SetApartmentState(ApartmentState.STA)
                moThread.Start()
            End If
        ElseIf gPW.Visibility <> Windows.Visibility.Visible Then
            ' The same file again: show the page that SetDocument hid, unless the locked notice is up.
            imgImage.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	MainWindow_Closing ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	The owner window is closing - flag the loading thread to stop
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles m_oOwnerWindow.Closing
        ' The marker is not a .pdf name, so it never equals the name a loader started with. The
        ' loader's next MustTerminate check stops it and closes the file.
        msCurrentPDF = "---exit---"
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:   ValueChanged ()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Show the relevant page.
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Private Sub sbPage_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sbPage.ValueChanged
        '
        '   set the current image - be careful!!
        '
        Dim nImage As Integer = CInt(sbPage.Value)
        ' Shows the page at the scrollbar value. A page that has not been loaded yet leaves the
        ' view blank, because the failed list lookup is caught and imgPage stays Nothing.
        If Not (imgImage Is Nothing) Then
            imgImage.Source = Nothing
        End If


        If moImages Is Nothing Then
        Else
            ' Below the page count, the loaded page gets the same scrolling and width treatment as
            ' AddFirstImage, so the zoom carries across pages: 200% of an 800-wide page gives a
            ' grid 1600 wide.
            If mnPages > nImage Then
                '
                '   if we have an image ready for us - do it!
                '
                Dim imgPage As ImageSource = Nothing
                Try
                    imgPage = moImages(nImage)
                Catch
                End Try
                If Not (imgPage Is Nothing) Then
                    Try
                        imgImage.Source = imgPage
                        imgImage.Visibility = Windows.Visibility.Visible
                        If mbFitToWidth = True Then
                            If Not (svInnerContainer Is Nothing) Then
                                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                            End If
                        Else
                            If Not (svInnerContainer Is Nothing) Then
                                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                            End If
                        End If
                        If Not (imgPage Is Nothing) Then
                            If mbFitToWidth = False Then
                                gContainer.Width = mdCurrentZoom * imgImage.Source.Width / 100
                            End If
                        End If
                    Catch

                    End Try
                Else
                    imgImage.Source = Nothing
                End If
            End If
        End If
    End Sub

    '
    '	****************************************************************
    '	**
    '	**	Function/Sub Name:	ctor()
    '	**
    '	**	Inputs:	
    '	**	
    '	**	Purpose:	Implicit UserControl constructor
    '	**
    '	**	Outputs:	
    '	**
    '	----------------------------------------------------------------
    Public Sub New()
        InitializeComponent()
        Try
            ' The owner window can only be found once the control is in a window, so it is looked
            ' up on Loaded. Assigning the WithEvents field attaches MainWindow_Closing.
            AddHandler Loaded, Sub() m_oOwnerWindow = Window.GetWindow(Me)
        Catch
        End Try
    End Sub


    '
    '   Current zoom is taken from content and/or from the user textbox text
    '   The zoomed image is centered
    '   Zoom cannot be outside the following set of values
    '
    Private Sub tbZoom_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbZoom.TextChanged
        Dim dZoom As Double
        Dim dNewZoom As Double = 0

        ' Ignored while the viewer is hidden or a load is running, so the zoom cannot change under
        ' the loader.
        If svInnerContainer.Visibility <> Visibility.Visible Then
            Exit Sub
        End If

        If moThread IsNot Nothing Then
            Exit Sub
        End If

        '
        '   prevent recursive loop by disabling the change of text event for the zoom
        '   textbox
        '
        RemoveHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged

        '
        '   prepare the width container and make it the zero value if the input is incorrect
        '   (i.e. use current image and container for new width scaled to old witdth
        '   and try and put a zoom values in the textbox - if incorrect, zoom is set to zero)
        '
        Try
            ' dZoom starts as the current ratio of grid width to page width. With no page the
            ' division throws, the exception is swallowed and dZoom stays 0.
            dZoom = gContainer.ActualWidth / imgImage.Source.Width
        Catch
        End Try
        Try
            ' The text decides the mode. Anything unparsable (empty or "(auto)"), zero, negative
            ' or above 5000 becomes 0, which means fit to width. So "250" gives 250%, while "8000"
            ' falls back to fit to width.
            If Double.TryParse(tbZoom.Text, dNewZoom) = False Then
                dNewZoom = 0
            End If
        Catch
        End Try
        '
        '   if we previously fitted to width and are now overriding 
        '   this fit with a zoom percentage
        '
        If dNewZoom <= 0 Then
            dNewZoom = 0
        ElseIf dNewZoom > 5000 Then
            dNewZoom = 0
        End If

        Dim oApp As Application = Nothing
        If Not Application.Current Is Nothing Then
            oApp = Application.Current
        End If

        If dNewZoom = 0 Then
            If oApp Is Nothing Then
            Else
                ' An empty Invoke at Render priority from the UI thread waits in a nested
                ' dispatcher loop. Work queued ahead of it, such as pending layout, runs first, so
                ' the widths read below are current.
                oApp.Dispatcher.Invoke(Sub() DummySub(), Windows.Threading.DispatcherPriority.Render)
            End If
            '
            '   we have just changed to fit to width - set the zoom value in the zoom textbox
            '
            Try
                ' The fit ratio is the parent scroll viewer's width less 17, divided by the page
                ' width. A width of 817 and a page of 800 give 1.0, so the grid below is set 800
                ' wide. If the parent is not a ScrollViewer or there is no page, dZoom keeps its
                ' earlier value.
                dZoom = (TryCast(gContainer.Parent, ScrollViewer).ActualWidth - 17) / imgImage.Source.Width
            Catch
            End Try
            '
            '   set the zoom value in the text box
            '
            If Not dZoom = 0 Then
                tbZoom.Text = "(auto)"
            End If
            '
            '   set grid width to accomodate scroll bar possibility
            '   this allows basing the base title to be horizontally centered
            ''   after first doing fit to width
            If Not (gContainer Is Nothing) Then
                If Not (imgImage Is Nothing) AndAlso Not (imgImage.Source Is Nothing) Then
                    gContainer.Width = dZoom * imgImage.Source.Width
                End If
                gContainer.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            End If
            If Not (svInnerContainer Is Nothing) Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            End If
            ' Fit mode leaves mdCurrentZoom as it was, so ZoomFactor reports 0 while the old
            ' percentage stays stored.
            mbFitToWidth = True
            If Not (gbtnFit Is Nothing) Then
                gbtnFit.Background = Brushes.LightBlue
            End If
            RaiseEvent ZoomSettingChanged()
        Else
            ' For a fixed percentage the grid is left-aligned, scrolls horizontally as needed and
            ' is sized to that percentage of the page width, e.g. 250 on an 800-wide page gives
            ' 2000. The percentage is stored for later pages and for Terminate.
            If Not (gContainer Is Nothing) Then
                gContainer.HorizontalAlignment = Windows.HorizontalAlignment.Left
            End If
            If Not (svInnerContainer Is Nothing) Then
                svInnerContainer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            End If
            '
            '   we are resizing from a zoom percent level to another zoom percent level
            '   set the grid width corresponding with the new percentage
            '
            If Not (gContainer Is Nothing) AndAlso Not (imgImage Is Nothing) AndAlso Not (imgImage.Source Is Nothing) Then
                gContainer.Width = dNewZoom / 100 * imgImage.Source.Width
            End If
            mbFitToWidth = False
            mdCurrentZoom = dNewZoom
            If Not (gbtnFit Is Nothing) Then
                gbtnFit.Background = Brushes.Transparent
            End If
            RaiseEvent ZoomSettingChanged()
        End If

        '
        '   re-enable this event which was disabled at the start of the sub
        '
        AddHandler tbZoom.TextChanged, AddressOf tbZoom_TextChanged
        Exit Sub
    End Sub


    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnPrevious.Click
        ' Previous is disabled when stepping from index 1 to 0. Next is then re-enabled unless the
        ' new index is already the last. rPage shows the index plus one, so index 0 reads "1".
        If sbPage.Value = 1 Then
            btnPrevious.IsEnabled = False
        End If
        sbPage.Value -= 1
        If sbPage.Value >= sbPage.Maximum Then
            btnNext.IsEnabled = False
        Else
            btnNext.IsEnabled = True
        End If
        rPage.Text = (sbPage.Value + 1).ToString
        Exit Sub
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        ' Ignored while a load runs or a batch is already queued.
        If Not (moThread Is Nothing) Then
            Exit Sub
        End If
        If Not (dtShowMore Is Nothing) Then
            Exit Sub
        End If
        ' If the next index is past the last loaded page but still inside the document, a batch is
        ' queued instead of moving. For example, with pages 0 and 1 loaded out of 10, pressing
        ' Next on index 1 loads more pages, and the user presses again to move.
        If (sbPage.Value + 1) > mnLastPage AndAlso (sbPage.Value + 1) < mnPages Then
            KillTimers()

            dtShowMore = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
            dtShowMore.Interval = TimeSpan.FromMilliseconds(100)
            dtShowMore.Start()
        Else
            ' Next is disabled when the move lands on the last index, and Previous is enabled for
            ' any index above 0.
            If sbPage.Value = sbPage.Maximum - 1 Then
                btnNext.IsEnabled = False
            End If
            sbPage.Value += 1
            If sbPage.Value > 0 Then
                btnPrevious.IsEnabled = True
            Else
                btnPrevious.IsEnabled = False
            End If
            rPage.Text = (sbPage.Value + 1).ToString
        End If
    End Sub

    Private Sub KillTimers()
        ' Stopping a timer and setting its WithEvents field to Nothing both end its ticks.
        ' btnNext_Click relies on dtShowMore being Nothing to know that no batch is queued.
        If dtShowDocument IsNot Nothing Then
            Try
                dtShowDocument.Stop()
            Catch
            End Try
            dtShowDocument = Nothing
        End If

        If dtShowMore IsNot Nothing Then
            Try
                dtShowMore.Stop()
            Catch
            End Try
            dtShowMore = Nothing

        End If
    End Sub

    Private Sub dtShowMore_Tick(sender As Object, e As EventArgs) Handles dtShowMore.Tick
        ' Like dtShowDocument_Tick, it keeps ticking while a load runs. mnLastPage is left as it
        ' is, so LoadGrid treats this as a later batch: it starts after the last loaded page and
        ' leaves the navigation alone.
        If moThread Is Nothing Then
        Else
            Exit Sub
        End If

        ' The current file is checked again because it may have been removed or cleared since it
        ' was first shown. If a check fails, the timers stop and the page is blanked.
        If String.IsNullOrEmpty(msCurrentPDF) Then
            KillTimers()
            imgImage.Source = Nothing
            Exit Sub
        End If

        If Not (IO.File.Exists(msCurrentPDF)) Then
            KillTimers()
            imgImage.Source = Nothing
            Exit Sub
        End If

        If String.IsNullOrEmpty(IO.Path.GetExtension(msCurrentPDF)) Then
            KillTimers()
            imgImage.Source = Nothing
            Exit Sub
        End If

        If IO.Path.GetExtension(msCurrentPDF).ToLower() <> ".pdf" Then
            KillTimers()
            imgImage.Source = Nothing
            Exit Sub
        End If

        KillTimers()

        If Application.Current Is Nothing Then
            LoadGrid(False)
        Else
            moThread = New Thread(Sub() LoadGrid(True))
            moThread.SetApartmentState(ApartmentState.STA)
            moThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Has an empty body. Its only caller invokes it through the dispatcher just to wait, not to do
    ''' any work.
    ''' </summary>
    Private Sub DummySub()

    End Sub

    '
    '   reset the value of the zoom textbox to trigger the change to 
    '   fit-to-width and update events
    '
    Private Sub gbtnFit_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gbtnFit.MouseLeftButtonUp
        ' Emptying the text raises tbZoom_TextChanged, which reads an empty value as fit to width.
        tbZoom.Text = String.Empty
    End Sub

    '
    '   calculate next zoom value either up or down in this sub
    '
    Private Sub SetNextOrPreviousZoomValue(bGoUp As Boolean)
        ' Steps the zoom to the next or previous stop of the ladder 6.25, 12.5, 25, 33.33, 50, 75,
        ' 100, 125, 150, 200, 300, 500. The current fit-to-width percentage is added as an extra
        ' stop when it lies between the value and the next rung. Nothing happens when the text box
        ' is empty or no document is set.
        If String.IsNullOrEmpty(tbZoom.Text) Then
            Exit Sub
        End If

        If String.IsNullOrEmpty(msCurrentPDF) Then
            Exit Sub
        End If

        '   Current fit to width setting
        Dim dFitToWidth As Double = 0
        Try
            ' Fit to width as a percentage, using the same width less 17 as tbZoom_TextChanged: an
            ' 817-wide viewer and an 800-wide page give 100. It stays 0 without a page or a
            ' ScrollViewer parent.
            dFitToWidth = 100 * (TryCast(gContainer.Parent, ScrollViewer).ActualWidth - 17) / imgImage.Source.Width
        Catch
        End Try

        '
        '   Working zoom
        '
        Dim dWork As Double = 0
        Try
            ' "(auto)", or any other text that does not parse, means the view is in fit mode, so
            ' stepping starts from the fit percentage.
            If Double.TryParse(tbZoom.Text, dWork) = False Then
                dWork = dFitToWidth
            End If
        Catch
        End Try

        If bGoUp Then
            '   Zoom plus
            Select Case True
                ' Going up, the first matching case wins. Each rung first checks whether the fit
                ' percentage lies above the current value by more than 0.01 but below the rung,
                ' and if so it stops at the fit percentage. With fit at 137.5: 100 goes to 125,
                ' 125 goes to 137.5, and from "(auto)" (137.5) the next step is 150.
                Case dWork < 6.25 And dFitToWidth < 6.25 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 6.25
                    dWork = 6.25
                Case dWork < 12.5 And dFitToWidth < 12.5 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 12.5
                    dWork = 12.5
                Case dWork < 25 And dFitToWidth < 25 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 25
                    dWork = 25
                Case dWork < 33.33 And dFitToWidth < 33.33 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 33.33
                    dWork = 33.33
                Case dWork < 50 And dFitToWidth < 50 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 50
                    dWork = 50
                Case dWork < 75 And dFitToWidth < 75 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 75
                    dWork = 75
                Case dWork < 100 And dFitToWidth < 100 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 100
                    dWork = 100
                Case dWork < 125 And dFitToWidth < 125 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 125
                    dWork = 125
                Case dWork < 150 And dFitToWidth < 150 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 150
                    dWork = 150
                Case dWork < 200 And dFitToWidth < 200 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 200
                    dWork = 200
                Case dWork < 300 And dFitToWidth < 300 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 300
                    dWork = 300
                Case dWork < 500 And dFitToWidth < 500 And dWork < dFitToWidth - 0.01
                    dWork = dFitToWidth
                Case dWork < 500
                    dWork = 500
                Case Else
                    ' Above 500 the zoom doubles, so 600 becomes 1200. Once doubling passes 5000,
                    ' tbZoom_TextChanged rejects the text and switches to fit to width, e.g. when
                    ' 4000 becomes 8000.
                    dWork = dWork * 2
            End Select
            ' Landing exactly on the fit value empties the text, so tbZoom_TextChanged switches to
            ' fit mode. Any other value is written with two decimals and group separators, which
            ' the default Double.TryParse style there accepts. Setting the text raises
            ' tbZoom_TextChanged, which does the actual resize.
            If dWork = dFitToWidth Then
                tbZoom.Text = String.Empty
                RaiseEvent ZoomSettingChanged()
            Else
                tbZoom.Text = Format(dWork, "N2")
                RaiseEvent ZoomSettingChanged()
            End If
        Else
            '   Zoom minus
            Select Case True
                ' Going down mirrors going up. Above 999 the value halves, e.g. 1200 to 600; below
                ' that, each rung stops at the fit percentage when it lies between the rung and
                ' the current value.
                Case dWork > 999
                    dWork = dWork / 2
                Case dWork > 500 And dFitToWidth > 500 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 500
                    dWork = 500
                Case dWork > 300 And dFitToWidth > 300 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 300
                    dWork = 300
                Case dWork > 200 And dFitToWidth > 200 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 200
                    dWork = 200
                Case dWork > 150 And dFitToWidth > 150 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 150
                    dWork = 150
                Case dWork > 125 And dFitToWidth > 125 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 125
                    dWork = 125
                Case dWork > 100 And dFitToWidth > 100 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 100
                    dWork = 100
                Case dWork > 75 And dFitToWidth > 75 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 75
                    dWork = 75
                Case dWork > 50 And dFitToWidth > 50 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 50
                    dWork = 50
                Case dWork > 33.33 And dFitToWidth > 33.33 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 33.33
                    dWork = 33.33
                Case dWork > 25 And dFitToWidth > 25 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 25
                    dWork = 25
                Case dWork > 12.5 And dFitToWidth > 12.5 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                Case dWork > 12.5
                    dWork = 12.5
                Case dWork > 6.25 And dFitToWidth > 6.25 And dWork > dFitToWidth + 0.01
                    dWork = dFitToWidth
                ' The floor is 6.25: any value not caught above, including one already at or below
                ' 6.25, ends there.
                Case Else
                    dWork = 6.25
            End Select
            If dWork = dFitToWidth Then
                tbZoom.Text = String.Empty
                RaiseEvent ZoomSettingChanged()
            Else
                tbZoom.Text = Format(dWork, "N2")
                RaiseEvent ZoomSettingChanged()
            End If
        End If
    End Sub


    Private Sub gbtnPlus_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gbtnPlus.MouseLeftButtonUp
        SetNextOrPreviousZoomValue(True)
    End Sub

    Private Sub gbtnMinus_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gbtnMinus.MouseLeftButtonUp
        SetNextOrPreviousZoomValue(False)
    End Sub

    Private Sub KHPDFViewer_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' In fit mode a resize empties the zoom text, so tbZoom_TextChanged recomputes the fit
        ' ratio for the new width. A fixed percentage is left as it is.
        If mbFitToWidth Then
            tbZoom.Text = String.Empty
        End If

    End Sub

End Class
