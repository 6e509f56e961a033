''' <summary>
''' Can encapsulate several commands
''' </summary>
Public MustInherit Class Composite
    Inherits Command

    ''' <summary>
    ''' Children in insertion order; execute runs them in this order.
    ''' </summary>
    Private ReadOnly commands As List(Of Command)
    ''' <summary>
    ''' Children that were executed or redone, with the last one on top; undo works from here.
    ''' </summary>
    Private ReadOnly undoCommands As Stack(Of Command)
    Private ReadOnly redoCommands As Stack(Of Command)

    ''' <summary>
    ''' Invoked with True after every child has executed; subclasses may set it directly.
    ''' </summary>
    Protected after As Action(Of Boolean)

    Public Sub New()
        commands = New List(Of Command)
        undoCommands = New Stack(Of Command)
        redoCommands = New Stack(Of Command)
    End Sub

    Public Sub New(after As Action(Of Boolean))
        Me.New()
        Me.after = after
    End Sub

    Protected Sub AddCommand(command As Command)
        commands.Add(command)
    End Sub

    Public Overrides Sub execute()
        Try
            ' The whole batch sits between BeginChanges and EndChanges, and Finally ensures
            ' EndChanges runs even if a child throws.
            kData.BeginChanges()
            For Each command In commands
                command.SetKData(kData)
                command.execute()
                ' A child is pushed only after its execute succeeds, so a throwing child is never
                ' undone.
                undoCommands.Push(command)
            Next
        Finally
            kData.EndChanges()
        End Try
        If after IsNot Nothing Then after.Invoke(True)
    End Sub

    Public Overrides Sub undo()
        Try
            kData.BeginChanges()
            While undoCommands.Count > 0
                ' Peek, so a child that refuses its undo stays on the stack.
                Dim command = undoCommands.Peek
                command.undo()
                redoCommands.Push(undoCommands.Pop)
            End While
        Catch ex As NotUndoableException
            ' Re-applies the children already undone before rethrowing; with children A, B and C,
            ' if B refuses, C sits on the redo stack and is redone.
            redo()
            Throw ex
        Finally
            kData.EndChanges()
        End Try
    End Sub

    Public Overrides Sub redo()
        Try
            kData.BeginChanges()
            While redoCommands.Count > 0
                Dim command = redoCommands.Peek
                command.redo()
                undoCommands.Push(redoCommands.Pop)
            End While
        Catch ex As NotUndoableException
            ' Mirrors undo: a refused redo undoes the children already redone before rethrowing.
            undo()
            Throw ex
        Finally
            kData.EndChanges()
        End Try
    End Sub

End Class
