Imports System.Text.RegularExpressions

''' <summary>
''' Line diff of an original text against a modified one, and part diff of a single line. Normal,
''' deleted and changed entries each stand for exactly one item of the original, in order; added
''' entries stand for none. Within a run of removed and inserted items between two common ones,
''' removed and inserted items are paired in order as changed, the rest are deleted or added.
''' </summary>
Public Class clsDiff
    Private ReadOnly original As String
    Private ReadOnly modified As String
    Private ReadOnly newline As String

    Public Sub New(ByVal original As String, ByVal modified As String, ByVal newline As String)
        Me.original = original
        Me.modified = modified
        Me.newline = newline
    End Sub

    Public Function diff() As List(Of Line)
        Dim lines As New List(Of Line)
        Dim number As Integer = 0
        For Each entry In DiffItems(original.Split({newline}, StringSplitOptions.None), modified.Split({newline}, StringSplitOptions.None))
            Dim parts As IList(Of Part)
            If entry.Item1 = LineTyp.changed Then
                ' A changed line carries the part diff of the original line against the new one.
                parts = New clsDiff(entry.Item2, entry.Item3, newline).DiffSingleLine().Parts
            Else
                parts = New List(Of Part) From {New Part(If(entry.Item1 = LineTyp.deleted, entry.Item2, entry.Item3), entry.Item1)}
            End If
            lines.Add(New Line(parts, number, entry.Item1))
            number += 1
        Next
        Return lines
    End Function

    ''' <summary>
    ''' The parts of one line are words, runs of white space and single other characters.
    ''' </summary>
    Public Function DiffSingleLine() As Line
        Dim parts As New List(Of Part)
        Dim typ As LineTyp = LineTyp.normal
        For Each entry In DiffItems(SplitParts(original), SplitParts(modified))
            parts.Add(New Part(If(entry.Item1 = LineTyp.deleted, entry.Item2, entry.Item3), entry.Item1))
            If entry.Item1 <> LineTyp.normal Then typ = LineTyp.changed
        Next
        Return New Line(parts, 0, typ)
    End Function

    Private Shared Function SplitParts(ByVal text As String) As IList(Of String)
        Return (From m As Match In Regex.Matches(text, "\w+|\s+|[^\w\s]") Select m.Value).ToList()
    End Function

    ''' <summary>
    ''' Longest common subsequence of a and b; each entry is the type, the original item and the new
    ''' item.
    ''' </summary>
    Private Shared Function DiffItems(ByVal a As IList(Of String), ByVal b As IList(Of String)) As List(Of Tuple(Of LineTyp, String, String))
        ' common(i, j) is the length of the longest common subsequence of a from i and b from j.
        Dim common(a.Count, b.Count) As Integer
        For i = a.Count - 1 To 0 Step -1
            For j = b.Count - 1 To 0 Step -1
                If a(i) = b(j) Then
                    common(i, j) = common(i + 1, j + 1) + 1
                Else
                    common(i, j) = Math.Max(common(i + 1, j), common(i, j + 1))
                End If
            Next
        Next

        Dim result As New List(Of Tuple(Of LineTyp, String, String))
        Dim removed As New List(Of String)
        Dim inserted As New List(Of String)
        Dim x = 0, y = 0
        While x < a.Count OrElse y < b.Count
            If x < a.Count AndAlso y < b.Count AndAlso a(x) = b(y) Then
                FlushRun(removed, inserted, result)
                result.Add(Tuple.Create(LineTyp.normal, a(x), b(y)))
                x += 1
                y += 1
            ElseIf y >= b.Count OrElse (x < a.Count AndAlso common(x + 1, y) >= common(x, y + 1)) Then
                removed.Add(a(x))
                x += 1
            Else
                inserted.Add(b(y))
                y += 1
            End If
        End While
        FlushRun(removed, inserted, result)
        Return result
    End Function

    Private Shared Sub FlushRun(ByVal removed As List(Of String), ByVal inserted As List(Of String), ByVal result As List(Of Tuple(Of LineTyp, String, String)))
        Dim paired = Math.Min(removed.Count, inserted.Count)
        For k = 0 To paired - 1
            result.Add(Tuple.Create(LineTyp.changed, removed(k), inserted(k)))
        Next
        For k = paired To removed.Count - 1
            result.Add(Tuple.Create(LineTyp.deleted, removed(k), CStr(Nothing)))
        Next
        For k = paired To inserted.Count - 1
            result.Add(Tuple.Create(LineTyp.added, CStr(Nothing), inserted(k)))
        Next
        removed.Clear()
        inserted.Clear()
    End Sub
End Class

''' <summary>
''' One line of a diff. Its text is the text of its parts, deleted parts left out.
''' </summary>
Public Class Line
    Public typ As LineTyp
    Public ReadOnly Parts As IList(Of Part)
    Public ReadOnly LineNumber As Integer

    Public Sub New(ByVal parts As IList(Of Part), ByVal lineNumber As Integer)
        Me.New(parts, lineNumber, LineTyp.normal)
    End Sub

    Public Sub New(ByVal parts As IList(Of Part), ByVal lineNumber As Integer, ByVal typ As LineTyp)
        Me.Parts = parts
        Me.LineNumber = lineNumber
        Me.typ = typ
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return String.Concat(Parts.Where(Function(p) p.typ <> LineTyp.deleted).Select(Function(p) p.Text))
        End Get
    End Property

    Public Function ToLineString() As String
        Return Text
    End Function
End Class

''' <summary>
''' One part of a line: the new text for normal, added and changed parts, the original text for
''' deleted ones.
''' </summary>
Public Class Part
    Public typ As LineTyp
    Public Text As String

    Public Sub New(ByVal text As String, ByVal typ As LineTyp)
        Me.Text = text
        Me.typ = typ
    End Sub
End Class
