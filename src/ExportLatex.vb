' Builds a LaTeX document from recipes. Export takes the selection or the whole cookbook and sorts
' it by name. ExportLatexRezept then appends one section per recipe to a shared StringBuilder, and
' Export writes the result through the Latex resource template. All recipe text passes through
' LatexEntity so that LaTeX special characters print literally. AddFile and ZipDatei copy a stream
' into a folder or into a SharpZipLib zip entry, with ZipDatei serving as the zip half of AddFile.
Imports System.Text
Imports System.IO

Public Class ExportLatex
    Inherits Export
    Public Sub New(ByVal kochbuch As KochbuchData, ByVal AuswahlRezepte As ICollection(Of Rezept), ByVal kochbuchBilderPfad As String, ByVal kochbuchBilderThumbPfad As String)
        MyBase.New(kochbuch, AuswahlRezepte, kochbuchBilderPfad, kochbuchBilderThumbPfad)
    End Sub

    Public Sub Export(ByVal Datei As String)
        ' Names and recipes go into parallel arrays so that Array.Sort can order the recipes
        ' by name. An empty selection yields a document with no sections, and Nothing means the
        ' whole cookbook.
        Dim auswahl = If(AuswahlRezepte, kochbuch.Rezepte.Values)
        Dim rezeptnamen() As String = New String(auswahl.Count - 1) {}
        Dim rezepteExport() As Rezept = New Rezept(auswahl.Count - 1) {}
        Dim i As Integer = 0
        For Each r As Rezept In auswahl
            rezeptnamen(i) = r.Name
            rezepteExport(i) = r
            i += 1
        Next
        ' Array.Sort reorders rezepteExport together with its name keys using the default string
        ' comparison. Recipes with equal names both stay, but their relative order is not fixed.
        Array.Sort(rezeptnamen, rezepteExport)

        Dim rezepte As New StringBuilder()
        For Each r As Rezept In rezepteExport
            Me.ExportLatexRezept(r, rezepte)
        Next
        ' FileMode.Create truncates an existing file. The template receives "Kochbuch" as argument
        ' 0 and the escaped sections as argument 1.
        Using writer As New System.IO.StreamWriter(New System.IO.FileStream(Datei, System.IO.FileMode.Create, System.IO.FileAccess.Write))
            writer.Write(String.Format(My.Resources.Latex, "Kochbuch", rezepte))
        End Using
        ' ExportDatei is set only after the file was written, so a failed write leaves it
        ' unchanged.
        MyBase.ExportDatei = Datei
    End Sub

    ''' <summary>
    ''' Copies Stream to FileTo. With a zip, the stream becomes an entry under FolderTo, which gets
    ''' "/" as zip separator. The entry is dated by FolderFrom\File's last write time when
    ''' FolderFrom is given, otherwise by the current time, and the stream stays open. Without a
    ''' zip, an existing target is kept unless Overwrite is set, and the stream is disposed after
    ''' copying.
    ''' </summary>
    Private Sub AddFile(ByVal FolderFrom As String, ByVal FolderTo As String, ByVal File As String, ByVal FileTo As String, ByVal Stream As Stream, ByVal Overwrite As Boolean, ByVal Zip As ICSharpCode.SharpZipLib.Zip.ZipOutputStream)
        If Zip IsNot Nothing Then
            Dim d As Date = Date.Now
            If FolderFrom IsNot Nothing Then d = (New System.IO.FileInfo(IO.Path.Combine(FolderFrom, File))).LastWriteTime
            If Not String.IsNullOrEmpty(FolderTo) Then FolderTo &= "/"
            ZipDatei(FolderTo & FileTo, Stream, d, Zip)
        Else
            If Overwrite OrElse Not IO.File.Exists(IO.Path.Combine(FolderTo, FileTo)) Then
                Using ziel As New FileStream(IO.Path.Combine(FolderTo, FileTo), System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    Using Stream
                        If Stream.CanSeek Then Stream.Seek(0, System.IO.SeekOrigin.Begin)
                        Dim block(Stream.Length - 1) As Byte
                        Stream.Read(block, 0, Stream.Length)
                        ziel.Write(block, 0, Stream.Length)
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one \section per recipe, and each metadata line ends with the LaTeX line break \\.
    ''' Rating and difficulty look up their wording under a key built from the value: Bewertung 3
    ''' uses the key "Bewertung3", followed by " (3/5)". The text properties must not be Nothing,
    ''' since their Length or Trim is read.
    ''' </summary>
    Private Sub ExportLatexRezept(ByVal Rezept As Rezept, ByVal Inhalt As StringBuilder)
        With Rezept
            Inhalt.Append("\section{").Append(Me.LatexEntity(.Name)).AppendLine("}")
            If .Personenzahl.Length > 0 OrElse .Zubereitungszeit.Length > 0 OrElse .Kochzeit.Length > 0 Then
                If .Personenzahl.Length > 0 Then Inhalt.Append(KochbuchManager.Übersetzen.Translate("Personenanzahl")).Append(" ").Append(Me.LatexEntity(.Personenzahl)).AppendLine("\\")
                If .Zubereitungszeit.Length > 0 Then Inhalt.Append(KochbuchManager.Übersetzen.Translate("Vorbereitungszeit")).Append(" ").Append(Me.LatexEntity(.Zubereitungszeit)).AppendLine("\\")
                If .Kochzeit.Length > 0 Then Inhalt.Append(KochbuchManager.Übersetzen.Translate("Kochzeit")).Append(" ").Append(Me.LatexEntity(.Kochzeit)).AppendLine("\\")
            End If
            If .Bewertung > 0 Then
                Inhalt.Append(KochbuchManager.Übersetzen.Translate("Bewertung")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Bewertung" & .Bewertung)).Append(" (").Append(.Bewertung).Append("/5)").AppendLine("\\")
            End If
            If .Schwierigkeitsgrad > 0 Then
                Inhalt.Append(KochbuchManager.Übersetzen.Translate("Schwierigkeitsgrad")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Schwierigkeit" & .Schwierigkeitsgrad)).Append(" (").Append(.Schwierigkeitsgrad).Append("/5)").AppendLine("\\")
            End If
            If .Quelle.Length > 0 Then Inhalt.Append(KochbuchManager.Übersetzen.Translate("Quelle", ": ")).Append(Me.LatexEntity(.Quelle)).AppendLine("\\")
            If .Anmerkung.Length > 0 Then Inhalt.Append(KochbuchManager.Übersetzen.Translate("Anmerkung")).Append(" ").Append(Me.LatexEntity(.Anmerkung)).AppendLine("\\")
            ' The \paragraph headings appear only when both ingredients and preparation have text.
            ' A recipe with just one of them gets that block without a heading.
            If .Zutaten.Trim().Length > 0 Then
                If .Zubereitung.Trim().Length > 0 Then Inhalt.Append("\paragraph{").Append(KochbuchManager.Übersetzen.Translate("Zutaten")).Append("}")
                Inhalt.Append(Me.LatexEntity(.Zutaten)).AppendLine()
            End If
            If .Zubereitung.Trim().Length > 0 Then
                If .Zutaten.Trim().Length > 0 Then Inhalt.Append("\paragraph{").Append(KochbuchManager.Übersetzen.Translate("Zubereitung")).Append("}")
                Inhalt.Append(Me.LatexEntity(.Zubereitung)).AppendLine()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Escapes LaTeX special characters. l marks the last character already handled. Each special
    ''' character first appends the pending run Text(l+1 .. i-1) and then its escape. For "a&amp;b":
    ''' at i = 1, "a" and "\&amp;" are appended and l becomes 1, and the Append after the loop adds
    ''' "b", giving "a\&amp;b". Characters without a case, including a lone Lf, stay in the run
    ''' unchanged.
    ''' </summary>
    Private Function LatexEntity(ByVal Text As String) As StringBuilder
        Dim l As Integer = -1
        Dim s As New StringBuilder(Text.Length)
        For i As Integer = 0 To Text.Length - 1
            Select Case Text.Chars(i)
                Case ControlChars.Lf
                Case "["c
                    s.Append(Text, l + 1, i - l - 1).Append("{[}")
                    l = i
                Case "]"c
                    s.Append(Text, l + 1, i - l - 1).Append("{]}")
                    l = i
                Case "\"c
                    s.Append(Text, l + 1, i - l - 1).Append("\textbackslash{}")
                    l = i
                Case "{"c
                    s.Append(Text, l + 1, i - l - 1).Append("\{")
                    l = i
                Case "}"c
                    s.Append(Text, l + 1, i - l - 1).Append("\}")
                    l = i
                Case "_"c
                    s.Append(Text, l + 1, i - l - 1).Append("\_")
                    l = i
                Case "#"c
                    s.Append(Text, l + 1, i - l - 1).Append("\#")
                    l = i
                Case "&"c
                    s.Append(Text, l + 1, i - l - 1).Append("\&")
                    l = i
                Case "$"c
                    s.Append(Text, l + 1, i - l - 1).Append("\$")
                    l = i
                Case "%"c
                    s.Append(Text, l + 1, i - l - 1).Append("\%")
                    l = i
                Case "^"c
                    s.Append(Text, l + 1, i - l - 1).Append("\^{}")
                    l = i
                Case """"c
                    s.Append(Text, l + 1, i - l - 1).Append("\string""")
                    l = i
                Case "~"c
                    s.Append(Text, l + 1, i - l - 1).Append("\~{}")
                    l = i
                ' A Cr or a CrLf pair becomes a LaTeX line break plus a real newline. Advancing i
                ' past the Lf keeps it from being copied with the next run.
                Case ControlChars.Cr
                    s.Append(Text, l + 1, i - l - 1).Append("\\" & Environment.NewLine)
                    If i < (Text.Length - 1) AndAlso Text.Chars(i + 1) = ControlChars.Lf Then i += 1
                    l = i
            End Select
        Next
        ' Flushes the run after the last special character. For text without any, l is still -1
        ' and the whole text is copied.
        s.Append(Text, l + 1, Text.Length - l - 1)
        Return s
    End Function

    ''' <summary>
    ''' Reads the whole stream into memory, from its start when it can seek, and writes it as one
    ''' entry. Size is set before PutNextEntry, and IsUnicodeText marks the name as Unicode. The
    ''' stream is left open for the caller.
    ''' </summary>
    Private Sub ZipDatei(ByVal Name As String, ByVal Datei As Stream, ByVal Datum As DateTime, ByVal zip As ICSharpCode.SharpZipLib.Zip.ZipOutputStream)
        If Datei.CanSeek Then Datei.Seek(0, System.IO.SeekOrigin.Begin)
        Dim block(Datei.Length - 1) As Byte
        Datei.Read(block, 0, Datei.Length)

        Dim entry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Name)
        entry.IsUnicodeText = True
        entry.DateTime = Datum
        entry.Size = Datei.Length
        zip.PutNextEntry(entry)
        zip.Write(block, 0, Datei.Length)
    End Sub
End Class
