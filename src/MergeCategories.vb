''' <summary>
''' Meges mutiple categories
''' </summary>
Public Class MergeCategories
    Inherits Composite

    Public Sub New(categories As IEnumerable(Of Integer), newName As String, newDescription As String)
        ' -1 marks that no first key has been seen; keys 4, 7 and 9 give merges (4,7) and (4,9),
        ' then a commit that renames category 4.
        Dim firstCategory = -1
        For Each cat In categories
            If firstCategory = -1 Then
                firstCategory = cat
            Else
                AddCommand(New MergeTwoCategories(firstCategory, cat))
            End If
        Next
        AddCommand(New CommitCategory(firstCategory, New Kategorie(newName, newDescription)))
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorienVereinen"
    End Function
End Class
