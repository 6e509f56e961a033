''' <summary>
''' Delete an recipe
''' </summary>
Public Class RemoveRezept
    Inherits Command

    Private ReadOnly recipeKey As Integer
    ''' <summary>
    ''' Clone of the recipe taken before deletion; undo re-adds a fresh clone of it.
    ''' </summary>
    Private undoRecipe As Rezept

    Public Sub New(recipeKey As Integer)
        Me.recipeKey = recipeKey
    End Sub

    Public Overrides Sub execute()
        ' Requires the recipe to exist when execute runs.
        undoRecipe = kData.FindRezeptByKey(recipeKey).Clone
        kData.RemoveRecipe(recipeKey, True)
    End Sub

    Public Overrides Sub undo()
        ' A Uid listed as deleted in the sync data is taken off that list; otherwise uUid is reset
        ' to 0.
        If kData.Sync.GelöschteRezepte.Contains(undoRecipe.Uid) Then
            kData.Sync.GelöschteRezepte.Remove(undoRecipe.Uid)
        Else
            undoRecipe.uUid = 0
        End If

        kData.AddRecipe(undoRecipe.Clone)
    End Sub

    Public Overrides Sub redo()
        Dim modifiedRecipe = kData.FindRezeptByKey(recipeKey)
        ' Redo refuses when the restored recipe is missing or differs from the snapshot.
        If modifiedRecipe Is Nothing OrElse Not modifiedRecipe.IsContentEqual(undoRecipe) Then Throw New NotUndoableException
        ' The snapshot is refreshed from the current recipe before the recipe is removed again.
        undoRecipe = modifiedRecipe.Clone
        kData.RemoveRecipe(recipeKey, True)
    End Sub

    Public Overrides Function GetTag() As String
        Return "RezeptWirklichLöschenCaption"
    End Function

End Class
