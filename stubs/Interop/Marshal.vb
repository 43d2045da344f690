' Stand-in for Marshal.ReleaseComObject, compiled into IxdeRia when not building on Windows. There is no COM here:
' the Office stand-in's objects are plain .NET objects, which the framework's ReleaseComObject refuses with an
' exception, so releasing them only answers that no reference is left. Declared in the project's own compilation,
' it wins over the framework's Marshal; ReleaseComObject is the only Marshal member IxdeRia uses.
Namespace Global.System.Runtime.InteropServices
    Friend NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
