' Writes the book, or a selection of it, as a static web page, either into a folder or into one
' zip archive placed in that folder. ExportHTML builds the whole body in one StringBuilder with
' recipes in name order, and ExportHTMLRezept appends each recipe's markup. Beside that, the loop
' exports each recipe's first picture as a thumbnail plus, optionally, a larger copy. AddFile is
' the single sink for every output: with an open archive it hands the stream to ZipDatei,
' otherwise it writes to disk. Page and stylesheet come from resources and are written last, just
' before the archive is closed.
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Text

Public Class ExportHtml
	Inherits Export


	Public Sub New(kochbuch As KochbuchData, AuswahlRezepte As ICollection(Of Rezept), kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String)
		MyBase.New(kochbuch, AuswahlRezepte, kochbuchBilderPfad, kochbuchBilderThumbPfad)
	End Sub

	Public Sub ExportHTML(Ordner As String, Überschrift As String, Inhaltsverzeichnis As Boolean, Bilder As Boolean, GroßBilder As Boolean, Qualität As Integer, Auflösung As System.Drawing.Size, ZipFile As Boolean)
		' Bilder prüfen: tatsächlich bei allen Bildern um gleichnamige handelt?
		Dim geprüfteBilder As New Dictionary(Of String, Object)()


		' In archive mode the paths stay relative, so the picture folders sit at the archive root;
		' otherwise they are rooted in Ordner.
		Dim setPath As String = String.Empty
		If Not ZipFile Then
			setPath = Ordner
		End If

		Dim bildOrdner As String = System.IO.Path.Combine(setPath, KochbuchManager.Übersetzen.Translate("WebsiteBilderOrdner"))
		Dim thumbOrdner As String = System.IO.Path.Combine(bildOrdner, "klein")

		Dim zip As ICSharpCode.SharpZipLib.Zip.ZipOutputStream
		If ZipFile Then
			System.IO.Directory.CreateDirectory(Ordner)
			' ExportDatei is set only on this branch, so the base class size and email methods see
			' a file only after a zip export.
			zip = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(New System.IO.FileStream(System.IO.Path.Combine(Ordner, "Kochbuch Webseite.zip"), System.IO.FileMode.Create, System.IO.FileAccess.Write))
			Me.ExportDatei = System.IO.Path.Combine(Ordner, "Kochbuch Webseite.zip")
		Else
			' Creating the thumbnail folder also creates the picture folder above it, because
			' CreateDirectory builds every missing level.
			System.IO.Directory.CreateDirectory(thumbOrdner)
			zip = Nothing
		End If

		Dim Inhalt As New StringBuilder()

		Inhalt.Append("<h1>").Append(HTMLEntity(Überschrift)).Append("</h1>")

		' Inhaltsverzeichnis einfügen
		Dim reihenFolge As New List(Of Rezept)()
		' The selection is used when set; otherwise every recipe in the book is used.
		reihenFolge.AddRange(If(AuswahlRezepte, kochbuch.Rezepte.Values))


		Dim rezeptNamen As String() = New String(reihenFolge.Count - 1) {}
		Dim indices As Integer() = New Integer(reihenFolge.Count - 1) {}
		Dim i As Integer = 0

		Do While i <= reihenFolge.Count - 1
			rezeptNamen(i) = reihenFolge(i).Name
			indices(i) = i
			i += 1
		Loop
		' Sorting the names carries the index array along. For example, names Suppe, Apfelkuchen
		' with indices 0, 1 become Apfelkuchen, Suppe with indices 1, 0, so indices lists recipes
		' alphabetically.
		Array.Sort(rezeptNamen, indices)


		' A table of contents is written only for more than one recipe; each link targets the div
		' id that ExportHTMLRezept builds from the recipe Key.
		If Inhaltsverzeichnis AndAlso rezeptNamen.Length > 1 Then
			Inhalt.Append("<ul class=""Inhaltsverzeichnis"">")
			For ii As Integer = 0 To indices.GetUpperBound(0)
				Inhalt.Append("<li><a href=""#Rezept").Append(reihenFolge(indices(ii)).Key).Append(""">").Append(HTMLEntity(reihenFolge(indices(ii)).Name)).Append("</a></li>")
			Next
			Inhalt.Append("</ul>")
		End If


		For Each i In indices
			ExportHTMLRezept(reihenFolge(i), Bilder, GroßBilder, Qualität, Inhalt)

			' Bilder exportieren
			With reihenFolge(i)
				' Only the first picture of each recipe goes out, and geprüfteBilder makes a
				' picture shared by several recipes go out once.
				If Bilder AndAlso .Bilder.Count > 0 AndAlso Not geprüfteBilder.ContainsKey(.Bilder(0)) Then
					Dim pfad As String
					Dim großesBild As Boolean = True
					Dim bildName As String

					bildName = .Bilder(0)
					geprüfteBilder.Add(bildName, Nothing)
					' großesBild goes in as True and is checked afterwards; when the call leaves
					' it False, only the thumbnail is written. A Nothing path skips the picture.
					pfad = KochbuchData.GetPicturePath(bildName, großesBild, kochbuchBilderPfad, kochbuchBilderThumbPfad)
					If pfad IsNot Nothing Then
						If großesBild Then
							' kleinen Thumb exportieren
							AddFile(pfad, thumbOrdner, bildName & ".jpg", ThumbnailImageCreator.CompressResizeImage(pfad, New System.Drawing.Size(200, 200), 70), False, zip)
							' Quality -1 copies the file unchanged under its own name, while any
							' other value writes a recompressed copy at Auflösung with .jpg
							' appended. ExportHTMLRezept links to these same two names.
							If GroßBilder Then
								' großen Thumb exportieren
								If Qualität = -1 Then
									' größten Thumb kopieren
									' Using closes the picture file, which AddFile leaves open in an
									' archive or when the file is already there.
									Using original As New System.IO.FileStream(pfad, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
										AddFile(pfad, bildOrdner, bildName, original, False, zip)
									End Using
								Else
									Dim img = ThumbnailImageCreator.CompressResizeImage(pfad, Auflösung, Qualität)
									AddFile(pfad, bildOrdner, bildName & ".jpg", img, False, zip)
								End If
							End If
						Else
							AddFile(pfad, thumbOrdner, bildName & ".jpg", ThumbnailImageCreator.CompressResizeImage(pfad, New System.Drawing.Size(200, 200), 70), False, zip)
						End If
					End If
				End If
			End With
		Next


		' Webseite einfügen
		Inhalt.Append("<div id=""footer"">").Append(KochbuchManager.Übersetzen.Translate("RTFFooter", "<a href=""https://www.rezepte-app.example/kochbuch"">https://www.rezepte-app.example/kochbuch</a>")).Append("</div>")
		Using html As New System.IO.StreamWriter(New System.IO.MemoryStream(Inhalt.Length), System.Text.Encoding.UTF8)
			' The resource template is filled through placeholders {0} to {5}. Every
			' Environment.NewLine in the body, including those inside encoded recipe text, becomes
			' <br/>.
			html.Write(String.Format(My.Resources.Html, HTMLEntity(Überschrift), Inhalt.Replace(System.Environment.NewLine, "<br/>"), "style.css", "printer.css", "kocbuch.ico", "BESCHREIBUNG"))
			' Flush moves the written text into the memory stream before AddFile rewinds and
			' copies it.
			html.Flush()
			AddFile(Nothing, setPath, "index.htm", html.BaseStream, True, zip)
		End Using

		Using css As New System.IO.StreamWriter(New System.IO.MemoryStream(My.Resources.style_css.Length), System.Text.Encoding.UTF8)
			css.Write(My.Resources.style_css)
			css.Flush()
			AddFile(Nothing, setPath, "style.css", css.BaseStream, True, zip)
		End Using

		If ZipFile Then
			' Closing finishes the archive and its file stream; without it the zip is incomplete.
			zip.Close()
		End If
	End Sub

	''' <summary>
	''' Pictures are passed with Overwrite False, so in folder mode existing picture files are kept,
	''' while index.htm and style.css pass True and are rewritten each time.
	''' </summary>
	Private Sub AddFile(FileFrom As String, FolderTo As String, FileTo As String, Stream As System.IO.Stream, Overwrite As Boolean, Zip As ICSharpCode.SharpZipLib.Zip.ZipOutputStream)
		If Zip IsNot Nothing Then
			Dim datum As DateTime = Date.Now
			If FileFrom IsNot Nothing Then
				' Archive entries take the source file's last write time; generated files, passed
				' with FileFrom Nothing, get the current time.
				datum = New System.IO.FileInfo(FileFrom).LastWriteTime
			End If
			If Not String.IsNullOrEmpty(FolderTo) Then
				' Zip entry names always use "/" as separator, also inside FolderTo.
				FolderTo = FolderTo.Replace("\"c, "/"c) & "/"
			End If
			' For example, FolderTo a\b and FileTo x.jpg give the entry a/b/x.jpg; an empty
			' FolderTo puts the file at the archive root.
			ZipDatei(FolderTo & FileTo, Stream, datum, Zip)
		Else
			If Overwrite OrElse Not System.IO.File.Exists(System.IO.Path.Combine(FolderTo, FileTo)) Then
				Using fo As New System.IO.FileStream(System.IO.Path.Combine(FolderTo, FileTo), System.IO.FileMode.Create, System.IO.FileAccess.Write)
					' The caller's stream is disposed here after copying, so it must not be used
					' again in folder mode.
					Using Stream
						If Stream.CanSeek Then
							Stream.Seek(0, System.IO.SeekOrigin.Begin)
						End If
						' The whole stream is buffered at once, so its length must fit in an
						' Integer for the CInt calls below.
						Dim b(0 To Stream.Length - 1) As Byte

						Stream.Read(b, 0, CInt(Stream.Length))
						fo.Write(b, 0, CInt(Stream.Length))
					End Using
				End Using
			End If
		End If
	End Sub

	Private Sub ExportHTMLRezept(Rezept As Rezept, Bilder As Boolean, GroßBilder As Boolean, Qualität As Integer, Inhalt As StringBuilder)
		' Links always use forward slashes and the same relative folder names that ExportHTML
		' writes into.
		Dim bildOrdner As String = KochbuchManager.Übersetzen.Translate("WebsiteBilderOrdner") & "/"
		Dim thumbOrdner As String = bildOrdner & "klein/"

		With Rezept
			' This id is the anchor the table of contents links to.
			Inhalt.Append("<div class=""Rezept"" id=""Rezept").Append(Rezept.Key).Append(""">")
			Inhalt.Append("<h2>").Append(HTMLEntity(.Name)).Append("</h2>")

			' The picture markup depends only on the file being present in the picture folder.
			If Bilder AndAlso .Bilder.Count > 0 AndAlso System.IO.File.Exists(kochbuchBilderPfad & .Bilder(0)) Then
				If GroßBilder Then
					If Qualität = -1 Then
						Inhalt.Append("<a href=""" & HTMLEntity(bildOrdner & .Bilder(0)) & """ target=""_blank""><img class=""RezeptBild"" src=""" & HTMLEntity(thumbOrdner & .Bilder(0) & ".jpg") & """ title=""" & HTMLEntity(.Bilder(0) & ": " & KochbuchManager.Übersetzen.Translate("HtmlBildVergrößern")) & """/></a>")
					Else
						Inhalt.Append("<a href=""" & HTMLEntity(bildOrdner & .Bilder(0) & ".jpg") & """ target=""_blank""><img class=""RezeptBild"" src=""" & HTMLEntity(thumbOrdner & .Bilder(0) & ".jpg") & """ title=""" & HTMLEntity(.Bilder(0) & ": " & KochbuchManager.Übersetzen.Translate("HtmlBildVergrößern")) & """/></a>")
					End If
				Else
					Inhalt.Append("<img class=""RezeptBild"" src=""" & HTMLEntity(thumbOrdner & .Bilder(0) & ".jpg") & """ title=""" & HTMLEntity(.Bilder(0) & ": " & KochbuchManager.Übersetzen.Translate("HtmlBildVergrößern")) & """/>")
				End If
			End If

			Inhalt.Append("<div class=""RezeptInfos"">")
			' Separators are only added after text of this recipe's infos.
			Dim infosStart = Inhalt.Length
			If .Personenzahl.Length > 0 Then
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Personenanzahl")).Append(" ").Append(HTMLEntity(.Personenzahl))
			End If
			If .Zubereitungszeit.Length > 0 Then
				If Inhalt.Length > infosStart Then
					Inhalt.Append("       ")
				End If
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Vorbereitungszeit")).Append(" ").Append(HTMLEntity(.Zubereitungszeit))
			End If
			If .Kochzeit.Length > 0 Then
				If Inhalt.Length > infosStart Then
					Inhalt.Append("       ")
				End If
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Kochzeit")).Append(" ").Append(HTMLEntity(.Kochzeit))
			End If
			If .Bewertung > 0 Then
				If Inhalt.Length > infosStart Then
					Inhalt.Append("<br/>")
				End If
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Bewertung")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Bewertung" & .Bewertung)).Append(" (").Append(.Bewertung).Append("/5)")
			End If
			If .Schwierigkeitsgrad > 0 Then
				If Inhalt.Length > infosStart Then
					' Difficulty starts a new line when there is no rating; otherwise it follows
					' the rating on the same line.
					If .Bewertung = 0 Then
						Inhalt.Append("<br/>")
					Else
						Inhalt.Append("       ")
					End If
				End If
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Schwierigkeitsgrad")).Append(" ").Append(KochbuchManager.Übersetzen.Translate("Schwierigkeit" & .Schwierigkeitsgrad)).Append(" (").Append(.Schwierigkeitsgrad).Append("/5)")
			End If
			' The closing break is added only if at least one info was written.
			If Inhalt.Length > infosStart Then
				Inhalt.Append("<br/>")
			End If

			If .Quelle.Length > 0 Then
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Quelle", ": ")).Append(HTMLEntity(.Quelle)).Append("<br/>")
			End If
			If .Anmerkung.Length > 0 Then
				Inhalt.Append(KochbuchManager.Übersetzen.Translate("Anmerkung")).Append(" ").Append(HTMLEntity(.Anmerkung)).Append("<br/>")
			End If
			Inhalt.Append("</div>")

			If .Zutaten.Trim().Length > 0 Then
				Inhalt.Append("<div class=""Zutaten"">")
				' Headings appear only when both ingredients and preparation are present; a lone
				' section stays without a heading.
				If .Zubereitung.Trim().Length > 0 Then
					Inhalt.Append("<h3>").Append(KochbuchManager.Übersetzen.Translate("Zutaten")).Append("</h3>")
				End If
				Inhalt.Append(HTMLEntity(.Zutaten))
				Inhalt.Append("</div>")
			End If

			If .Zubereitung.Trim().Length > 0 Then
				Inhalt.Append("<div class=""Zubereitung"">")
				If .Zutaten.Trim().Length > 0 Then
					Inhalt.Append("<h3>").Append(KochbuchManager.Übersetzen.Translate("Zubereitung")).Append("</h3>")
				End If
				Inhalt.Append(HTMLEntity(.Zubereitung))
				Inhalt.Append("</div>")
			End If

			Inhalt.Append("</div>")
		End With
	End Sub

	''' <summary>
	''' WebUtility.HtmlEncode escapes characters such as &lt;, &gt; and &amp;, and double quotes
	''' too, so the result also fits inside attribute values.
	''' </summary>
	Private Function HTMLEntity(Text As String) As String
		Return System.Net.WebUtility.HtmlEncode(Text)
	End Function

	Private Sub ZipDatei(Name As String, Datei As System.IO.Stream, Datum As Date, zip As ICSharpCode.SharpZipLib.Zip.ZipOutputStream)
		If Datei.CanSeek Then
			Datei.Seek(0, System.IO.SeekOrigin.Begin)
		End If
		' The stream is rewound above when seekable, then read completely so the entry size can be
		' set before writing.
		Dim b(0 To Datei.Length - 1) As Byte
		Datei.Read(b, 0, CInt(Datei.Length))
		Dim ze As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Name)
		' Entry names are flagged as Unicode so names with non-ASCII characters survive in the
		' archive.
		ze.IsUnicodeText = True
		ze.DateTime = Datum
		ze.Size = Datei.Length

		' PutNextEntry finishes any previous entry, so each call appends one complete file.
		zip.PutNextEntry(ze)
		zip.Write(b, 0, CInt(Datei.Length))
	End Sub
End Class
