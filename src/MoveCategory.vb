''' <summary>
''' Move an category
''' </summary>
Public Class MoveCategory
    Inherits Command

    Private ReadOnly categoryKey As Integer
    ''' <summary>
    ''' Index before the move, captured on execute and used as the undo target.
    ''' </summary>
    Private oldPosition As Integer
    Private ReadOnly newPosition As Integer

    Public Sub New(categoryKey As Integer, newPosition As Integer)
        Me.categoryKey = categoryKey
        Me.newPosition = newPosition
    End Sub

    Public Overrides Sub execute()
        oldPosition = kData.Kategorien.IndexOfKey(categoryKey)
        kData.MoveCategory(categoryKey, newPosition)
    End Sub

    Public Overrides Sub undo()
        ' Undo refuses unless the category is still at newPosition and oldPosition is still inside
        ' the list; an oldPosition of 5 with four categories (last index 3) is refused.
        If kData.Kategorien.IndexOfKey(categoryKey) <> newPosition OrElse kData.Kategorien.Count - 1 < oldPosition Then Throw New NotUndoableException
        kData.MoveCategory(categoryKey, oldPosition)
    End Sub

    Public Overrides Sub redo()
        ' Redo applies the same checks with the two positions swapped.
        If kData.Kategorien.IndexOfKey(categoryKey) <> oldPosition OrElse kData.Kategorien.Count - 1 < newPosition Then Throw New NotUndoableException
        kData.MoveCategory(categoryKey, newPosition)
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorieVerschieben"
    End Function

End Class
