' Reads a MasterCook export file and adds each recipe in it to the given cookbook. ImportFile
' reads the whole file into one string and hands it to ImportMXPRezepte, and any failure on the
' way comes back as an ImportException. ImportMXPRezepte moves one line index through each
' recipe's sections in a fixed order: title, header, ingredients, directions and notes. Each
' section stops at its own marker or at the next recipe start. One import category is created per
' call, even for a file without recipes, and every recipe goes only into it.
Imports System.IO
Imports System.Text

''' <summary>
''' Imports MasterCook export files. Each recipe begins after a line "*  Exported from  MasterCook  *"
''' and goes into the import category only.
''' </summary>
Public Class ImportMXP
    Implements ImportFileHandler

    Private ReadOnly datei As String
    Private ReadOnly ersetzeSonderzeichen As Boolean

    Public Sub New(ByVal datei As String, ByVal ersetzeSonderzeichen As Boolean)
        Me.datei = datei
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub

    Public Function Sonderzeichen(ByVal text As String)
        If ersetzeSonderzeichen Then
            Return SonderZeichenErsetzen.Sonderzeichen(text)
        Else
            Return text
        End If
    End Function

    Public Sub ImportFile(ByVal cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            ' FileShare.ReadWrite lets the file be read while another program has it open for
            ' writing. The default encoding is used unless a byte order mark names another one.
            Dim sr As New StreamReader(New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Encoding.Default, True)
            Dim text As String = sr.ReadToEnd()
            sr.Close()
            ImportMXPRezepte(text, cookbook)
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so open, read and parse
            ' errors all reach the caller as one type.
            Throw New ImportException(ex.Message, ex)
        End Try
    End Sub

    Private Sub ImportMXPRezepte(ByVal text As String, ByVal cookbook As KochbuchData)
        ' When separators overlap, Split uses the first one listed, so vbCrLf must come first.
        ' Otherwise each CRLF would leave an empty line, which would end the ingredient block
        ' after its first line.
        Dim zeilen As String() = text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        Dim kategorieID = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")
        Dim i = 0
        While i < zeilen.Length
            ' Text before the first marker is skipped. The notes loop stops on the next marker, so
            ' later recipes start here directly.
            If Not IstRezeptAnfang(zeilen(i)) Then
                i += 1
                Continue While
            End If
            i += 1

            Dim rezept As New Rezept()
            rezept.Kategorien.Add(kategorieID)

            ' The first non-blank line is the title, then the header lines up to the ingredient
            ' table's line of dashes.
            While i < zeilen.Length AndAlso zeilen(i).Trim().Length = 0
                i += 1
            End While
            If i < zeilen.Length Then rezept.Name = zeilen(i).Trim()
            i += 1
            ' Without a dashes line the header runs to the end of the file, and every later
            ' section stays empty.
            While i < zeilen.Length AndAlso Not zeilen(i).TrimStart().StartsWith("--------")
                Dim zeile = zeilen(i)
                If zeile.StartsWith("Recipe By", StringComparison.OrdinalIgnoreCase) Then
                    rezept.Quelle = Wert(zeile)
                ElseIf zeile.StartsWith("Serving Size", StringComparison.OrdinalIgnoreCase) Then
                    ' For "Serving Size  : 4   Preparation Time :0:30", the time is "0:30". The
                    ' line is then cut before "Preparation Time", which leaves "4" as the serving
                    ' count.
                    Dim zeitPos = zeile.IndexOf("Preparation Time", StringComparison.OrdinalIgnoreCase)
                    If zeitPos > -1 Then
                        ' MasterCook writes 0:00 when no time is known.
                        Dim zeit = Wert(zeile.Substring(zeitPos))
                        If ModelHelper.ZeitAuslesen(zeit) > 0 Then rezept.Zubereitungszeit = zeit
                        zeile = zeile.Substring(0, zeitPos)
                    End If
                    rezept.Personenzahl = Wert(zeile)
                End If
                i += 1
            End While
            ' Skips the dashes line itself.
            i += 1

            ' One ingredient per line until a blank line
            Dim zutaten As New StringBuilder()
            While i < zeilen.Length AndAlso zeilen(i).Trim().Length > 0
                zutaten.AppendLine(ModelHelper.NurEinLeer(zeilen(i)))
                i += 1
            End While
            rezept.Zutaten = Sonderzeichen(zutaten.ToString())

            ' The directions run to the line of spaced dashes, the notes after it to the next recipe.
            Dim zubereitung As New StringBuilder()
            ' Blank lines are kept, so paragraphs survive. The "- - - -" line is left for the
            ' notes loop, which ignores it.
            While i < zeilen.Length AndAlso Not zeilen(i).Trim().StartsWith("- - - -") AndAlso Not IstRezeptAnfang(zeilen(i))
                zubereitung.AppendLine(zeilen(i).Trim())
                i += 1
            End While
            rezept.Zubereitung = Sonderzeichen(zubereitung.ToString())

            Dim anmerkung As New StringBuilder()
            Dim inNotes = False
            ' Only lines from a "NOTES…:" line up to the next blank line are kept, each added
            ' after a space. So "NOTES : Mild" followed by "Serve cold" adds "Mild" and "Serve
            ' cold", and the line breaks are lost.
            While i < zeilen.Length AndAlso Not IstRezeptAnfang(zeilen(i))
                Dim zeile = zeilen(i).Trim()
                If zeile.StartsWith("NOTES", StringComparison.OrdinalIgnoreCase) AndAlso zeile.IndexOf(":"c) > -1 Then
                    inNotes = True
                    anmerkung.Append(" ").Append(Wert(zeile))
                ElseIf zeile.Length = 0 Then
                    inNotes = False
                ElseIf inNotes Then
                    anmerkung.Append(" ").Append(zeile)
                End If
                i += 1
            End While
            rezept.Anmerkung = anmerkung.ToString()

            cookbook.AddNewRecipe(rezept)
        End While
    End Sub

    ''' <summary>
    ''' Both words may stand anywhere in the line, in any case, so the spacing and asterisks of the
    ''' marker do not matter.
    ''' </summary>
    Private Shared Function IstRezeptAnfang(ByVal zeile As String) As Boolean
        Return zeile.IndexOf("Exported from", StringComparison.OrdinalIgnoreCase) > -1 AndAlso zeile.IndexOf("MasterCook", StringComparison.OrdinalIgnoreCase) > -1
    End Function

    ''' <summary>
    ''' The text after the first colon, e.g. "Recipe By     : Oma" gives "Oma".
    ''' </summary>
    Private Shared Function Wert(ByVal zeile As String) As String
        ' For a line without a colon, IndexOf gives -1 and adding one gives 0, so the whole line
        ' comes back trimmed.
        Return zeile.Substring(zeile.IndexOf(":"c) + 1).Trim()
    End Function
End Class
