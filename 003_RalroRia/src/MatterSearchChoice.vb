''' <summary>
''' Holds one option's text plus default, selected and request-action flags, all starting False.
''' </summary>
Public Class MatterSearchChoice

    Public Property ButtonOption As String
    Public Property DefaultOption As Boolean
    Public Property Selected As Boolean
    Public Property RequestAction As Boolean = False


End Class
