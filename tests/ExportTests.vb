Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip
Imports ValdaVio.KochbuchLib

''' <summary>
''' The exports, run as the program runs them, on a book with recipes in categories, a menu and
''' pictures: a JPEG, a PNG and one held only as a thumbnail.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' Buch builds the shared test book: Suppe with every field and a 300x200 JPEG in the picture
    ''' folder, Kuchen with a 40x80 PNG, a third recipe whose picture exists only as a thumbnail,
    ''' and a menu that uses Kuchen; the caller disposes it.
    ''' </summary>
    Private Shared Function Buch() As TestBuch
        Dim b = New TestBuch().Öffnen()
        Dim suppe = b.NeuesRezept("Suppe", "Suppen")
        suppe.Zutaten = "1 l Wasser" & vbCrLf & "Salz"
        suppe.Zubereitung = "Kochen."
        suppe.Personenzahl = "4"
        suppe.Bewertung = 4
        suppe.Schwierigkeitsgrad = 2
        suppe.Quelle = "Oma"
        suppe.Bilder.Add("suppe.jpg")
        BilderTests.Bild(b.BilderOrdner & "suppe.jpg", 300, 200)
        Dim kuchen = b.NeuesRezept("Kuchen", "Gebäck")
        kuchen.Bilder.Add("kuchen.png")
        BilderTests.Bild(b.BilderOrdner & "kuchen.png", 40, 80, Color.Green, ImageFormat.Png)
        ' The name holds &, _, braces and %, so each export shows how it escapes them: "&amp;" in
        ' HTML and backslashes in LaTeX.
        Dim tee = b.NeuesRezept("Tee & Co_1 {x} 50%", "Getränke")
        tee.Bilder.Add("tee.jpg")
        BilderTests.Bild(b.ThumbOrdner & "tee.jpg", 20, 20)
        Dim menü As New Menü("Kaffeetafel", "")
        menü.AddRezeptToMenüPunkt(New MenüRezept(kuchen.Name, kuchen.Key), "Kuchen")
        b.Data.Menüs.Add(menü)
        Return b
    End Function

    Private Shared Function Rezepte(b As TestBuch, ParamArray namen() As String) As ICollection(Of Rezept)
        ' Finds recipes by name in the order given, so exports get a selection in a known order.
        Return namen.Select(Function(n) ImportTests.Rezept(b, n)).ToList()
    End Function

    Private Shared Function Dateien(ordner As String) As String()
        ' Lists every file below the folder as a path relative to it, the +1 dropping the
        ' separator, sorted by ordinal comparison so the order does not depend on culture.
        Return Directory.GetFiles(ordner, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(ordner.Length + 1)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Shared Function ZipEinträge(zip As String) As String()
        Using z As New ZipFile(zip)
            ' The entry names are sorted ordinally so they can be compared with a fixed list.
            Return z.Cast(Of ZipEntry)().Select(Function(e) e.Name).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub RezeInOrdnerUndZip()
        Using b = Buch()
            Dim ziel = Path.Combine(b.Ordner, "Export")
            Directory.CreateDirectory(ziel)
            ' Only Suppe and the tea recipe are selected, so Kuchen's PNG is not copied.
            Dim export As New ExportReze(b.Data, Rezepte(b, "Suppe", "Tee & Co_1 {x} 50%"), b.BilderOrdner, b.ThumbOrdner)
            export.Export(Path.Combine(ziel, "Auswahl.reze"), True, True, Size.Empty, -1, False)
            ' The picture folder is named after the exported file plus " RezepteBilder"; the
            ' picture that exists only as a thumbnail goes into its thumb subfolder, and a .mnu
            ' menu file is written next to the .reze.
            Assert.Equal({"Auswahl RezepteBilder/suppe.jpg", "Auswahl RezepteBilder/thumb/tee.jpg", "Auswahl.mnu", "Auswahl.reze"}, Dateien(ziel))
            ' Without a size or quality the JPEG is copied unchanged.
            Assert.Equal(File.ReadAllBytes(b.BilderOrdner & "suppe.jpg"), File.ReadAllBytes(Path.Combine(ziel, "Auswahl RezepteBilder", "suppe.jpg")))
            Using reze = File.OpenRead(Path.Combine(ziel, "Auswahl.reze")), mnu = File.OpenRead(Path.Combine(ziel, "Auswahl.mnu"))
                ' Reading the two files back gives the two recipes, only their categories, and the
                ' menu.
                Dim gelesen = New OeffneKochbuch(reze, mnu).Öffnen()
                Assert.Equal({"Suppe", "Tee & Co_1 {x} 50%"}, gelesen.Rezepte.Values.Select(Function(r) r.Name).OrderBy(Function(n) n))
                Assert.Equal({"Getränke", "Suppen"}, gelesen.Kategorien.Select(Function(k) k.Name).OrderBy(Function(n) n))
                Assert.Equal("Kaffeetafel", gelesen.Menüs.Single().Name)
            End Using

            ' recompressed pictures all go into the main folder
            Dim klein = Path.Combine(b.Ordner, "Klein")
            Directory.CreateDirectory(klein)
            ' With the first flag False no .mnu is written; fitting 300x200 into 30x30 gives a
            ' factor of 0.1, so 30x20, and the thumbnail-only picture now lands in the main
            ' picture folder.
            export.Export(Path.Combine(klein, "Klein.reze"), False, True, New Size(30, 30), 80, False)
            Assert.Equal({"Klein RezepteBilder/suppe.jpg", "Klein RezepteBilder/tee.jpg", "Klein.reze"}, Dateien(klein))
            Using bild = Image.FromFile(Path.Combine(klein, "Klein RezepteBilder", "suppe.jpg"))
                Assert.Equal(New Size(30, 20), bild.Size)
            End Using

            Dim zip = Path.Combine(b.Ordner, "Buch.zip")
            Dim alle As New ExportReze(b.Data, Nothing, b.BilderOrdner, b.ThumbOrdner)
            ' With no selection the whole book goes into the zip in the same layout, and
            ' GetExportSize then equals the zip file's length.
            alle.Export(zip, True, True, Size.Empty, -1, True)
            Assert.Equal({"Buch RezepteBilder/kuchen.png", "Buch RezepteBilder/suppe.jpg", "Buch RezepteBilder/thumb/tee.jpg", "Buch.mnu", "Buch.reze"}, ZipEinträge(zip))
            Assert.Equal(New FileInfo(zip).Length, alle.GetExportSize())
        End Using
    End Sub

    ''' <summary>
    ''' PrüfeIndex checks the page for the given title, UTF-8 charset, and a contents list linking
    ''' to anchors built from "Rezept" plus the recipe key in name order: Kuchen, Suppe, then the
    ''' tea recipe. It also checks that each recipe links its full picture and shows a thumbnail,
    ''' which carries an extra ".jpg", and it checks the rating text, the escaped name and the
    ''' stylesheet link.
    ''' </summary>
    Private Shared Sub PrüfeIndex(b As TestBuch, html As String)
        Dim suppe = ImportTests.Rezept(b, "Suppe")
        Assert.Contains("<title>Mein Kochbuch</title>", html)
        Assert.Contains("<meta charset=""utf-8"">", html)
        Assert.Contains("<ul class=""Inhaltsverzeichnis""><li><a href=""#Rezept" & ImportTests.Rezept(b, "Kuchen").Key & """>Kuchen</a></li><li><a href=""#Rezept" & suppe.Key & """>Suppe</a></li><li><a href=""#Rezept", html)
        Assert.Contains("<div class=""Rezept"" id=""Rezept" & suppe.Key & """><h2>Suppe</h2><a href=""Bilder/suppe.jpg"" target=""_blank""><img class=""RezeptBild"" src=""Bilder/klein/suppe.jpg.jpg""", html)
        Assert.Contains("Personen: 4", html)
        Assert.Contains("Bewertung: sehr gut (4/5)", html)
        Assert.Contains("Quelle: Oma", html)
        Assert.Contains("<h2>Tee &amp; Co_1 {x} 50%</h2>", html)
        Assert.Contains("<link rel=""stylesheet"" type=""text/css"" href=""style.css"" media=""screen"">", html)
    End Sub

    <Fact>
    Public Sub WebseiteInOrdnerUndZip()
        Using b = Buch()
            Dim ordner = Path.Combine(b.Ordner, "Webseite")
            ' no selection: the whole book
            Dim export As New ExportHtml(b.Data, Nothing, b.BilderOrdner, b.ThumbOrdner)
            export.ExportHTML(ordner, "Mein Kochbuch", True, True, True, -1, New Size(800, 600), False)
            ' The thumbnail-only picture has no full picture to copy, so it appears only under
            ' klein.
            Assert.Equal({"Bilder/klein/kuchen.png.jpg", "Bilder/klein/suppe.jpg.jpg", "Bilder/klein/tee.jpg.jpg", "Bilder/kuchen.png", "Bilder/suppe.jpg", "index.htm", "style.css"}, Dateien(ordner))
            PrüfeIndex(b, File.ReadAllText(Path.Combine(ordner, "index.htm"), Encoding.UTF8))
            Assert.Contains(".Zutaten", File.ReadAllText(Path.Combine(ordner, "style.css")))
            Using klein = Image.FromFile(Path.Combine(ordner, "Bilder", "klein", "suppe.jpg.jpg"))
                ' The 300x200 picture becomes 200 wide, and 200 × 200/300 = 133.3 gives a height
                ' of 133.
                Assert.Equal(New Size(200, 133), klein.Size)
            End Using

            Dim zipOrdner = Path.Combine(b.Ordner, "WebseiteZip")
            ' With the last flag True the same files go into "Kochbuch Webseite.zip" in the target
            ' folder instead.
            export.ExportHTML(zipOrdner, "Mein Kochbuch", True, True, True, -1, New Size(800, 600), True)
            Dim zip = Path.Combine(zipOrdner, "Kochbuch Webseite.zip")
            Assert.Equal({"Bilder/klein/kuchen.png.jpg", "Bilder/klein/suppe.jpg.jpg", "Bilder/klein/tee.jpg.jpg", "Bilder/kuchen.png", "Bilder/suppe.jpg", "index.htm", "style.css"}, ZipEinträge(zip))
            Using z As New ZipFile(zip)
                ' The page inside the zip is read as UTF-8 and must pass the same checks as the
                ' one on disk.
                PrüfeIndex(b, New StreamReader(z.GetInputStream(z.GetEntry("index.htm")), Encoding.UTF8).ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LatexMitAbschnittenNachNamen()
        Using b = Buch()
            Dim datei = Path.Combine(b.Ordner, "buch.tex")
            Dim export As New ExportLatex(b.Data, Nothing, b.BilderOrdner, b.ThumbOrdner)
            ' Without a title the document is titled Kochbuch; each recipe becomes a section, in
            ' name order, and ends with a single LF.
            export.Export(datei)
            Dim tex = File.ReadAllText(datei)
            Assert.StartsWith("\documentclass", tex)
            Assert.Contains("\title{Kochbuch}", tex)
            Assert.EndsWith("\end{document}" & vbLf, tex)
            ' The greedy group reaches the last closing brace on the line, so escaped braces
            ' inside a title stay in the capture.
            Dim abschnitte = Regex.Matches(tex, "\\section\{(.*)\}").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
            Assert.Equal({"Kuchen", "Suppe", "Tee \& Co\_1 \{x\} 50\%"}, abschnitte)
            ' Line breaks inside the ingredients become "\\" followed by the system's line end.
            Assert.Contains("\paragraph{Zutaten}1 l Wasser\\" & Environment.NewLine & "Salz", tex)
        End Using
    End Sub

    <Fact>
    Public Sub RtfMitEingebettetenBildern()
        Using b = Buch()
            Dim datei = Path.Combine(b.Ordner, "buch.rtf")
            Dim export As New ExportRTF(b.Data, Rezepte(b, "Suppe", "Kuchen"), b.BilderOrdner, b.ThumbOrdner)
            ' The first flag True embeds pictures, and they appear in the order of the selection,
            ' Suppe then Kuchen.
            export.Export(datei, True, New Size(100, 100), -1, True, False)
            Dim rtf = File.ReadAllText(datei)
            Assert.StartsWith("{\rtf1", rtf)
            Assert.Contains("\par\s0\fs40\ql Suppe\par\s1\fs20 Personen: 4", rtf)
            Assert.Contains("{\b Zutaten}\par 1 l Wasser\par Salz", rtf)
            Assert.Contains("\s2\qr Suppen", rtf)
            ' the JPEG as it is, the PNG as PNG, with its width in twips
            Dim blips = Regex.Matches(rtf, "\{\\pict\\(\w+)blip\\picw(\d+)\\pich(\d+)\\picwgoal\d+\\pichgoal\d+ ([0-9a-f]+)\}").Cast(Of Match)().ToList()
            Assert.Equal({"jpeg", "png"}, blips.Select(Function(m) m.Groups(1).Value))
            ' 4500 is the 300 pixel width times 15, the twips per pixel at 96 dpi, and the hex
            ' equals the original JPEG bytes, so it is embedded without re-encoding.
            Assert.Equal("4500", blips(0).Groups(2).Value)
            Assert.Equal(BitConverter.ToString(File.ReadAllBytes(b.BilderOrdner & "suppe.jpg")).Replace("-", "").ToLower(), blips(0).Groups(4).Value)

            ' With the first flag False no picture is embedded.
            export.Export(datei, False, Size.Empty, -1, False, False)
            Assert.DoesNotContain("\pict", File.ReadAllText(datei))
        End Using
    End Sub

    <Fact>
    Public Sub ExportPerMailVerschicken()
        Using b = Buch()
            ' With Outbox set, SendEmail writes the message as a file into this folder, where the
            ' test reads it back.
            SendFileTo.SendFileToEmail.Outbox = Path.Combine(b.Ordner, "Postausgang")
            Dim datei = Path.Combine(b.Ordner, "Suppe.reze")
            Dim eins As New ExportReze(b.Data, Rezepte(b, "Suppe", "Tee & Co_1 {x} 50%"), b.BilderOrdner, b.ThumbOrdner)
            ' With False only Suppe's JPEG counts; the other selected picture exists only as a
            ' thumbnail.
            Assert.Equal(New FileInfo(b.BilderOrdner & "suppe.jpg").Length, eins.GetPictureSize(False))
            ' Sending before anything has been exported throws ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() eins.SendEmail("Hallo"))
            eins.Export(datei, False, False, Size.Empty, -1, False)
            Assert.True(eins.IsEmailSizeOk())
            eins.SendEmail("Guten Appetit")

            Dim mail = File.ReadAllText(Directory.GetFiles(SendFileTo.SendFileToEmail.Outbox).Single())
            ' The subject is a base64 UTF-8 encoded word; for two recipes it names their count.
            Dim betreff = Regex.Match(mail, "Subject: =\?utf-8\?B\?(.*)\?=").Groups(1).Value
            Assert.Equal("2 Rezepte aus meinem Kochbuch", Encoding.UTF8.GetString(Convert.FromBase64String(betreff)))
            Assert.Contains("filename=""Suppe.reze""", mail)
            ' The attachment body starts after the first blank line following its filename header
            ' and runs up to the next "--" boundary; decoded, it must equal the exported file.
            Dim anhang = mail.Substring(mail.IndexOf("filename=""Suppe.reze""")).Split({vbCrLf & vbCrLf}, StringSplitOptions.None)(1)
            Assert.Equal(File.ReadAllBytes(datei), Convert.FromBase64String(anhang.Substring(0, anhang.IndexOf("--"))))

            Dim einzeln As New ExportLatex(b.Data, Rezepte(b, "Suppe"), b.BilderOrdner, b.ThumbOrdner)
            einzeln.Export(Path.Combine(b.Ordner, "Suppe.tex"))
            ' The first mail is deleted so that the single file left afterwards is the new one,
            ' whose subject names the one recipe.
            File.Delete(Directory.GetFiles(SendFileTo.SendFileToEmail.Outbox).Single())
            einzeln.SendEmail("")
            Dim zweite = File.ReadAllText(Directory.GetFiles(SendFileTo.SendFileToEmail.Outbox).Single())
            Assert.Equal("Rezept: Suppe", Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Match(zweite, "Subject: =\?utf-8\?B\?(.*)\?=").Groups(1).Value)))
        End Using
    End Sub
End Class
