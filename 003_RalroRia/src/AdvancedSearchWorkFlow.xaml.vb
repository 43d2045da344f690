' Holds the matter search control's events, its shared and per-instance state for listing matters
' and doc folders, and the properties that expose that state. Shared fields keep one value for
' every instance of the control in the process, while the other fields are per instance. The
' StartExpanded and ShowOpenClosedOptions setters also change grid visibility. Hiding the
' open/closed choices turns the recent-cases option back on and lists matters again.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports KHCommonControls.ControlHelper
Imports KHCommonControls.WPFControlHelper

Partial Public Class MatterSearchControl
    Inherits UserControl

    Public Event ItemSelected As ItemSelectedEventHandler
    Public Event ItemNavigated As ItemNavigatedEventHandler
    Public Event DocFoldersSelected As DocFoldersSelectedEventHandler

    ''' <summary>
    ''' Shared, so every instance reads and writes one value.
    ''' </summary>
    Public Shared Property msCurrentHandler As String

    Dim mbStartExpanded As Boolean
    Private WithEvents mdtDelayedListMatters As System.Windows.Forms.Timer
    Private Shared mbFirstTimeFillMatterList As Boolean = True
    Private Shared msMatterListSQL As String = ""
    Friend Shared msDefaultMaxResult As String = ""
    ''' <summary>
    ''' Starts at Date.MinValue, which is earlier than any real time a list read could record.
    ''' </summary>
    Private Shared mdLastTimeListRead As Date = Date.MinValue
    Private Shared msLastSQL As String = String.Empty
    Private mnMatterCodeWidth As Integer

    ''' <summary>
    ''' Shared, so the pin choice is common to every instance.
    ''' </summary>
    Private Shared mbPinDocFolders As Boolean = False

    Private WithEvents moMatterDoubleclicked As System.Windows.Forms.Timer
    Friend UCW As UCWinControls = New UCWinControls

    Private mbUseDocFolders As Boolean
    Private msDocFolderDefaultRootName As String
    Private moMultiSelectDocFolders As Xml.XmlDocument
    Private mbNewMatterForDocfolders As Boolean
    Private mnLoadAttempts As Integer
    Private moMatterGridColumnsOriginalOrder As Dictionary(Of Integer, GridViewColumn)
    Const mnMatterGridColumnsVersion As Integer = 1 'increment this when column setup changes, to make all users pick up the changes

#Region " Properties "
    Public ReadOnly Property MultiSelectDocFolders As Xml.XmlDocument
        Get
            Return moMultiSelectDocFolders
        End Get
    End Property

    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property

    Public Property DocFolderDefaultRootName As String
        Get
            Return msDocFolderDefaultRootName
        End Get
        Set(value As String)
            msDocFolderDefaultRootName = value
        End Set
    End Property

    Property StartExpanded As Boolean
        Get
            Return mbStartExpanded
        End Get
        Set(value As Boolean)
            mbStartExpanded = value
            ' Setting True only shows the extra options, and setting False leaves their visibility
            ' unchanged. Any error while setting it is swallowed.
            Try
                If mbStartExpanded Then grdExtraOptions.Visibility = System.Windows.Visibility.Visible
            Catch
            End Try

        End Set
    End Property

    Property ShowOpenClosedOptions As Boolean
        Get
            Return mbShowOpenClosedOptions
        End Get

        Set(value As Boolean)
            mbShowOpenClosedOptions = value
            Try
                ' Named XAML elements can still be Nothing if this is set before they exist, so
                ' the stored value is kept and the visibility change is skipped.
                If grdMatterChoices IsNot Nothing Then
                    If mbShowOpenClosedOptions Then
                        grdMatterChoices.Visibility = System.Windows.Visibility.Visible
                    Else
                        grdMatterChoices.Visibility = Visibility.Collapsed
                        'if previously selected open or closed matter show recent cases now
                        If Not RAD_CasesRecent.IsChecked Then
                            RAD_CasesRecent.IsChecked = True
                            ' Matters are listed again only when the radio selection actually
                            ' changed, so hiding the options while recent is already selected runs
                            ' no new query.
                            ListMatters()
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

#End Region

End Class
