Imports RalroRia.KHWPFCommon

Partial Public Class MatterSearchControl
    Inherits Global.System.Windows.Controls.UserControl

    Private _contentLoaded As Boolean

    Friend WithEvents txtAndOrUser3 As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblAndOrCaseCode As Global.System.Windows.Controls.TextBlock
    ''' <summary>
    ''' This works like rAndOrCaseDescMatterLabel. Change the wording through this Run, not through
    ''' lblAndOrCaseCode.Text, or the Run is lost.
    ''' </summary>
    Friend WithEvents rAndOrCaseCodeMatterLabel As Global.System.Windows.Documents.Run
    Friend WithEvents txtAndOrCaseCode As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblAndOrOldRef As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtAndOrOldRef As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblAndOrYourRef As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtAndOrYourRef As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblAndOrHandler As Global.System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The handler list is an MSLookupControl, while the department and work type lists are plain
    ''' ComboBoxes. Code that handles the three lists alike cannot rely on ComboBox members here.
    ''' </summary>
    Friend WithEvents Combo_AndOrHandlerList As Global.RalroRia.MSLookupControl
    Friend WithEvents lblAndOrDept As Global.System.Windows.Controls.TextBlock
    Friend WithEvents Combo_AndOrDeptList As Global.System.Windows.Controls.ComboBox
    Friend WithEvents lblAndOrWorkType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents Combo_AndOrWorktypeList As Global.System.Windows.Controls.ComboBox
    Friend WithEvents lblMaxResults As Global.System.Windows.Controls.TextBlock
    Friend WithEvents gMaxResults As Global.System.Windows.Controls.Grid
    Friend WithEvents cbStoreMaxResults As Global.System.Windows.Controls.CheckBox
    ''' <summary>
    ''' The maximum result count arrives as free text. Any use as a number must cope with empty,
    ''' non-numeric, negative or overflowing input.
    ''' </summary>
    Friend WithEvents txtMaxResult As Global.System.Windows.Controls.TextBox
    Friend WithEvents gMattersView As Global.System.Windows.Controls.GridView
    Friend WithEvents gHCode As Global.RalroRia.GridHeaderControl
    Friend WithEvents ghCodePopup As Global.System.Windows.Controls.Primitives.Popup
    Friend WithEvents gHCodeFilter As Global.System.Windows.Controls.TextBox
    Friend WithEvents gFEColumn As Global.System.Windows.Controls.GridViewColumn
    Friend WithEvents gdfControl As Global.System.Windows.Controls.Grid
    Friend WithEvents dfControl As Global.KHDocFolderTree.DocFolderControl
    Friend WithEvents gDocFoldersToggle As Global.System.Windows.Controls.Grid
    Friend WithEvents tbDocFoldersToggle As Global.System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The toggle glyph is turned by changing this transform's Angle. Replacing the TextBlock's
    ''' RenderTransform would leave this field pointing at a transform that is no longer drawn.
    ''' </summary>
    Friend WithEvents tbDocFoldersToggleAngle As Global.System.Windows.Media.RotateTransform
    Friend WithEvents gDocFolderTreeBorder As Global.System.Windows.Controls.Border
    Friend WithEvents gDocFolderTreeLabel As Global.System.Windows.Controls.TextBlock
    Friend WithEvents gDocFolderTreePin As Global.System.Windows.Controls.Grid

#Region "EventHandlers"
    ''' <summary>
    ''' This delegate carries no arguments, so a handler is not told which folders were chosen.
    ''' </summary>
    Public Delegate Sub DocFoldersSelectedEventHandler()
    ''' <summary>
    ''' This has the same signature as ItemSelectedEventHandler but is a separate delegate type. An
    ''' instance of one cannot be assigned to a variable of the other without creating a new
    ''' delegate.
    ''' </summary>
    Public Delegate Sub ItemNavigatedEventHandler(ByVal oItem As MatterListEntry)
    Public Delegate Sub ItemSelectedEventHandler(ByVal oItem As MatterListEntry)

#End Region

End Class
