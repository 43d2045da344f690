' A WPF column-header user control that steps a column through NotSorted, SortedUp and SortedDown
' on each click of its enclosing GridViewColumnHeader, and shows a filter icon that reflects
' whether filter text is set. It does no sorting or filtering itself. It raises Sort, DoFilter and
' the popup events so the owner can do the work and read SortedState or Filter back. The enclosing
' header is captured when the mouse enters, so clicks are only seen after that. Flags set while
' the pointer is over the inner parts decide whether a mouse-down is swallowed or passed on.
Imports System.Windows.Forms

Partial Public Class GridHeaderControl
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' The click handler cycles through these values in the order NotSorted, SortedUp, SortedDown,
    ''' then back to NotSorted.
    ''' </summary>
    Public Enum SortingState
        NotSorted = 0
        SortedDown = 1
        SortedUp = 2

    End Enum

    Public Event HeaderClicked()
    Public Event Sort()
    Public Event DoFilter(sFilter As String)
    Public Event ShowFilterPopup()
    Public Event HideFilterPopup()
    ''' <summary>
    ''' Listeners answer by setting bVisible. If there is no handler, the caller's False stays and
    ''' the popup is treated as hidden.
    ''' </summary>
    Public Event IsFilterPopupVisible(ByRef bVisible As Boolean)


    Dim mbCanSort As Boolean = True
    Public Property CanSort As Boolean
        Set(value As Boolean)
            mbCanSort = value
            ' Turning sorting off resets the state, hides the arrow and raises Sort so listeners
            ' drop the ordering; no event if nothing was sorted.
            If value = False AndAlso mnSortedState <> SortingState.NotSorted Then
                mnSortedState = SortingState.NotSorted
                gcSortedUp.Visibility = Windows.Visibility.Collapsed
                gcSortedDown.Visibility = Windows.Visibility.Collapsed
                RaiseEvent Sort()
            End If
        End Set
        Get
            Return mbCanSort
        End Get
    End Property
    ''' <summary>
    ''' True while the pointer is over gHeader or either sort arrow; MouseDown reads it to decide
    ''' whether to pass the press on.
    ''' </summary>
    Dim mbOverHeader As Boolean = False
    Dim mbCanFilter As Boolean = True
    Dim mbFiltered As Boolean = False
    Dim msFilter As String = ""

    ''' <summary>
    ''' msHeaderText still holds its empty initializer here, so the text stays blank until
    ''' HeaderText is set.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        gcHeaderText.Text = msHeaderText

    End Sub

    ''' <summary>
    ''' When enabled, exactly one filter icon shows: gcFilter for empty text, gcFiltered otherwise.
    ''' Disabling hides both icons and clears the text. DoFilter is raised on every set, even if
    ''' nothing changed.
    ''' </summary>
    Public Property CanFilter As Boolean
        Set(value As Boolean)
            mbCanFilter = value
            If value = False Then
                gcFilter.Visibility = Windows.Visibility.Collapsed
                gcFiltered.Visibility = Windows.Visibility.Collapsed
                msFilter = ""
            Else
                If msFilter = "" Then
                    gcFiltered.Visibility = Windows.Visibility.Collapsed
                    gcFilter.Visibility = Windows.Visibility.Visible
                Else
                    gcFilter.Visibility = Windows.Visibility.Collapsed
                    gcFiltered.Visibility = Windows.Visibility.Visible
                End If
            End If
            RaiseEvent DoFilter(msFilter)
        End Set
        Get
            Return mbCanFilter
        End Get
    End Property

    ''' <summary>
    ''' Goes through CanFilter so the icon and DoFilter stay in step. While filtering is off, any
    ''' value is dropped; for example, setting "abc" leaves Filter as "" and raises DoFilter("").
    ''' </summary>
    Public Property Filter As String
        Set(value As String)
            If mbCanFilter Then
                msFilter = value
                CanFilter = True
            Else
                msFilter = ""
                CanFilter = False
            End If

        End Set
        Get
            Return msFilter
        End Get
    End Property

    Dim msHeaderText As String = ""
    Private WithEvents gcolHeader As System.Windows.Controls.GridViewColumnHeader
    Public Property HeaderText As String
        Get
            Return msHeaderText
        End Get
        Set(value As String)
            ' Any error setting the text block is ignored, and the value is still stored below.
            Try
                gcHeaderText.Text = value
            Catch ex As Exception

            End Try
            msHeaderText = value
        End Set
    End Property
    Dim mnSortedState As SortingState
    Public ReadOnly Property SortedState As SortingState
        Get
            Return mnSortedState
        End Get

    End Property

    ''' <summary>
    ''' Outside gHeader and the arrows, the press is marked handled so it does not reach the parent
    ''' column header. Over them, it passes through so the header can raise Click.
    ''' </summary>
    Private Sub GridHeaderControl_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If mbOverHeader = False Then
            e.Handled = True
        Else
            e.Handled = False
        End If

    End Sub

    ''' <summary>
    ''' Looks one or two levels up for the enclosing GridViewColumnHeader so that WithEvents hooks
    ''' its Click. If neither level is a header, gcolHeader becomes Nothing and clicks go
    ''' unobserved.
    ''' </summary>
    Private Sub GridHeaderControl_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Dim oHdr As GridHeaderControl = TryCast(sender, GridHeaderControl)
        If oHdr Is Nothing Then
            gcolHeader = Nothing
            Exit Sub
        End If
        Dim oParent As Object = Nothing

        gcolHeader = TryCast(oHdr.Parent, System.Windows.Controls.GridViewColumnHeader)
        If gcolHeader Is Nothing Then
            oParent = oHdr.Parent
            If oParent IsNot Nothing Then
                gcolHeader = TryCast(oParent.Parent, System.Windows.Controls.GridViewColumnHeader)
            End If
        End If
    End Sub


    ''' <summary>
    ''' HeaderClicked fires on every click, before any sort change. Arrow visibility stands in for
    ''' the stored state: none, then up, then down, then none, with Sort raised at each step. With
    ''' sorting off, both arrows are hidden and Sort is not raised.
    ''' </summary>
    Private Sub gcolHeader_Click(sender As Object, e As Windows.RoutedEventArgs) Handles gcolHeader.Click
        RaiseEvent HeaderClicked()
        If mbCanSort Then
            If gcSortedDown.Visibility = Windows.Visibility.Visible Then
                gcSortedDown.Visibility = Windows.Visibility.Collapsed
                gcSortedUp.Visibility = Windows.Visibility.Collapsed
                mnSortedState = SortingState.NotSorted
                RaiseEvent Sort()
            ElseIf gcSortedUp.Visibility = Windows.Visibility.Visible Then
                gcSortedUp.Visibility = Windows.Visibility.Collapsed
                gcSortedDown.Visibility = Windows.Visibility.Visible
                mnSortedState = SortingState.SortedDown
                RaiseEvent Sort()
            Else
                gcSortedUp.Visibility = Windows.Visibility.Visible
                gcSortedDown.Visibility = Windows.Visibility.Collapsed
                mnSortedState = SortingState.SortedUp
                RaiseEvent Sort()
            End If
        Else
            gcSortedUp.Visibility = Windows.Visibility.Collapsed
            gcSortedDown.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    ' header mouse movements for escape the draging
    Private Sub gHeader_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles gHeader.MouseEnter
        mbOverHeader = True
    End Sub

    Private Sub gHeader_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles gHeader.MouseLeave
        mbOverHeader = False
    End Sub

    Private Sub gcSortedUp_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles gcSortedUp.MouseEnter
        mbOverHeader = True
    End Sub

    Private Sub gcSortedUp_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles gcSortedUp.MouseLeave
        mbOverHeader = False
    End Sub

    Private Sub gcSortedDown_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles gcSortedDown.MouseEnter
        mbOverHeader = True
    End Sub

    Private Sub gcSortedDown_MouseLeave(sender As Object, e As Windows.Input.MouseEventArgs) Handles gcSortedDown.MouseLeave
        mbOverHeader = False
    End Sub

    ''' <summary>
    ''' Both filter icons toggle the popup: the owner is asked whether it is showing and then gets
    ''' the opposite request.
    ''' </summary>
    Private Sub gcFilter_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcFilter.MouseUp, gcFiltered.MouseUp
        Dim bVis As Boolean
        RaiseEvent IsFilterPopupVisible(bVis)
        If bVis Then
            RaiseEvent HideFilterPopup()
        Else
            RaiseEvent ShowFilterPopup()
        End If


    End Sub
End Class
