' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which is not
' on this machine. Only GetPath, called as VB6.GetPath and as Compatibility.VB6.Support.GetPath.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        ' The program's own folder, without a trailing separator, as VB6's App.Path gave it.
        Public Function GetPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
        End Function
    End Module
End Namespace
