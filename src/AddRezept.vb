''' <summary>
''' Add an recipe
''' </summary>
Public Class AddRezept
    Inherits Command

    ''' <summary>
    ''' Undo replaces this with the recipe found in the data, so redo restores the latest content.
    ''' </summary>
    Private rezept As Rezept
    Private ReadOnly after As Action(Of Integer)

    Public Sub New(rezept As Rezept, after As Action(Of Integer))
        Me.rezept = rezept
        Me.after = after
        ' Resets uUid to 0; redo later reads Uid to decide whether to take it off
        ' GelöschteRezepte.
        rezept.uUid = 0
    End Sub

    Public Sub New(AktuelleKategorieKey As Integer, after As Action(Of Integer))
        ' Builds a new recipe named with the translated "NeuesRezept" text, placed in the given
        ' category.
        Me.New(New Rezept(KochbuchManager.Übersetzen.Translate("NeuesRezept"), AktuelleKategorieKey), after)
    End Sub

    Public Overrides Sub execute()
        ' Only the key of the added clone is kept, and the callback receives it.
        rezept.Key = kData.AddNewRecipe(rezept.Clone).Key
        If after IsNot Nothing Then after.Invoke(rezept.Key)
    End Sub

    Public Overrides Sub undo()
        Dim modifiedRecipe = kData.FindRezeptByKey(rezept.Key)
        ' Undo refuses when the recipe is gone or its content differs from what was added.
        If modifiedRecipe Is Nothing OrElse Not modifiedRecipe.IsContentEqual(rezept) Then Throw New NotUndoableException
        rezept = modifiedRecipe
        kData.RemoveRecipe(rezept.Key, True)
    End Sub

    Public Overrides Sub redo()
        If kData.Sync.GelöschteRezepte.Contains(rezept.Uid) Then
            kData.Sync.GelöschteRezepte.Remove(rezept.Uid)
        Else
            rezept.uUid = 0
        End If
        kData.AddRecipe(rezept.Clone)
    End Sub

    Public Overrides Function GetTag() As String
        Return "mnuNeu"
    End Function

End Class
