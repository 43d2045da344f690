' Declares three delegate types nested in the matter search control: one takes no arguments, and
' two receive a MatterListEntry.
Imports RalroRia.KHWPFCommon

Partial Public Class MatterSearchControl
    Inherits Global.System.Windows.Controls.UserControl

#Region "EventHandlers"
    Public Delegate Sub DocFoldersSelectedEventHandler()
    ''' <summary>
    ''' Has the same signature as ItemSelectedEventHandler, so one method can be bound to either
    ''' delegate type.
    ''' </summary>
    Public Delegate Sub ItemNavigatedEventHandler(ByVal oItem As MatterListEntry)
    Public Delegate Sub ItemSelectedEventHandler(ByVal oItem As MatterListEntry)

#End Region

End Class
