''' <summary>
''' The part's own settings key, HKCU\Software\Evlavel\RALRORIA (opened for writing, created when missing),
''' where the borderless windows keep their state (FormHandler: "&lt;window name&gt;Maximized").
''' </summary>
Friend Class RegCode
    Friend Shared Function GetAppRegistryKey() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evlavel\RALRORIA")
    End Function
End Class

''' <summary>
''' A call with no arguments and no result, queued on a dispatcher (ThreadedData).
''' </summary>
Friend Delegate Sub VoidCallback()
