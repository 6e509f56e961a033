''' <summary>
''' Add mutiple recipes
''' </summary>
Public Class AddRezepte
    Inherits Composite

    ''' <summary>
    ''' Keys reported by each child AddRezept's callback, in execution order.
    ''' </summary>
    Private ReadOnly added As List(Of Integer)

    Public Sub New(recipes As IEnumerable(Of Rezept), after As Action(Of ICollection(Of Integer)))
        added = New List(Of Integer)
        For Each recipe In recipes
            AddCommand(New AddRezept(recipe, Sub(key)
                                                 added.Add(key)
                                             End Sub))
        Next
        ' Wraps the caller's callback: on True it receives the collected keys, otherwise an empty
        ' list.
        Me.after = Sub(result)
                       If result Then
                           after.Invoke(added)
                       Else
                           after.Invoke(New List(Of Integer))
                       End If
                   End Sub
    End Sub

    Public Overrides Function GetTag() As String
        Return "RezepteHinzufügen"
    End Function
End Class
