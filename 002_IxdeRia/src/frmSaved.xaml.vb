Imports System.Windows.Threading

Public Class frmSaved
    Public Sub New(nMilliseconds As Integer)
        MyBase.New()
        InitializeComponent()
        ' The timer resource exists only after InitializeComponent runs; passing 1500 gives a
        ' 1.5-second delay.
        DirectCast(Resources("oWaitASec"), DispatcherTimer).Interval = TimeSpan.FromMilliseconds(nMilliseconds)
    End Sub

    Private Sub frmSaved_Activated(sender As Object, e As EventArgs)
        ' The countdown begins when the window is activated, not when it is constructed.
        Call DirectCast(Resources("oWaitASec"), DispatcherTimer).Start()
    End Sub

    Private Sub GoAwayNow(sender As System.Object, e As System.EventArgs)
        ' A DispatcherTimer keeps ticking until it is stopped, so stop it before closing the
        ' window.
        Call DirectCast(sender, DispatcherTimer).Stop()
        Call Close()
    End Sub
End Class
