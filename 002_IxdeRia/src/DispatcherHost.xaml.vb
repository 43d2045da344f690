Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for DispatcherHost.xaml
''' </summary>
Partial Public Class DispatcherHost
  Inherits Window

  ''' <summary>
  ''' InitializeComponent builds the window from DispatcherHost.xaml and must run first.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

End Class
