''' <summary>
''' Move multible categories
''' </summary>
Public Class MoveCategories
    Inherits Composite

    Public Sub New(categories As IEnumerable(Of Tuple(Of Integer, Integer)))
        For Each cat In categories
            ' Item1 is the category key and Item2 its target position; the moves run in the given
            ' order.
            AddCommand(New MoveCategory(cat.Item1, cat.Item2))
        Next
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorienVerschieben"
    End Function
End Class
