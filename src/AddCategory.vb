''' <summary>
''' Add an category
''' </summary>
Public Class AddCategory
    Inherits Command

    ''' <summary>
    ''' Undo replaces this with the category found in the data, so a later redo re-adds the most
    ''' recent content.
    ''' </summary>
    Private category As Kategorie
    Private ReadOnly after As Action(Of Integer)

    Public Sub New(category As Kategorie, after As Action(Of Integer))
        Me.category = category
        ' Uid is reset to 0 on construction; redo keeps a nonzero Uid only when it is listed among
        ' the deleted categories in the sync data.
        Me.category.Uid = 0
        Me.after = after
    End Sub

    Public Overrides Sub execute()
        ' The key returned by AddNewCategory is stored on the category, so undo and the callback
        ' can find it.
        category.Key = kData.AddNewCategory(category.Name, category.Beschreibung)
        If after IsNot Nothing Then after.Invoke(category.Key)
    End Sub

    Public Overrides Sub undo()
        Dim modifiedCategory = kData.FindCategoryByKey(category.Key)
        ' Undo refuses when the category has been deleted or edited since it was added.
        If modifiedCategory Is Nothing OrElse Not modifiedCategory.IsContentEqual(category) Then Throw New NotUndoableException
        For Each recipe In kData.Rezepte.Values
            ' It also refuses while any recipe still references the category.
            If recipe.Kategorien.Contains(category.Key) Then Throw New NotUndoableException
        Next
        category = modifiedCategory
        kData.RemoveCategory(category.Key, True)
    End Sub

    Public Overrides Sub redo()
        ' Redo refuses when a category with the same name already exists.
        If kData.Kategorien.IndexOfName(category.Name) > -1 Then Throw New NotUndoableException
        If kData.Sync.GelöschteKategorien.Contains(category.Uid) Then
            kData.Sync.GelöschteKategorien.Remove(category.Uid)
        Else
            category.Uid = 0
        End If
        kData.AddCategory(category.Clone)
    End Sub

    Public Overrides Function GetTag() As String
        Return "NeuK"
    End Function

End Class
