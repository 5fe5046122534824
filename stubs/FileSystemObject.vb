' Stand-in for the COM Scripting.FileSystemObject (only FileExists), found by CreateObject under Mono.
Namespace Scripting
    <System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(path As String) As Boolean
            Return File.Exists(path)
        End Function
    End Class
End Namespace
