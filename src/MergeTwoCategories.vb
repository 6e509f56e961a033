''' <summary>
''' Merge 2 categories
''' </summary>
Public Class MergeTwoCategories
    Inherits Composite
    ''' <summary>
    ''' Surviving category; recipes in the second category are moved here.
    ''' </summary>
    Private ReadOnly firstCategoryKey As Integer
    Private ReadOnly secondCategoryKey As Integer
    ''' <summary>
    ''' Snapshot of the removed second category, re-added by undo at the same list index.
    ''' </summary>
    Private undoCategory As Kategorie
    ''' <summary>
    ''' List index of the second category, taken just before it is removed.
    ''' </summary>
    Private position As Integer

    Public Sub New(firstCategoryKey As Integer, secondCategoryKey As Integer)
        Me.firstCategoryKey = firstCategoryKey
        Me.secondCategoryKey = secondCategoryKey
    End Sub

    Public Overrides Sub execute()
        ' Children are collected at execute time from the recipes that reference the second key.
        For Each recipe In kData.Rezepte.Values
            If recipe.Kategorien.Contains(secondCategoryKey) Then
                AddCommand(New ReplaceRecipeCategory(recipe.Key, secondCategoryKey, firstCategoryKey))
            End If
        Next
        Try
            ' This bracket spans both the child batch, which opens its own Begin/End pair, and the
            ' removal.
            kData.BeginChanges()
            MyBase.execute()
            ' The snapshot is taken after the recipes are reassigned and before the category is
            ' removed.
            undoCategory = kData.FindCategoryByKey(secondCategoryKey)
            position = kData.Kategorien.IndexOf(undoCategory)
            kData.RemoveCategory(secondCategoryKey, True)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Sub undo()
        Try
            kData.BeginChanges()
            ' The recipes get the second category back first, then the category itself is
            ' re-added.
            MyBase.undo()
            ' A Uid listed as deleted in the sync data is taken off that list and kept; otherwise
            ' the Uid is reset to 0.
            If kData.Sync.GelöschteKategorien.Contains(undoCategory.Uid) Then
                kData.Sync.GelöschteKategorien.Remove(undoCategory.Uid)
            Else
                undoCategory.Uid = 0
            End If
            kData.AddCategory(undoCategory, position)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Sub redo()
        Try
            kData.BeginChanges()
            Dim kategorieAktuell = kData.FindCategoryByKey(secondCategoryKey)
            ' Redo refuses unless the re-added second category is unchanged since the undo.
            If kategorieAktuell Is Nothing OrElse Not kategorieAktuell.IsContentEqual(undoCategory) Then Throw New NotUndoableException
            MyBase.redo()
            ' The current object becomes the new snapshot for a later undo.
            undoCategory = kategorieAktuell
            kData.RemoveCategory(secondCategoryKey, True)
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorienVereinen"
    End Function

End Class
