' Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject, compiled into 002_AutoImport where
' $(OS) is not Windows_NT: the objects of the Kofax Capture stand-in are not COM objects, so there is no
' reference count to release and the framework's method would throw on them.
Namespace Global.System.Runtime.InteropServices
    Public NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
