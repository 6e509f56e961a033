' Shared text helpers for the model: collapsing runs of spaces, blanking characters that XML does
' not allow, and converting cooking times between seconds and free text. ZeitAuslesen reads
' unit-tagged amounts through the read-only timeunits table, and ZeitToString writes seconds with
' translated unit suffixes.
Imports System.Text.RegularExpressions
Public Class ModelHelper
    '''<Summary>Ersetzt alle Vorkommen von zwei und mehr Leerzeichen durch ein Leerzeichen, außer am Anfang und am Ende
    '''Bsp: Was  soll    das? wird zu: Was soll das?</Summary>
    Public Overloads Shared Function NurEinLeer(ByVal Text As String) As String
        Text = Text.Trim
        Dim indexOf As Integer = Text.IndexOf("  ", StringComparison.InvariantCulture)
        If indexOf > -1 Then
            Dim SB As New Text.StringBuilder(Text.Length)
            Dim lastSubStr As Integer = 0
            Do Until indexOf = -1
                ' Appends up to and including the first space of each run, then skips the run:
                ' 'Was  soll    das?' yields 'Was ', 'soll ' and finally 'das?'. Only U+0020
                ' counts; tabs stay.
                SB.Append(Text.Substring(lastSubStr, indexOf - lastSubStr + 1))
                Dim numSpc As Integer = 2
                For i As Integer = indexOf + 2 To Text.Length - 1
                    If Not Text.Chars(i) = " "c Then Exit For
                    numSpc += 1
                Next
                lastSubStr = indexOf + numSpc
                ' lastSubStr is the first non-space after the run, so starting one later misses
                ' nothing, and the Trim keeps that start inside the string.
                indexOf = Text.IndexOf("  ", lastSubStr + 1, StringComparison.InvariantCulture)
            Loop
            indexOf = Text.Length - lastSubStr
            SB.Append(Text.Substring(lastSubStr, indexOf))
            Return SB.ToString
        Else
            Return Text
        End If
    End Function

    ''' <summary>
    ''' Maps lowercase unit abbreviations in several scripts to seconds per unit: 86400, 3600, 60 or
    ''' 1.
    ''' </summary>
    Private Shared timeunits As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer) From {
        {"d", 24 * 60 * 60}, {"j", 24 * 60 * 60}, {"tag", 24 * 60 * 60},
            {"tage", 24 * 60 * 60}, {"tg", 24 * 60 * 60}, {"p", 24 * 60 * 60},
            {"dan", 24 * 60 * 60}, {"д", 24 * 60 * 60}, {"dag", 24 * 60 * 60},
            {"pv", 24 * 60 * 60}, {"z", 24 * 60 * 60}, {"h", 60 * 60},
            {"std", 60 * 60}, {"ur", 60 * 60}, {"uur", 60 * 60},
            {"u", 60 * 60}, {"tim", 60 * 60}, {"t", 60 * 60},
            {"ó", 60 * 60}, {"ώρα", 60 * 60}, {"Ω", 60 * 60},
            {"g", 60 * 60}, {"ч", 60 * 60}, {"sati", 60 * 60},
            {"sat", 60 * 60}, {"'ש", 60 * 60}, {"min", 60},
            {"mn", 60}, {"minuten", 60}, {"'", 60}, {"mi", 60},
            {"perc", 60}, {"λεπτά", 60}, {"Λ", 60}, {"мин", 60},
            {"'ד", 60}, {"dak", 60}, {"s", 1}, {"sec", 1},
            {"mp", 1}, {"δευτ", 1}, {"Δ", 1}, {"сек", 1},
            {"sek", 1}, {"שנ", 1}, {"sn", 1}
        }

    Public Shared Function RemoveIllegalXMLCharacters(ByVal Text As String) As String
        Dim SB As Text.StringBuilder = Nothing

        For i As Integer = 0 To Text.Length - 1
            Select Case Text.Chars(i)
                Case ChrW(65535), ChrW(55296), ChrW(65534), ChrW(0) To ChrW(8), ChrW(11), ChrW(12), ChrW(14) To ChrW(31)
                    ' The builder is created on the first hit only, so input without such
                    ' characters comes back unchanged; replacement is one for one, so length
                    ' stays, and tab, LF and CR are kept.
                    If SB Is Nothing Then SB = New System.Text.StringBuilder(Text)
                    SB.Chars(i) = " "c
            End Select
        Next

        If SB Is Nothing Then Return Text
        Return SB.ToString
    End Function

    Public Shared Function ZeitToString(ByVal totalSeconds As Integer) As String
        ' Integer division splits the total, e.g. 90061 gives 1 day, 1 hour, 1 minute, 1 second;
        ' zero parts are left out, so 0 or negative input gives an empty string.
        Dim days As Integer = totalSeconds \ 3600 \ 24
        Dim hours As Integer = totalSeconds \ 3600 Mod 24
        Dim minutes As Integer = (totalSeconds Mod 3600) \ 60
        Dim seconds As Integer = (totalSeconds Mod 3600) Mod 60

        Dim sb As New Text.StringBuilder
        If days > 0 Then sb.Append(days).Append(KochbuchManager.Übersetzen.Translate("TagKürzel")).Append(" ")
        If hours > 0 Then sb.Append(hours).Append(KochbuchManager.Übersetzen.Translate("StundeKürzel")).Append(" ")
        If minutes > 0 Then sb.Append(minutes).Append(KochbuchManager.Übersetzen.Translate("MinuteKürzel")).Append(" ")
        If seconds > 0 Then sb.Append(seconds).Append(KochbuchManager.Übersetzen.Translate("SekundeKürzel")).Append(" ")

        Return sb.ToString.TrimEnd()
    End Function

    Public Shared Function ZeitAuslesen(ByVal Zeit As String, Optional ByVal StandardWert As Integer = -1, Optional ByRef NichterkannteZeichen As String = "") As Integer
        'remove temperatures
        Zeit = Regex.Replace(Zeit, "[0-9]+°", "")

        ' Group 1 is the value, a decimal using , or . or a fraction 'a / b' with single spaces
        ' round the slash and a non-zero denominator (groups 2 and 3); group 4 is the unit, a run
        ' without digits, space, comma, period, colon or slash.
        Dim matches As MatchCollection = Regex.Matches(Zeit, "((?:[0-9]+[\.,]?[0-9]*|[0-9]*[\.,]?[0-9]+)|([0-9]+) / ([0-9]*[1-9][0-9]*)) *([^0-9 ,\.:/]+)") 'ISO standard says , and ., Europe also :
        If matches.Count > 0 Then
            ' -1 marks nothing recognised and the final +1 cancels it: '1 h 30 min' sums to
            ' -1+3600+1800 = 5399 and returns 5400; a recognised total of zero also returns
            ' StandardWert.
            Dim result As Integer = -1

            For Each match As Match In matches
                Dim unitkey As String = match.Groups(4).Value
                Dim value As String = match.Groups(1).Value
                Dim unit As Integer
                If timeunits.TryGetValue(unitkey.ToLower, unit) Then
                    ' '1 / 2 h' divides the captured numbers for 1800; '1,5 h' swaps the comma for
                    ' a dot and parses as 1.5 for 5400. CInt rounds each part.
                    If value.Contains("/") Then
                        'it's a fraction
                        result += CInt(unit * (match.Groups(2).Value / match.Groups(3).Value))
                    Else
                        'not a fraction
                        'we don't know which character has been used as a decimal separator...
                        result += CInt(unit * Double.Parse(value.Replace(","c, "."c), Globalization.CultureInfo.GetCultureInfo("en-US")))
                    End If
                Else
                    ' Unknown units add nothing to the total and are reported through the ByRef
                    ' text as 'value unit; '.
                    NichterkannteZeichen &= value & " " & unitkey & "; "
                End If
            Next

            If result = -1 Then
                Return StandardWert
            Else
                Return result + 1
            End If
        Else
            ' Without unit matches a clock form is tried, e.g. '1:30' gives 3600 + 1800 = 5400
            ' seconds.
            Dim match As Match = Regex.Match(Zeit, "([0-9]+)[^0-9]*:[^0-9]*([0-9]+)")
            If match.Success AndAlso match.Groups.Count = 3 Then
                Return CInt(match.Groups(1).Value) * 3600 + CInt(match.Groups(2).Value) * 60
            Else
                Return StandardWert
            End If
        End If
    End Function
End Class
