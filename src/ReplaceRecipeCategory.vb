''' <summary>
''' Swaps one category key on a recipe for another, where -1 on either side means no removal or no
''' addition. Execute records which changes actually happened, and undo and redo replay only those,
''' writing the recipe back through ReplaceRezept each time.
''' </summary>
Public Class ReplaceRecipeCategory
    Inherits Command

    Private ReadOnly recipeKey As Integer
    Private removedCategoryKey As Integer
    Private addedCategoryKey As Integer

    Public Sub New(recipeKey As Integer, removedCategoryKey As Integer, addedCategoryKey As Integer)
        Me.recipeKey = recipeKey
        Me.removedCategoryKey = removedCategoryKey
        Me.addedCategoryKey = addedCategoryKey
    End Sub

    Public Overrides Sub execute()
        Dim recipe = kData.FindRezeptByKey(recipeKey)
        ' If the recipe did not hold removedCategoryKey, the key becomes -1, so undo will not add
        ' a category the recipe never had.
        If removedCategoryKey > -1 AndAlso Not recipe.Kategorien.Remove(removedCategoryKey) Then removedCategoryKey = -1
        ' An Add that reports no change also becomes -1; replacing 5 by 3 on a recipe in 3 and 5
        ' removes 5, so undo re-adds 5 and keeps 3.
        If addedCategoryKey > -1 AndAlso Not recipe.Kategorien.Add(addedCategoryKey) Then addedCategoryKey = -1
        kData.ReplaceRezept(recipeKey, recipe)
    End Sub

    Public Overrides Sub redo()
        Dim recipe = kData.FindRezeptByKey(recipeKey)
        ' Unlike execute, undo and redo refuse when the recipe has been deleted.
        If recipe Is Nothing Then Throw New NotUndoableException
        If removedCategoryKey > -1 Then recipe.Kategorien.Remove(removedCategoryKey)
        If addedCategoryKey > -1 Then recipe.Kategorien.Add(addedCategoryKey)
        kData.ReplaceRezept(recipeKey, recipe)
    End Sub

    Public Overrides Sub undo()
        Dim recipe = kData.FindRezeptByKey(recipeKey)
        If recipe Is Nothing Then Throw New NotUndoableException
        If removedCategoryKey > -1 Then recipe.Kategorien.Add(removedCategoryKey)
        If addedCategoryKey > -1 Then recipe.Kategorien.Remove(addedCategoryKey)
        kData.ReplaceRezept(recipeKey, recipe)
    End Sub

    Public Overrides Function GetTag() As String
        Return "RezeptKategorieErsetzen"
    End Function
End Class
