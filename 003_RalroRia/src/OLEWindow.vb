' Reads the native window handle of a COM object through IOleWindow; GetHwnd wraps the constructor
' so any failed cast or call yields IntPtr.Zero.
Imports System.Runtime.InteropServices

Class OLEWindow

    <ComImport(), Guid("00000114-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IOleWindow
        Sub GetWindow(<Out> ByRef phwnd As IntPtr)
        Sub ContextSensitiveHelp(<[In], MarshalAs(UnmanagedType.Bool)> ByVal fEnterMode As Boolean)
    End Interface

    Property hWnd As IntPtr = IntPtr.Zero

    Public Sub New(oOriginal As Object)

        Dim oWin As IOleWindow = Nothing

        Try
            ' TryCast queries the COM object for this interface and gives Nothing if the object
            ' does not support it.
            oWin = TryCast(oOriginal, IOleWindow)
        Catch exIO As Exception
        End Try

        If oWin IsNot Nothing Then
            Try
                ' Passing the property ByRef makes VB copy the returned handle back into hWnd
                ' after the call.
                oWin.GetWindow(hWnd)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Shared Function GetHwnd(oOriginal As Object) As IntPtr

        GetHwnd = IntPtr.Zero

        Dim oWin As OLEWindow = Nothing

        Try
            oWin = New OLEWindow(oOriginal)
        Catch ex As Exception
        End Try

        If oWin IsNot Nothing Then
            GetHwnd = oWin.hWnd
        End If

        oWin = Nothing

    End Function


End Class
