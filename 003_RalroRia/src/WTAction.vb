''' <summary>
''' Holds one action's fields as auto-implemented String properties, with no validation, so
''' Priority, Highlighted and Billable stay text.
''' </summary>
Public Class WTAction
    Public Property ActionCode As String
    Public Property DESC As String
    Public Property ActionCategory As String
    Public Property Status As String
    Public Property Priority As String
    Public Property Publisher As String
    Public Property Highlighted As String
    Public Property Billable As String
End Class
