''' <summary>
''' Edit an category
''' </summary>
Public Class CommitCategory
    Inherits Command

    Private ReadOnly originalKey As Integer
    ''' <summary>
    ''' Captured on execute; undo writes a clone of it back.
    ''' </summary>
    Private original As Kategorie
    Private modified As Kategorie

    Public Sub New(originalKey As Integer, modified As Kategorie)
        Me.originalKey = originalKey
        Me.modified = modified
    End Sub

    Public Overrides Sub execute()
        original = kData.FindCategoryByKey(originalKey)
        modified = modified.Clone
        ' Requires originalKey to exist, because a missing category leaves original Nothing and
        ' reading its Key throws.
        kData.ReplaceCategory(original.Key, modified)
    End Sub

    Public Overrides Sub redo()
        Dim originalCurrent = kData.FindCategoryByKey(original.Key)
        ' Redo proceeds only while the restored original is unchanged.
        If originalCurrent Is Nothing OrElse Not originalCurrent.IsContentEqual(original) Then Throw New NotUndoableException
        modified = modified.Clone
        kData.ReplaceCategory(original.Key, modified)
    End Sub

    Public Overrides Sub undo()
        Dim modifiedCurrent = kData.FindCategoryByKey(modified.Key)
        ' Undo proceeds only while the edited category still matches modified.
        If modifiedCurrent Is Nothing OrElse Not modifiedCurrent.IsContentEqual(modified) Then Throw New NotUndoableException
        original = original.Clone
        ' The restore goes through modified.Key, and original is re-cloned before each restore.
        kData.ReplaceCategory(modified.Key, original)
    End Sub

    Public Overrides Function GetTag() As String
        Return "KategorieBearbeiten"
    End Function

End Class
