''' <summary>
''' Signals that the server answered 403 and a new login is needed.
''' </summary>
Friend Class LoginRequiredException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub
End Class
