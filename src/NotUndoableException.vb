''' <summary>
''' Thrown when the action can not be undone
''' </summary>
Public Class NotUndoableException
    Inherits Exception

End Class
