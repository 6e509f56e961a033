' Writes recipes as a hand-built RTF document: a header with one Arial font and three paragraph
' styles, then, per recipe, a right-aligned category line, the name as heading, an info block,
' ingredients and preparation, and optional pictures, and finally a footer. All text goes through
' RTFConvertUnicode, which emits only printable ASCII and escapes, so the ASCII writer keeps every
' character. ExportPictures embeds pictures as hex data in \pict groups sized in twips by
' GetTwipsPerPixel. Recipes follow the order of the selection, unsorted.
Imports System.Text
Imports System.IO
Imports System.Drawing

Public Class ExportRTF
    Inherits Export
    ''' <summary>
    ''' Maximale Leserliche Bildgröße, nach dieser wird gestreckt um zuviel Whitespace zu vermeiden
    ''' </summary>
    Private Shared ReadOnly maxPictureSize As New Size(816, 528)
    Public Sub New(ByVal kochbuch As KochbuchData, ByVal AuswahlRezepte As ICollection(Of Rezept), ByVal kochbuchBilderPfad As String, ByVal kochbuchBilderThumbPfad As String)
        MyBase.New(kochbuch, AuswahlRezepte, kochbuchBilderPfad, kochbuchBilderThumbPfad)
    End Sub

    Public Sub Export(ByVal Datei As String, ByVal exportPictures As Boolean, ByVal pictureSize As Size, ByVal pictureQuality As Integer, ByVal onlyFirstPicture As Boolean, ByVal picturesLast As Boolean)
        ExportDatei = Datei
        Dim file As New System.IO.StreamWriter(Datei, False, System.Text.Encoding.ASCII)
        file.Write("{\rtf1\ansi\deff0 {\fonttbl{\f0\fswiss\fcharset0 Arial}} {\info{\comment Kochbuch}}")
        file.Write("{\stylesheet{\s0\f0\fs40\ql Ueberschrift;}{\s1\f0\fs20\ql Inhalt;}{\s2\f0\fs20\qr Kategorie;}}")
        Dim inhalt As New System.Text.StringBuilder()
        file.Write("\viewkind4\uc1\pard\f0\fs20")
        For Each recipe As Rezept In If(Me.AuswahlRezepte, Me.kochbuch.Rezepte.Values)
            If recipe.Kategorien.Count > 0 Then
                file.Write("\s2\qr ")
                Me.RTFConvertUnicode(Me.kochbuch.GetCategoryNamesJoined(recipe.Kategorien), file)
            End If
            ' \par ends the category paragraph, so a recipe without categories gets an empty
            ' paragraph here instead.
            file.Write("\par\s0\fs40\ql ")
            Me.RTFConvertUnicode(recipe.Name, file)
            file.Write("\par\s1\fs20 ")
            ' The info block is reused per recipe. Persons, preparation and cooking time share one
            ' line, separated by seven spaces. Rating starts a new line, and difficulty joins the
            ' rating line or starts its own when there is no rating. For Personenzahl "4", no
            ' rating and difficulty 2, the block is the persons line, a CrLf, the difficulty line
            ' ending " (2/5)", a CrLf, and another CrLf as a blank line.
            inhalt.Length = 0
            If recipe.Personenzahl.Length > 0 Then inhalt.Append(KochbuchManager.Übersetzen.Translate("Personenanzahl")).Append(" ").Append(recipe.Personenzahl)
            If recipe.Zubereitungszeit.Length > 0 Then
                If inhalt.Length > 0 Then inhalt.Append("       ")
                inhalt.Append(KochbuchManager.Übersetzen.Translate("Vorbereitungszeit")).Append(" ").Append(recipe.Zubereitungszeit)
            End If
            If recipe.Kochzeit.Length > 0 Then
                If inhalt.Length > 0 Then inhalt.Append("       ")
                inhalt.Append(KochbuchManager.Übersetzen.Translate("Kochzeit")).Append(" ").Append(recipe.Kochzeit)
            End If
            If recipe.Bewertung > 0 Then
                If inhalt.Length > 0 Then inhalt.Append(ControlChars.CrLf)
                inhalt.Append(KochbuchManager.Übersetzen.Translate("Bewertung")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Bewertung" & recipe.Bewertung)).Append(" (").Append(recipe.Bewertung).Append("/5)")
            End If
            If recipe.Schwierigkeitsgrad > 0 Then
                If inhalt.Length > 0 Then
                    If recipe.Bewertung = 0 Then
                        inhalt.Append(ControlChars.CrLf)
                    Else
                        inhalt.Append("       ")
                    End If
                End If
                inhalt.Append(KochbuchManager.Übersetzen.Translate("Schwierigkeitsgrad")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Schwierigkeit" & recipe.Schwierigkeitsgrad)).Append(" (").Append(recipe.Schwierigkeitsgrad).Append("/5)")
            End If
            If inhalt.Length > 0 Then inhalt.Append(ControlChars.CrLf)
            If recipe.Quelle.Length > 0 Then inhalt.Append(KochbuchManager.Übersetzen.Translate("Quelle", ": ")).Append(recipe.Quelle).Append(ControlChars.CrLf)
            If recipe.Anmerkung.Length > 0 Then inhalt.Append(KochbuchManager.Übersetzen.Translate("Anmerkung")).Append(" ").Append(recipe.Anmerkung).Append(ControlChars.CrLf)
            If inhalt.Length > 0 Then inhalt.Append(ControlChars.CrLf)
            ' Each CrLf in the block becomes one \par, because RTFConvertUnicode maps Cr to \par
            ' and drops Lf.
            Me.RTFConvertUnicode(inhalt.ToString(), file)
            ' picturesLast decides whether pictures go before the ingredients or after the
            ' preparation.
            If exportPictures AndAlso Not picturesLast Then Me.ExportPictures(pictureSize, pictureQuality, onlyFirstPicture, file, recipe)
            If recipe.Zutaten.Trim.Length > 0 Then
                If recipe.Zubereitung.Trim.Length > 0 Then
                    file.Write("{\b ")
                    Me.RTFConvertUnicode(KochbuchManager.Übersetzen.Translate("Zutaten"), file)
                    file.Write("}")
                    file.Write("\par ")
                End If
                Me.RTFConvertUnicode(recipe.Zutaten, file)
                file.Write("\par\par ")
            End If
            If recipe.Zubereitung.Trim.Length > 0 Then
                If recipe.Zutaten.Trim.Length > 0 Then
                    file.Write("{\b ")
                    Me.RTFConvertUnicode(KochbuchManager.Übersetzen.Translate("Zubereitung"), file)
                    file.Write("}")
                    file.Write("\par ")
                End If
                Me.RTFConvertUnicode(recipe.Zubereitung, file)
                file.Write("\par\par ")
            End If
            If exportPictures AndAlso picturesLast Then Me.ExportPictures(pictureSize, pictureQuality, onlyFirstPicture, file, recipe)
            ' Keeps the spacing to the next recipe the same when neither block wrote its closing
            ' \par\par.
            If recipe.Zubereitung.Trim.Length = 0 AndAlso recipe.Zutaten.Trim.Length = 0 Then
                file.Write("\par\par ")
            End If
        Next
        ' The footer is its own group, and the final brace closes the \rtf1 group opened in the
        ' header.
        file.Write("{\footer\s1\fs20 ")
        Me.RTFConvertUnicode(KochbuchManager.Übersetzen.Translate("RTFFooter", "https://www.recipe-tools.example"), file)
        file.Write("}")
        file.Write("}")
        file.Close()
    End Sub

    ''' <summary>
    ''' Embeds the recipe's pictures, skipping any whose path is Nothing. With pictureQuality -1,
    ''' JPEG and PNG files are embedded byte for byte with the matching blip type, and other formats
    ''' are re-encoded to JPEG at quality 90. Any other quality re-encodes every picture to JPEG
    ''' with pictureSize. An exception skips that picture, so onlyFirstPicture stops after the first
    ''' picture actually embedded, not the first one tried.
    ''' </summary>
    Private Sub ExportPictures(ByVal pictureSize As Size, ByVal pictureQuality As Integer, ByVal onlyFirstPicture As Boolean, ByVal file As StreamWriter, ByVal recipe As Rezept)
        For Each picture As String In recipe.Bilder
            Dim isBigPicture As Boolean = True
            Dim picturePath As String = KochbuchData.GetPicturePath(picture, isBigPicture, kochbuchBilderPfad, kochbuchBilderThumbPfad)
            If picturePath Is Nothing Then Continue For
            Try
                Dim format As String
                Dim memory As Stream
                If pictureQuality = -1 Then
                    Select Case Path.GetExtension(picturePath).ToLowerInvariant()
                        Case ".jpg", ".jpeg"
                            format = "\jpegblip"
                            memory = New IO.FileStream(picturePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        Case ".png"
                            format = "\pngblip"
                            memory = New IO.FileStream(picturePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        Case Else
                            format = "\jpegblip"
                            memory = ThumbnailImageCreator.CompressResizeImage(picturePath, Size.Empty, 90)
                    End Select
                Else
                    format = "\jpegblip"
                    memory = ThumbnailImageCreator.CompressResizeImage(picturePath, pictureSize, pictureQuality)
                End If
                Using memory
                    ' The Bitmap is read only for its pixel size. \picw and \pich give that size
                    ' in twips, and \picwgoal and \pichgoal give the size FitSizeInSize returns
                    ' for maxPictureSize, whose 816 pixel width becomes 12240 twips.
                    Using image As New System.Drawing.Bitmap(memory)
                        Dim newImage As Size = ThumbnailImageCreator.FitSizeInSize(image.Size, maxPictureSize)
                        file.Write("{\*\shppict {\pict" & format & "\picw" & Me.GetTwipsPerPixel(image.Width).ToString() & "\pich" & Me.GetTwipsPerPixel(image.Height).ToString() & "\picwgoal" & Me.GetTwipsPerPixel(newImage.Width).ToString() & "\pichgoal" & Me.GetTwipsPerPixel(newImage.Height).ToString() & " ")
                    End Using
                    ' Loading the Bitmap moved the stream position, so the stream is rewound
                    ' before each byte is written as two lowercase hex digits.
                    memory.Seek(0, IO.SeekOrigin.Begin)
                    Do
                        Dim b As Integer = memory.ReadByte()
                        If b = -1 Then Exit Do
                        file.Write(b.ToString("x2"))
                    Loop
                End Using
                file.Write("}}")
                file.Write("\par ")
                If onlyFirstPicture Then Return
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Converts pixels to twips at 96 pixels per inch: 1440 / 96 = 15, so 100 pixels give 1500. The
    ''' product is always a whole number, so the returned Double prints without decimals, as RTF
    ''' parameters require.
    ''' </summary>
    Private Function GetTwipsPerPixel(ByVal width As Integer)
        Return (width * 1440) / 96.0
    End Function

    Private Sub RTFConvertUnicode(ByVal Text As String, ByVal file As StreamWriter)
        For Each c As Char In Text
            Select Case c
                Case "{"c
                    file.Write("\{")
                Case "}"c
                    file.Write("\}")
                Case "\"c
                    file.Write("\\")
                Case ControlChars.Cr
                    file.Write("\par ")
                Case ControlChars.Lf
                Case ControlChars.Tab
                    file.Write("\tab ")
                Case Else
                    ' Die Verhinderung von Unicode schadet dem Spanischen ein wenig, aber es ist besser als  falsches RTF (diverse Kontrollzeichen)
                    If AscW(c) <= 126 AndAlso AscW(c) >= 32 Then
                        file.Write(c)
                    Else
                        file.Write("\u")
                        ' RTF reads the number as a signed 16-bit value.
                        file.Write(If(AscW(c) > 32767, AscW(c) - 65536, AscW(c)))
                        file.Write("?")
                    End If
            End Select
        Next
    End Sub
End Class
