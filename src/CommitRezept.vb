''' <summary>
''' Edit a recipe
''' </summary>
Public Class CommitRezept
    Inherits Command

    Private ReadOnly originalKey As Integer
    ''' <summary>
    ''' Snapshot of the recipe before the edit, taken in execute and restored by undo.
    ''' </summary>
    Private original As Rezept
    Private modified As Rezept

    Public Sub New(originalKey As Integer, modified As Rezept)
        Me.originalKey = originalKey
        Me.modified = modified
    End Sub

    Public Overrides Sub execute()
        ' Execute must run before undo or redo, since both read original and modified.
        original = kData.FindRezeptByKey(originalKey)
        modified = modified.Clone
        kData.ReplaceRezept(originalKey, modified)
    End Sub

    Public Overrides Sub redo()
        Dim originalCurrent = kData.FindRezeptByKey(originalKey)
        ' Redo requires the recipe at originalKey to still equal the restored original.
        If originalCurrent Is Nothing OrElse Not originalCurrent.IsContentEqual(original) Then Throw New NotUndoableException
        modified = modified.Clone
        kData.ReplaceRezept(originalKey, modified)
    End Sub

    Public Overrides Sub undo()
        Dim modifiedCurrent = kData.FindRezeptByKey(modified.Key)
        ' Undo looks up the recipe by modified.Key rather than originalKey and requires its
        ' content to be unchanged.
        If modifiedCurrent Is Nothing OrElse Not modifiedCurrent.IsContentEqual(modified) Then Throw New NotUndoableException
        original = original.Clone
        kData.ReplaceRezept(modified.Key, original)
    End Sub

    Public Overrides Function GetTag() As String
        Return "RezeptBearbeiten"
    End Function

End Class
