''' <summary>
''' Delete an category
''' </summary>
Public Class RemoveCategory
    Inherits Composite

    Private ReadOnly categoryKey As Integer
    ''' <summary>
    ''' Snapshot of the deleted category, re-added by undo.
    ''' </summary>
    Private undoCategory As Kategorie
    ''' <summary>
    ''' List index of the category before deletion, so undo restores the same order.
    ''' </summary>
    Private position As Integer

    Public Sub New(categoryKey As Integer)
        Me.categoryKey = categoryKey
    End Sub

    Public Overrides Sub execute()
        For Each recipe In kData.Rezepte.Values
            If recipe.Kategorien.Contains(categoryKey) Then
                ' Each recipe in the category loses it; passing -1 as the added key means nothing
                ' is added.
                AddCommand(New ReplaceRecipeCategory(recipe.Key, categoryKey, -1))
            End If
        Next
        Try
            kData.BeginChanges()
            MyBase.execute()
            ' The snapshot is taken after the recipes are detached and before the category is
            ' removed.
            undoCategory = kData.FindCategoryByKey(categoryKey)
            position = kData.Kategorien.IndexOf(undoCategory)
            kData.RemoveCategory(categoryKey, True)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Sub undo()
        ' Undo refuses when a category with the same name now exists; the check runs before
        ' BeginChanges, so nothing changes when it fails.
        If kData.Kategorien.IndexOfName(undoCategory.Name) > -1 Then Throw New NotUndoableException
        Try
            kData.BeginChanges()
            MyBase.undo()
            ' A Uid listed as deleted in the sync data is taken off that list and kept; otherwise
            ' the Uid is reset to 0.
            If kData.Sync.GelöschteKategorien.Contains(undoCategory.Uid) Then
                kData.Sync.GelöschteKategorien.Remove(undoCategory.Uid)
            Else
                undoCategory.Uid = 0
            End If
            ' The category is re-inserted at its old index after the recipes have been given it
            ' back.
            kData.AddCategory(undoCategory, position)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Sub redo()
        Try
            kData.BeginChanges()
            Dim newCategory = kData.FindCategoryByKey(categoryKey)
            ' Redo refuses unless the restored category is unchanged since the undo.
            If newCategory Is Nothing OrElse Not newCategory.IsContentEqual(undoCategory) Then Throw New NotUndoableException
            MyBase.redo()
            ' The current object becomes the snapshot for the next undo.
            undoCategory = newCategory
            kData.RemoveCategory(categoryKey, True)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorieLöschen"
    End Function

End Class
