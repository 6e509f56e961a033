Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Imports Meal-Master and RezKonv text recipes, from a file or from a text such as the
''' clipboard. One text may hold several recipes; text outside them is skipped.
''' </summary>
Public Class ImportRKMM
    Implements ImportFileHandler

    ''' <summary>
    ''' Nothing when built by the text constructor; only ImportFile reads it.
    ''' </summary>
    Private ReadOnly datei As String
    Private ReadOnly programmSprache As String
    Private ReadOnly kategorienImportieren As Boolean
    Private ReadOnly ersetzeSonderzeichen As Boolean

    Public Sub New(ByVal datei As String, ByVal programmSprache As String, ByVal kategorienImportieren As Boolean, ByVal ersetzeSonderzeichen As Boolean)
        Me.datei = datei
        Me.programmSprache = programmSprache
        Me.kategorienImportieren = kategorienImportieren
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub

    Public Sub New(ByVal programmSprache As String, ByVal kategorienImportieren As Boolean, ByVal ersetzeSonderzeichen As Boolean)
        Me.New(Nothing, programmSprache, kategorienImportieren, ersetzeSonderzeichen)
    End Sub

    ''' <summary>
    ''' Only the ingredients and the directions pass through here; name, categories, servings and
    ''' source stay as read.
    ''' </summary>
    Public Function Sonderzeichen(ByVal text As String)
        If ersetzeSonderzeichen Then
            Return SonderZeichenErsetzen.Sonderzeichen(text)
        Else
            Return text
        End If
    End Function

    Public Sub ImportFile(ByVal cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            ' Without a byte order mark, the text is read in the system ANSI code page.
            Dim sr As New StreamReader(New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Encoding.Default, True)
            Dim text As String = sr.ReadToEnd()
            sr.Close()
            ImportRezepte(text, cookbook)
        Catch ex As Exception
            ' Any failure, whether in reading or in parsing, reaches the caller as an
            ' ImportException with the original as inner exception.
            Throw New ImportException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a text, e.g. from the clipboard, into a new KochbuchData, which holds the import
    ''' category even when no recipe was found.
    ''' </summary>
    Public Function ImportRK_MMRezepte(ByVal text As String) As KochbuchData
        Dim cookbook As New KochbuchData()
        ImportRezepte(text, cookbook)
        Return cookbook
    End Function

    ''' <summary>
    ''' A Meal-Master recipe starts at a line beginning "MMMMM" or "-----" that names Meal-Master and
    ''' ends at a line of only M's or dashes; a RezKonv recipe starts at a line beginning "=====" that
    ''' names REZKONV and ends at a line of only "=".
    ''' </summary>
    Private Sub ImportRezepte(ByVal text As String, ByVal cookbook As KochbuchData)
        ' vbCrLf comes first so that Split takes a CR LF pair as one break, not as two with an
        ' empty line between.
        Dim zeilen As String() = text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        ' One import category is added per text, and every recipe from the text is put in it.
        Dim kategorieID = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")
        Dim i = 0
        While i < zeilen.Length
            Dim zeile = zeilen(i)
            Dim endeMuster As String = Nothing
            If (zeile.StartsWith("MMMMM") OrElse zeile.StartsWith("-----")) AndAlso zeile.IndexOf("Meal-Master", StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Both end forms are accepted for a Meal-Master recipe, whichever form its start
                ' line had.
                endeMuster = "^(M{5,}|-{5,})$"
            ElseIf zeile.StartsWith("=====") AndAlso zeile.IndexOf("REZKONV", StringComparison.OrdinalIgnoreCase) > -1 Then
                endeMuster = "^={5,}$"
            End If
            i += 1
            If endeMuster Is Nothing Then Continue While

            Dim rezeptZeilen As New List(Of String)
            ' The line is trimmed before matching, so an indented end line still ends the recipe;
            ' a recipe without an end line runs to the end of the text and is still added.
            While i < zeilen.Length AndAlso Not Regex.IsMatch(zeilen(i).Trim(), endeMuster)
                rezeptZeilen.Add(zeilen(i).TrimEnd())
                i += 1
            End While
            ' Steps over the end line.
            i += 1
            cookbook.AddNewRecipe(ImportRezept(rezeptZeilen, kategorieID, cookbook))
        End While
    End Sub

    Private Function ImportRezept(ByVal zeilen As List(Of String), ByVal kategorieID As Integer, ByVal cookbook As KochbuchData) As Rezept
        Dim rezept As New Rezept()
        rezept.Kategorien.Add(kategorieID)
        Dim i = 0

        ' Kopfzeilen
        While i < zeilen.Count
            Dim zeile = zeilen(i).Trim()
            ' wert is the text after the first colon, e.g. "Title: Apfelkuchen" gives
            ' "Apfelkuchen"; a line without a colon gives an empty string.
            Dim wert = If(zeile.IndexOf(":"c) > -1, zeile.Substring(zeile.IndexOf(":"c) + 1).Trim(), "")
            If zeile.StartsWith("Title:", StringComparison.OrdinalIgnoreCase) OrElse zeile.StartsWith("Titel:", StringComparison.OrdinalIgnoreCase) Then
                rezept.Name = wert
            ElseIf zeile.StartsWith("Categories:", StringComparison.OrdinalIgnoreCase) OrElse zeile.StartsWith("Kategorien:", StringComparison.OrdinalIgnoreCase) Then
                If kategorienImportieren Then
                    For Each name In wert.Split(","c)
                        ' Each non-empty comma-separated name is added after the import category,
                        ' which stays first.
                        If name.Trim().Length > 0 Then rezept.Kategorien.Add(cookbook.AddNewCategory(name.Trim(), ""))
                    Next
                End If
            ElseIf zeile.StartsWith("Yield:", StringComparison.OrdinalIgnoreCase) OrElse zeile.StartsWith("Servings:", StringComparison.OrdinalIgnoreCase) OrElse zeile.StartsWith("Menge:", StringComparison.OrdinalIgnoreCase) Then
                rezept.Personenzahl = wert
            ElseIf zeile.Length > 0 Then
                ' The first non-blank line that is no known header ends the headers; i stays on
                ' it, so the ingredient loop reads it again. Blank lines among the headers are
                ' skipped.
                Exit While
            End If
            i += 1
        End While

        ' Zutaten: lines whose amount column (the first 7 characters) holds no letter, group
        ' headings, and lines starting with "-" that continue the one before
        Dim zutaten As New List(Of String)
        Dim quelle As New StringBuilder()
        While i < zeilen.Count
            Dim zeile = zeilen(i)
            ' Matches group headings such as "-----TEIG-----" or "MMMMM-----TEIG-----", giving
            ' "TEIG"; a line of only dashes gives an empty name and is then dropped as an empty
            ' continuation.
            Dim überschrift = Regex.Match(zeile.Trim(), "^(?:M{5})?(?:-{3,}|={3,})\s*(.*?)\s*(?:-{3,}|={3,})$")
            If überschrift.Success AndAlso überschrift.Groups(1).Value.Length > 0 Then
                ' The QUELLE block is joined with a space before each line, so the source starts
                ' with a space; i stops on the blank line, which the step at the loop's end
                ' passes.
                If String.Compare(überschrift.Groups(1).Value, "QUELLE", StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' The source block runs to the next blank line.
                    i += 1
                    While i < zeilen.Count AndAlso zeilen(i).Trim().Length > 0
                        quelle.Append(" ").Append(zeilen(i).Trim())
                        i += 1
                    End While
                Else
                    ' The empty entry puts a blank line before each group heading in the joined
                    ' ingredients.
                    zutaten.Add("")
                    zutaten.Add(überschrift.Groups(1).Value & ":")
                End If
            ElseIf zeile.Trim().StartsWith("-") Then
                Dim fortsetzung = zeile.Trim().TrimStart("-"c).Trim()
                ' A continuation with nothing before it is dropped; one after a group heading
                ' extends the heading.
                If fortsetzung.Length > 0 AndAlso zutaten.Count > 0 Then zutaten(zutaten.Count - 1) &= " " & fortsetzung
            ElseIf zeile.Trim().Length > 0 AndAlso Regex.IsMatch(zeile.Substring(0, Math.Min(7, zeile.Length)), "\p{L}") Then
                Exit While
            ElseIf zeile.Trim().Length > 0 Then
                ' Blank lines are skipped and do not end the ingredient list.
                zutaten.Add(ModelHelper.NurEinLeer(zeile))
            End If
            i += 1
        End While
        ' Entries are joined with CR LF, so a list that begins with a heading begins with a blank
        ' line.
        rezept.Zutaten = Sonderzeichen(String.Join(vbCrLf, zutaten))
        rezept.Quelle = quelle.ToString()

        ' Zubereitung: the rest of the recipe
        Dim zubereitung As New StringBuilder()
        ' Every remaining line, blank ones included, is trimmed and kept, each followed by
        ' Environment.NewLine.
        While i < zeilen.Count
            zubereitung.AppendLine(zeilen(i).Trim())
            i += 1
        End While
        rezept.Zubereitung = Sonderzeichen(zubereitung.ToString())
        Return rezept
    End Function
End Class
