' Stand-in for ValdaVio.UpdateLib (the maker's update library): only the runtime check.
Namespace ValdaVio.UpdateLib
    Public Class Update
        Public Shared Function IsRunningOnMono() As Boolean
            Return Type.GetType("Mono.Runtime") IsNot Nothing
        End Function
    End Class
End Namespace
