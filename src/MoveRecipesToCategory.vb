''' <summary>
''' Moves each listed recipe from one category to another, running one ReplaceRecipeCategory per
''' recipe as a single undoable step.
''' </summary>
Public Class MoveRecipesToCategory
    Inherits Composite

    Public Sub New(recipes As List(Of Integer), fromCategory As Integer, toCategory As Integer)
        For Each recipe In recipes
            AddCommand(New ReplaceRecipeCategory(recipe, fromCategory, toCategory))
        Next
    End Sub

    Public Overrides Function GetTag() As String
        Return "mnuVerschieben"
    End Function
End Class
