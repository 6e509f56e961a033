''' <summary>
''' Duplicates recipes: at execute time each recipe is cloned by key, its name gets a translated
''' copy suffix, and a child AddRezept adds it while its callback collects the new key. The caller's
''' callback receives those keys.
''' </summary>
Public Class DuplicateRecipe
    Inherits Composite
    Private ReadOnly recipeKeys As ICollection(Of Integer)
    Private ReadOnly newRecipeKeys As List(Of Integer)

    Public Sub New(recipeKeys As ICollection(Of Integer), after As Action(Of ICollection(Of Integer)))
        newRecipeKeys = New List(Of Integer)
        ' The result flag is ignored; the collected keys are always passed.
        Me.after = Sub(result) after.Invoke(newRecipeKeys)
        Me.recipeKeys = recipeKeys
    End Sub


    Public Overrides Sub execute()
        For Each rKey In recipeKeys
            Dim newRecipe = kData.Rezepte(rKey).Clone
            newRecipe.Name &= " - (" & KochbuchManager.Übersetzen.Translate("Kopie") & ")"
            AddCommand(New AddRezept(newRecipe,
                                     Sub(rKeyNew)
                                         newRecipeKeys.Add(rKeyNew)
                                     End Sub))
        Next
        MyBase.execute()
    End Sub

    Public Overrides Function GetTag() As String
        Return "RezeptDuplizieren"
    End Function
End Class
