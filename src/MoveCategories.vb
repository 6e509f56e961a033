''' <summary>
''' Move multible categories
''' </summary>
Public Class MoveCategories
    Inherits Composite

    ''' <summary>
    ''' Each tuple is the category key and its new position; moves run in the given order, each on
    ''' the positions left by the one before.
    ''' </summary>
    Public Sub New(categories As IEnumerable(Of Tuple(Of Integer, Integer)))
        For Each cat In categories
            Dim item1 = cat.Item1
            Dim item2 = cat.Item2
            AddCommand(New MoveCategory(item1, item2))
        Next
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorienVerschieben"
    End Function
End Class
