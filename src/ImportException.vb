''' <summary>
''' Caught per file by ImportFile, which records its message and continues.
''' </summary>
Public Class ImportException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
