' Performs three-way merges: two edited versions of one original are each diffed against that
' original, and the two resulting sequences of typed lines are walked side by side. A change made
' on only one side is taken, and an identical change made on both sides is kept once. Lines
' changed on both sides are merged part by part through MergeLineParts. A pairing that cannot be
' reconciled raises MergeException or, when conflictAsText is set, is written out between the
' begin, middle and end markers with translated labels. MergeSingleLine applies the part merge to
' one line, the IsConflict helpers turn the exception into a Boolean, and MergeLists merges
' generic lists by membership in the original.
Imports System.Text

Public Class Merge
    ''' <summary>
    ''' These strings bracket a conflict block in the merged output: the begin marker comes before
    ''' my version, the middle marker separates it from their version, and the end marker closes the
    ''' block.
    ''' </summary>
    Public Const ConflictMarkingsBegin As String = "{{|"
    Public Const ConflictMarkingsMiddle As String = "||||"
    Public Const ConflictMarkingsEnd As String = "|}}"
   
    ''' <summary>
    ''' This overload joins output lines with the platform newline.
    ''' </summary>
    Public Shared Function MergeText(ByVal OriginalText As String, ByVal MyText As String, ByVal TheirText As String, Optional ByVal conflictAsText As Boolean = False) As String
        Return MergeText(OriginalText, MyText, TheirText, Environment.NewLine, conflictAsText)
    End Function

    ''' <summary>
    ''' newline is handed to the diff and also joins the output lines; conflictAsText chooses
    ''' between writing marker blocks and throwing MergeException.
    ''' </summary>
    Public Shared Function MergeText(ByVal OriginalText As String, ByVal MyText As String, ByVal TheirText As String, ByVal newline As String, Optional ByVal conflictAsText As Boolean = False) As String
        ' Both edits are diffed against the same original, so each list describes one side's
        ' changes as normal, added, deleted or changed entries, and the loop below walks the two
        ' lists in step.
        Dim deMy As clsDiff = New clsDiff(OriginalText, MyText, newline)
        Dim ouMy As List(Of Line) = deMy.diff()
        Dim deServer As clsDiff = New clsDiff(OriginalText, TheirText, newline)
        Dim ouServer As List(Of Line) = deServer.diff()
        Dim differences As New List(Of Line)

        Dim myEnumer As List(Of Line).Enumerator = ouMy.GetEnumerator()
        Dim serverEnumer As List(Of Line).Enumerator = ouServer.GetEnumerator()
        ' Each moreOf flag records whether its enumerator still sits on a valid element; the loop
        ' and the tail copy rely on these flags together with the Nothing checks on Current.
        Dim moreOfMy As Boolean = myEnumer.MoveNext
        Dim moreOfServer As Boolean = serverEnumer.MoveNext
        'Ohne diesen Teilcode funktioniert der Rest nicht
        While serverEnumer.Current IsNot Nothing AndAlso myEnumer.Current IsNot Nothing AndAlso moreOfMy AndAlso moreOfServer
            ' When neither side touched the line, it is kept once and both sides advance.
            If myEnumer.Current.typ = LineTyp.normal And serverEnumer.Current.typ = LineTyp.normal Then
                'schau alles normal
                differences.Add(myEnumer.Current)
                moreOfMy = myEnumer.MoveNext
                moreOfServer = serverEnumer.MoveNext
            ElseIf myEnumer.Current.typ = LineTyp.deleted And serverEnumer.Current.typ = LineTyp.deleted Then
                ' A line deleted on both sides is dropped, and both sides advance.
                moreOfMy = myEnumer.MoveNext
                moreOfServer = serverEnumer.MoveNext
            ElseIf myEnumer.Current.typ <> LineTyp.normal AndAlso serverEnumer.Current.typ <> LineTyp.normal Then
                ' The same type and the same rendered text mean both sides made the identical
                ' edit, so it is kept only once.
                If serverEnumer.Current.typ = myEnumer.Current.typ AndAlso serverEnumer.Current.ToLineString = myEnumer.Current.ToLineString Then
                    'Wenn MEine ZEile und Server Zeile Added / Deleted gleich gesetzt haben, dann einfüge ich die nur 1 mal.
                    differences.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                    moreOfServer = serverEnumer.MoveNext
                ElseIf myEnumer.Current.typ = LineTyp.added AndAlso serverEnumer.Current.typ = LineTyp.changed Then
                    ' My added line goes in and only my side advances, so their changed line is
                    ' met again on the next pass against my following entry.
                    differences.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                ElseIf myEnumer.Current.typ = LineTyp.changed AndAlso serverEnumer.Current.typ = LineTyp.added Then
                    ' This mirrors the case above: their added line goes in first, and my changed
                    ' line waits for the next pass.
                    differences.Add(serverEnumer.Current)
                    moreOfServer = serverEnumer.MoveNext
                ElseIf myEnumer.Current.typ = LineTyp.changed AndAlso serverEnumer.Current.typ = LineTyp.changed Then
                    Try
                        Dim l As Line
                        ' Both sides changed the line, so their parts are merged as a small text
                        ' of their own, and the result keeps my line number. If the two sides
                        ' touched different parts, both edits end up in the one merged line.
                        l = New Line(MergeLineParts(myEnumer.Current.Parts, serverEnumer.Current.Parts), myEnumer.Current.LineNumber)
                        differences.Add(l)
                        moreOfMy = myEnumer.MoveNext
                        moreOfServer = serverEnumer.MoveNext
                    Catch ex As MergeException
                        If conflictAsText Then
                            ' The two conflicted entries are added back to back with mine first.
                            ' The rendering loop relies on this pairing to place the first under
                            ' the begin marker and the second under the middle marker.
                            differences.Add(New Line(myEnumer.Current.Parts, myEnumer.Current.LineNumber, LineTyp.conflicted))
                            differences.Add(New Line(serverEnumer.Current.Parts, myEnumer.Current.LineNumber, LineTyp.conflicted))
                            moreOfMy = myEnumer.MoveNext
                            moreOfServer = serverEnumer.MoveNext
                        Else
                            ' Without conflictAsText the exception reaches the caller, which is
                            ' how IsConflict detects a conflict.
                            Throw ex
                        End If
                    End Try
                Else
                    ' Any other pairing, such as my deletion facing their change, is handled like
                    ' a failed part merge.
                    If conflictAsText Then
                        differences.Add(New Line(myEnumer.Current.Parts, myEnumer.Current.LineNumber, LineTyp.conflicted))
                        differences.Add(New Line(serverEnumer.Current.Parts, myEnumer.Current.LineNumber, LineTyp.conflicted))
                        moreOfMy = myEnumer.MoveNext
                        moreOfServer = serverEnumer.MoveNext
                    Else
                        Throw New MergeException
                    End If
                End If
            ElseIf myEnumer.Current.typ <> LineTyp.normal Then
                'myEnumer.current <> normal und severEnumer.current = normal
                If myEnumer.Current.typ = LineTyp.deleted Then
                    ' My side deleted a line their side left alone, so the deletion wins: their
                    ' copy is skipped and nothing is added.
                    moreOfServer = serverEnumer.MoveNext
                Else
                    ' My added or changed line is taken. Only a changed line replaces the server's
                    ' normal line, so the server advances only then; after an added line, the
                    ' server's current line is matched again.
                    differences.Add(myEnumer.Current)
                    If myEnumer.Current.typ = LineTyp.changed Then
                        moreOfServer = serverEnumer.MoveNext
                    End If
                End If
                moreOfMy = myEnumer.MoveNext
            Else
                'myEnumer.current = Normal; serverEnumer.current = nicht normal
                If serverEnumer.Current.typ = LineTyp.deleted Then
                    ' This mirrors my-side handling: their deletion drops my unchanged copy.
                    moreOfMy = myEnumer.MoveNext
                Else
                    ' Their added or changed line is taken, and my normal line is consumed only
                    ' when theirs replaces it.
                    differences.Add(serverEnumer.Current)
                    If serverEnumer.Current.typ = LineTyp.changed Then
                        moreOfMy = myEnumer.MoveNext
                    End If
                End If
                moreOfServer = serverEnumer.MoveNext
            End If
        End While

        ' After the paired walk, the entries left on one side are appended as they are. The server
        ' side is checked first, and my remainder is used only when the server side is exhausted.
        If serverEnumer.Current IsNot Nothing AndAlso moreOfServer Then
            Do
                differences.Add(serverEnumer.Current)
                moreOfServer = serverEnumer.MoveNext
                If serverEnumer.Current Is Nothing Then Exit Do
            Loop While moreOfServer
        ElseIf myEnumer.Current IsNot Nothing Then
            If moreOfMy Then
                Do
                    differences.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                Loop While myEnumer.Current IsNot Nothing AndAlso moreOfMy
            End If
        End If

        ' In this rendering pass, inConflict means the previous entry opened a conflict pair, so
        ' the next entry is collected as their version in serverText instead of going straight to
        ' the output.
        Dim sb As New StringBuilder()
        Dim inConflict As Boolean = False
        Dim serverText As New StringBuilder()
        For Each lin As Line In differences
            If inConflict Then
                inConflict = False
                serverText.Append(lin.Text).Append(newline)
            ElseIf lin.typ = LineTyp.conflicted Then
                inConflict = True
                ' The begin marker is written only when no text of theirs is pending, so
                ' consecutive conflict pairs share one block. For example, pairs A/A' and B/B'
                ' followed by a normal line render as begin, A, B, middle, A', B', end.
                If serverText.Length = 0 Then
                    sb.Append(ConflictMarkingsBegin).Append(" ").Append(KochbuchManager.Übersetzen.Translate("MeineVersion")).Append(":").Append(newline)
                End If
                sb.Append(lin.Text).Append(newline)
            Else
                ' A normal line first closes any pending block by writing the middle marker, their
                ' collected lines and the end marker.
                If serverText.Length > 0 Then
                    sb.Append(ConflictMarkingsMiddle).Append(" ").Append(KochbuchManager.Übersetzen.Translate("ServerVersion")).Append(":").Append(newline)
                    sb.Append(serverText)
                    sb.Append(ConflictMarkingsEnd).Append(newline)
                    ' Setting Length to 0 empties the builder, so the next conflict opens a fresh
                    ' block.
                    serverText.Length = 0
                End If
                sb.Append(lin.Text).Append(newline)
            End If

        Next lin
        ' A block still pending when the list ends is closed here.
        If serverText.Length > 0 Then
            sb.Append(ConflictMarkingsMiddle).Append(" ").Append(KochbuchManager.Übersetzen.Translate("ServerVersion")).Append(":").Append(newline)
            sb.Append(serverText)
            sb.Append(ConflictMarkingsEnd).Append(newline)
            serverText.Length = 0
        End If
        Return sb.ToString()
    End Function

    Public Shared Function MergeSingleLine(ByVal originalLine As String, ByVal myLine As String, ByVal theirLine As String, Optional ByVal conflictAsText As Boolean = False) As String
        Return MergeSingleLine(originalLine, myLine, theirLine, Environment.NewLine, conflictAsText)
    End Function

    Public Shared Function MergeSingleLine(ByVal originalLine As String, ByVal myLine As String, ByVal theirLine As String, ByVal newline As String, Optional ByVal conflictAsText As Boolean = False) As String
        ' Line breaks are stripped from all three inputs, so each one is diffed as a single line.
        originalLine = originalLine.Replace(vbLf, "").Replace(vbCr, "")
        myLine = myLine.Replace(vbLf, "").Replace(vbCr, "")
        theirLine = theirLine.Replace(vbLf, "").Replace(vbCr, "")
        Dim deMy As clsDiff = New clsDiff(originalLine, myLine, newline)
        ' DiffSingleLine yields one Line whose Parts describe that side's edits within the line.
        Dim ouMy As Line = deMy.DiffSingleLine
        Dim deServer As clsDiff = New clsDiff(originalLine, theirLine, newline)
        Dim ouServer As Line = deServer.DiffSingleLine
        Dim myParts = ouMy.Parts
        Dim serverParts = ouServer.Parts
        Try
            ' The merged parts are wrapped in a Line with number 0 only to render its Text.
            Return (New Line(MergeLineParts(myParts, serverParts), 0)).Text
        Catch ex As MergeException
            If conflictAsText Then
                Dim sb As New StringBuilder()
                ' On conflict, both whole lines go into a single marked block, using the
                ' break-free strings, and every marker and line ends with newline.
                sb.Append(ConflictMarkingsBegin).Append(" ").Append(KochbuchManager.Übersetzen.Translate("MeineVersion")).Append(":").Append(newline)
                sb.Append(myLine).Append(newline)
                sb.Append(ConflictMarkingsMiddle).Append(" ").Append(KochbuchManager.Übersetzen.Translate("ServerVersion")).Append(":").Append(newline)
                sb.Append(theirLine).Append(newline)
                sb.Append(ConflictMarkingsEnd).Append(newline)
                Return sb.ToString()
            Else
                Throw ex
            End If
        End Try
    End Function

    ''' <summary>
    ''' This is the same paired walk as in MergeText, applied to the parts of one line. Any pairing
    ''' it cannot resolve throws MergeException, and the caller decides whether to mark the conflict
    ''' as text.
    ''' </summary>
    Private Shared Function MergeLineParts(myParts As IList(Of Part), theirParts As IList(Of Part)) As IList(Of Part)
        Dim dif As New List(Of Part)

        Dim myEnumer As IEnumerator(Of Part) = myParts.GetEnumerator()
        Dim serverEnumer As IEnumerator(Of Part) = theirParts.GetEnumerator()
        Dim moreOfMy As Boolean = myEnumer.MoveNext
        Dim moreOfServer As Boolean = serverEnumer.MoveNext
        'Ohne diesen Teilcode funktioniert der Rest nicht
        While serverEnumer.Current IsNot Nothing AndAlso myEnumer.Current IsNot Nothing AndAlso moreOfMy AndAlso moreOfServer
            If myEnumer.Current.typ = LineTyp.normal And serverEnumer.Current.typ = LineTyp.normal Then
                'schau alles normal
                dif.Add(myEnumer.Current)
                moreOfMy = myEnumer.MoveNext
                moreOfServer = serverEnumer.MoveNext
            ElseIf myEnumer.Current.typ = LineTyp.deleted And serverEnumer.Current.typ = LineTyp.deleted Then
                moreOfMy = myEnumer.MoveNext
                moreOfServer = serverEnumer.MoveNext
            ElseIf myEnumer.Current.typ <> LineTyp.normal AndAlso serverEnumer.Current.typ <> LineTyp.normal Then
                ' Parts are matched by their Text, where the line-level walk compares rendered
                ' line strings.
                If serverEnumer.Current.typ = myEnumer.Current.typ AndAlso serverEnumer.Current.Text = myEnumer.Current.Text Then
                    'Wenn MEine ZEile und Server Zeile Added / Deleted gleich gesetzt haben, dann einfüge ich die nur 1 mal.
                    If serverEnumer.Current.typ <> LineTyp.deleted Then dif.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                    moreOfServer = serverEnumer.MoveNext
                ElseIf myEnumer.Current.typ = LineTyp.added AndAlso serverEnumer.Current.typ = LineTyp.changed Then
                    dif.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                ElseIf myEnumer.Current.typ = LineTyp.changed AndAlso serverEnumer.Current.typ = LineTyp.added Then
                    dif.Add(serverEnumer.Current)
                    moreOfServer = serverEnumer.MoveNext
                Else
                    ' Here there is no conflictAsText branch and no part-level merge of two
                    ' changed parts; every unresolved pairing throws.
                    Throw New MergeException
                End If
            ElseIf myEnumer.Current.typ <> LineTyp.normal Then
                'myEnumer.current <> normal und severEnumer.current = normal
                If myEnumer.Current.typ = LineTyp.deleted Then
                    moreOfServer = serverEnumer.MoveNext
                Else
                    dif.Add(myEnumer.Current)
                    If myEnumer.Current.typ = LineTyp.changed Then moreOfServer = serverEnumer.MoveNext
                End If
                moreOfMy = myEnumer.MoveNext
            Else
                'myEnumer.current = Normal; serverEnumer.current = nicht normal
                If serverEnumer.Current.typ = LineTyp.deleted Then
                    moreOfMy = myEnumer.MoveNext
                Else
                    dif.Add(serverEnumer.Current)
                    If serverEnumer.Current.typ = LineTyp.changed Then moreOfMy = myEnumer.MoveNext
                End If
                moreOfServer = serverEnumer.MoveNext
            End If
        End While

        If serverEnumer.Current IsNot Nothing AndAlso moreOfServer Then
            Do
                dif.Add(serverEnumer.Current)
                moreOfServer = serverEnumer.MoveNext
                If serverEnumer.Current Is Nothing Then Exit Do
            Loop While moreOfServer
        ElseIf myEnumer.Current IsNot Nothing Then
            If moreOfMy Then
                Do
                    dif.Add(myEnumer.Current)
                    moreOfMy = myEnumer.MoveNext
                Loop While myEnumer.Current IsNot Nothing AndAlso moreOfMy
            End If
        End If

        Return dif
    End Function

    ''' <summary>
    ''' This runs a full merge with the platform newline and conflictAsText off, so a MergeException
    ''' means the texts conflict; the merged text is discarded.
    ''' </summary>
    Public Shared Function IsConflict(ByVal OriginalText As String, ByVal MyText As String, ByVal TheirText As String) As Boolean
        Try
            MergeText(OriginalText, MyText, TheirText)
            Return False
        Catch ex As MergeException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' This is the single-line counterpart: any MergeException from the part merge reports a
    ''' conflict.
    ''' </summary>
    Public Shared Function IsSingleLineConflict(ByVal originalLine As String, ByVal myLine As String, ByVal theirLine As String) As Boolean
        Try
            MergeSingleLine(originalLine, myLine, theirLine)
            Return False
        Catch ex As MergeException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Two Nothing lists count as equal, and exactly one Nothing as unequal. Otherwise the elements
    ''' are compared pairwise in order with Equals, so the same items in another order are unequal.
    ''' </summary>
    Public Shared Function AreListsEqual(Of T)(ByVal list1 As IList(Of T), ByVal list2 As IList(Of T)) As Boolean
        If list1 Is Nothing AndAlso list2 Is Nothing Then
            Return True
        ElseIf list1 Is Nothing OrElse list2 Is Nothing Then
            Return False
        ElseIf Not list1.Count = list2.Count Then
            Return False
        Else
            For i = 0 To list1.Count - 1
                If Not list1(i).Equals(list2(i)) Then Return False
            Next i
            Return True
        End If
    End Function

    Public Shared Function MergeLists(Of T)(ByVal originalList As IList(Of T), ByVal myList As IList(Of T), ByVal theirList As IList(Of T)) As IList(Of T)
        Dim merg As New List(Of T)

        If AreListsEqual(originalList, myList) Then
            merg.AddRange(theirList)
            Return merg
        End If

        Dim myEnumer As IEnumerator(Of T) = myList.GetEnumerator()
        Dim serverEnumer As IEnumerator(Of T) = theirList.GetEnumerator()

        Dim moreOfMy As Boolean = myEnumer.MoveNext
        Dim moreOfServer As Boolean = serverEnumer.MoveNext

        While moreOfMy AndAlso moreOfServer
            ' An item of theirs that is in the original but no longer in mine was removed by me,
            ' so it is skipped.
            If originalList.Contains(serverEnumer.Current) AndAlso Not myList.Contains(serverEnumer.Current) Then
                moreOfServer = serverEnumer.MoveNext
            ElseIf originalList.Contains(myEnumer.Current) AndAlso Not theirList.Contains(myEnumer.Current) Then
                ' This mirrors the case above: my item that they removed is skipped.
                moreOfMy = myEnumer.MoveNext
            ElseIf myEnumer.Current.Equals(serverEnumer.Current) Then
                ' An item both sides have at this position is kept once.
                merg.Add(myEnumer.Current)
                moreOfMy = myEnumer.MoveNext
                moreOfServer = serverEnumer.MoveNext
            Else
                ' Otherwise my item is taken and only my side advances. For example, original [a],
                ' mine [a, x] and theirs [a, y]: a matches, then x is taken and my list ends, and
                ' y is appended below, giving [a, x, y].
                merg.Add(myEnumer.Current)
                moreOfMy = myEnumer.MoveNext
            End If
        End While

        If moreOfMy Then

            While moreOfMy
                ' Leftover items are appended only when not already present, so an item that both
                ' sides kept at different positions appears once.
                If Not merg.Contains(myEnumer.Current) Then merg.Add(myEnumer.Current)
                moreOfMy = myEnumer.MoveNext
            End While

        End If

        ' Their leftovers get the same duplicate check, but the removal checks of the main loop
        ' are not applied to them.
        While moreOfServer
            If Not merg.Contains(serverEnumer.Current) Then merg.Add(serverEnumer.Current)
            moreOfServer = serverEnumer.MoveNext
        End While

        Return merg
    End Function

End Class

''' <summary>
''' Signals a pairing the merge walk cannot reconcile. It carries no data, and callers catch it
''' either to write conflict markers or to report a conflict.
''' </summary>
Public Class MergeException
    Inherits Exception
End Class
