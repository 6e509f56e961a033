''' <summary>
''' Base for undoable edits; SetKData must supply the data before execute, undo or redo runs.
''' </summary>
Public MustInherit Class Command

    Protected kData As KochbuchData

    Public MustOverride Sub execute()
    Public MustOverride Sub undo()
    Public MustOverride Sub redo()

    Public MustOverride Function GetTag() As String

    Friend Sub SetKData(kData As KochbuchData)
        Me.kData = kData
    End Sub

End Class
