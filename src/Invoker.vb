''' <summary>
''' Keeps the history of commands: execute pushes the command and clears redo history, undo and redo
''' move a command between the two stacks, and each change raises UndoRedoChange with the current
''' availability.
''' </summary>
Public Class Invoker
    Private ReadOnly undoCommands As New Stack(Of Command)
    Private ReadOnly redoCommands As New Stack(Of Command)

    Public Delegate Sub UndoRedoChangeEventHandler(canUndo As Boolean, canRedo As Boolean)
    Public Event UndoRedoChange As UndoRedoChangeEventHandler

    Public Sub execute(command As Command)
        undoCommands.Push(command)
        ' Running a new command discards any redo history.
        redoCommands.Clear()
        command.execute()
        RaiseEvent UndoRedoChange(CanUndo, CanRedo)
    End Sub

    Public Sub undo()
        If CanUndo() Then
            Dim command = undoCommands.Pop()
            Try
                ' If the command refuses its undo, it is dropped and the whole undo history is
                ' cleared.
                command.undo()
                redoCommands.Push(command)
            Catch notundoable As NotUndoableException
                'Gelöschtes Rezept / Kategorie oder derartiges
                undoCommands.Clear()
            End Try
            RaiseEvent UndoRedoChange(CanUndo, CanRedo)
        End If
    End Sub

    Public Sub redo()
        If CanRedo() Then
            Dim command = redoCommands.Pop()
            Try
                ' If the command refuses its redo, it is dropped and the whole redo history is
                ' cleared.
                command.redo()
                undoCommands.Push(command)
            Catch notundoable As NotUndoableException
                'Gelöschtes Rezept / Kategorie oder derartiges
                redoCommands.Clear()
            End Try
            RaiseEvent UndoRedoChange(CanUndo, CanRedo)
        End If
    End Sub

    Public Function CanUndo() As Boolean
        Return undoCommands.Count <> 0
    End Function

    Public Function CanRedo() As Boolean
        Return redoCommands.Count <> 0
    End Function

    Public Function GetCurrentUndoTag() As String
        ' Stack.Peek throws on an empty stack, so callers check CanUndo first.
        Return undoCommands.Peek().GetTag()
    End Function

    Public Function GetCurrentRedoTag() As String
        Return redoCommands.Peek().GetTag()
    End Function
End Class
