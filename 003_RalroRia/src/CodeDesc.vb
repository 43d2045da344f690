''' <summary>
''' Holds a code string paired with its description text.
''' </summary>
Public Class CodeDesc
    Public Property Code As String
    Public Property Description As String
End Class
