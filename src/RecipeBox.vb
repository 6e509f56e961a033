''' <summary>
''' A list of recipe keys tied to a KochbuchData, which raises RecipeBoxContentChanged whenever its
''' contents change. RefreshRecipeBox removes keys whose recipes no longer exist. It runs after
''' every add and whenever the data's DataChanged event reports changed recipes. Reset switches to a
''' new data source and empties the list.
''' </summary>
Public Class RecipeBox
    Inherits List(Of Integer)


    Public Event RecipeBoxContentChanged()

    Public Sub Reset(data As KochbuchData)
        Me.kData = data
        Me.Clear()
        RaiseEvent RecipeBoxContentChanged()
    End Sub

    Public Sub RefreshRecipeBox()
        If kData Is Nothing Then
            If Me.Count > 0 Then
                Me.Clear()
                RaiseEvent RecipeBoxContentChanged()
            End If
        Else
            Dim removed = False
            For index = Me.Count - 1 To 0 Step -1
                If kData.RecipeExists(Me(index)) = False Then
                    Me.RemoveAt(index)
                    removed = True
                End If
            Next
            If removed Then RaiseEvent RecipeBoxContentChanged()
        End If
    End Sub

    Public Sub ReplaceRecipeBoxContent(recipeKeys As IList(Of Integer))
        ' AddToRecipeBox raises the event only when something was added. Replacing a non-empty box
        ' with an empty list adds nothing, so the event is raised here instead.
        Dim fireEvent = recipeKeys.Count = 0 AndAlso Me.Count > 0
        Me.Clear()
        AddToRecipeBox(recipeKeys)
        If fireEvent Then RaiseEvent RecipeBoxContentChanged()
    End Sub

    Public Function AddToRecipeBox(recipeKeys As IList(Of Integer)) As Integer
        Dim count = 0
        ' Only the entries present before this call are searched, so duplicates within the input
        ' are all added. Example: box {1} with input {2,2} adds 2 twice and returns 2.
        If Me.Count = 0 Then
            Me.AddRange(recipeKeys)
            count = recipeKeys.Count
        Else
            Dim length = Me.Count
            For Each key In recipeKeys
                If Me.IndexOf(key, 0, length) = -1 Then
                    count += 1
                    Me.Add(key)
                End If
            Next
        End If
        ' Pruning can raise its own event, so one add may signal twice.
        RefreshRecipeBox()
        If count > 0 Then RaiseEvent RecipeBoxContentChanged()
        Return count
    End Function

    Public Function GetRecipeBoxRecipes() As IList(Of Rezept)
        If kData Is Nothing Then
            Return New List(Of Rezept)()
        Else
            Return kData.GetRecipeListByKey(Me)
        End If
    End Function

    Public Sub ClearRecipeBox()
        If Me.Count <> 0 Then
            Me.Clear()
            RaiseEvent RecipeBoxContentChanged()
        End If
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clause below follows whichever object Reset assigns.
    ''' </summary>
    Private WithEvents kData As KochbuchData

    Sub New(ByVal data As KochbuchData)
        kData = data
    End Sub

    ''' <summary>
    ''' Only changed recipes can invalidate stored keys, so category and image changes are ignored.
    ''' </summary>
    Private Sub data_DataChanged(kategorienKey As ICollection(Of Integer), rezepteKey As ICollection(Of Integer), bilderKey As ICollection(Of String)) Handles kData.DataChanged
        If rezepteKey.Count > 0 Then
            RefreshRecipeBox()
        End If
    End Sub
End Class
