''' <summary>
''' Remove multible recipes
''' </summary>
Public Class RemoveRecipes
    Inherits Composite
    ''' <summary>
    ''' Counted while the children are built; GetTag uses it to choose a tag.
    ''' </summary>
    Private ReadOnly recipesCount As Integer

    Public Sub New(recipes As IEnumerable(Of Integer), after As Action(Of Boolean))
        MyBase.New(after)
        For Each recipe In recipes
            AddCommand(New RemoveRezept(recipe))
            recipesCount += 1
        Next
    End Sub

    Public Overrides Function GetTag() As String
        ' Exactly one recipe gives the single-delete tag; zero or several give the plural tag.
        If recipesCount = 1 Then
            Return "RezeptWirklichLöschenCaption"
        Else
            Return "RezepteLöschen"
        End If
    End Function
End Class
