''' <summary>
''' Deletes several categories as one undoable step, using one RemoveCategory child per key in the
''' given order.
''' </summary>
Public Class RemoveCategories
    Inherits Composite

    Public Sub New(categories As IEnumerable(Of Integer))
        For Each item In categories
            AddCommand(New RemoveCategory(item))
        Next
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorienLöschen"
    End Function
End Class
