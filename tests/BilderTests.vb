Imports System.Drawing
Imports System.Drawing.Imaging
Imports ValdaVio.KochbuchLib

Public Class BilderTests
    ''' <summary>Writes a picture of one colour.</summary>
    Public Shared Function Bild(datei As String, breite As Integer, höhe As Integer, Optional farbe As Color = Nothing, Optional format As ImageFormat = Nothing) As String
        Directory.CreateDirectory(Path.GetDirectoryName(datei))
        Using b As New Bitmap(breite, höhe)
            Using g = Graphics.FromImage(b)
                ' An omitted colour arrives as Color.Empty, which is why IsEmpty picks the
                ' default.
                g.Clear(If(farbe.IsEmpty, Color.Red, farbe))
            End Using
            b.Save(datei, If(format, ImageFormat.Jpeg))
        End Using
        Return datei
    End Function

    <Fact>
    Public Sub AddPictureKopiertUndErkenntGleicheDateien()
        Using buch = New TestBuch().Öffnen()
            Dim quelle = Path.Combine(buch.Ordner, "Quelle")
            Dim bilder As New List(Of String)
            ' AddPicture returns 0 on success and records the stored file name in the list;
            ' BilderOrdner ends with a separator, so plain concatenation builds the path.
            Assert.Equal(0, buch.Manager.AddPicture(Bild(Path.Combine(quelle, "torte.jpg"), 40, 30), bilder))
            Assert.True(File.Exists(buch.BilderOrdner & "torte.jpg"))

            ' The same picture from another folder is found by its hash and not copied again.
            File.Copy(Path.Combine(quelle, "torte.jpg"), Path.Combine(buch.Ordner, "torte.jpg"))
            Assert.Equal(0, buch.Manager.AddPicture(Path.Combine(buch.Ordner, "torte.jpg"), bilder))
            ' A different picture of the same name gets a new name.
            Assert.Equal(0, buch.Manager.AddPicture(Bild(Path.Combine(quelle, "neu", "torte.jpg"), 40, 30, Color.Blue), bilder, 0))
            ' The list ends with only two names, so the duplicate added nothing, and the order
            ' shows that the third argument 0 put the renamed picture first.
            Assert.Equal({"torte (2).jpg", "torte.jpg"}, bilder)
            ' The picture folder holds exactly these two files, so no byte-identical copy was
            ' stored.
            Assert.Equal({"torte (2).jpg", "torte.jpg"}, Directory.GetFiles(buch.BilderOrdner).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            ' Files that are no pictures are refused.
            File.WriteAllText(Path.Combine(quelle, "notiz.txt"), "x")
            ' A file that is not a picture gives -1.
            Assert.Equal(-1, buch.Manager.AddPicture(Path.Combine(quelle, "notiz.txt"), bilder))
        End Using
    End Sub

    <Fact>
    Public Sub BmpWirdAlsJpegGespeichert()
        Using buch = New TestBuch().Öffnen()
            Dim bilder As New List(Of String)
            ' A BMP is stored under the same base name with a .jpg extension; the check reads the
            ' stored file back and compares its real format and its 50 by 20 size.
            buch.Manager.AddPicture(Bild(Path.Combine(buch.Ordner, "Quelle", "scan.bmp"), 50, 20, format:=ImageFormat.Bmp), bilder)
            Assert.Equal({"scan.jpg"}, bilder)
            Using gelesen = Image.FromFile(buch.BilderOrdner & "scan.jpg")
                Assert.Equal(ImageFormat.Jpeg.Guid, gelesen.RawFormat.Guid)
                Assert.Equal(New Size(50, 20), gelesen.Size)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BildpfadFälltAufVorschauZurück()
        Using buch = New TestBuch().Öffnen()
            Bild(buch.ThumbOrdner & "klein.jpg", 10, 10)
            Bild(buch.BilderOrdner & "groß.jpg", 10, 10)
            ' klein.jpg exists only in the thumbnail folder and is still found when the second
            ' argument is True; groß.jpg lies in the picture folder and is found with False; a
            ' name in neither folder gives Nothing.
            Assert.Equal(Path.Combine(buch.ThumbOrdner, "klein.jpg"), buch.Manager.GetPicturePath("klein.jpg", True))
            Assert.Equal(Path.Combine(buch.BilderOrdner, "groß.jpg"), buch.Manager.GetPicturePath("groß.jpg", False))
            Assert.Null(buch.Manager.GetPicturePath("fehlt.jpg", True))

            Dim a = buch.NeuesRezept("A"), b = buch.NeuesRezept("B")
            a.Bilder.Add("klein.jpg")
            b.Bilder.AddRange({"groß.jpg", "klein.jpg"})
            ' A picture used by two recipes reports both; the names are sorted because the order
            ' of the result is not fixed.
            Assert.Equal({"A", "B"}, buch.Manager.GetRecipesWithPicture("klein.jpg").Select(Function(r) r.Name).OrderBy(Function(n) n))
            Assert.Equal({"B"}, buch.Manager.GetRecipesWithPicture("groß.jpg").Select(Function(r) r.Name))
        End Using
    End Sub

    <Fact>
    Public Sub UngenutzteBilderWerdenGemeldet()
        Dim ordner As String
        Using buch = New TestBuch().Öffnen()
            ordner = buch.Ordner
            buch.NeuesRezept("A").Bilder.Add("a.jpg")
            buch.NeuesRezept("B").Bilder.AddRange({"b.jpg", "a.jpg"})
            ' The book is saved while it refers only to a.jpg and b.jpg; the files written
            ' afterwards give the picture folder two pictures no recipe uses, plus a text file.
            buch.Speichern()
            For Each name In {"a.jpg", "b.jpg", "c.jpg"}
                Bild(buch.BilderOrdner & name, 20, 20)
            Next
            Bild(buch.BilderOrdner & "d.png", 30, 30, format:=ImageFormat.Png)
            File.WriteAllText(buch.BilderOrdner & "liesmich.txt", "kein Bild")
        End Using

        Using buch = New TestBuch(ordner)
            Dim ungenutzt As ISet(Of String) = Nothing, größe As Long
            ' The handler is attached before the book is opened, because opening is what starts
            ' the search; it reports the names of the unused pictures and their total size in
            ' bytes.
            TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.UnusedPicturesFound, Sub(bilder, summe)
                                                                                          ungenutzt = bilder
                                                                                          größe = summe
                                                                                          fertig()
                                                                                      End Sub,
                              Sub() buch.Öffnen())
            ' The text file is not reported, only the two unused pictures.
            Assert.Equal({"c.jpg", "d.png"}, ungenutzt.OrderBy(Function(n) n))
            Assert.Equal(New FileInfo(buch.BilderOrdner & "c.jpg").Length + New FileInfo(buch.BilderOrdner & "d.png").Length, größe)
        End Using
    End Sub

    <Fact>
    Public Sub GrößenPassenSichEinOhneZuVergrößern()
        ' wide and tall pictures keep their aspect ratio
        Assert.Equal(New Size(816, 408), ThumbnailImageCreator.FitSizeInSize(New Size(1600, 800), New Size(816, 528)))
        Assert.Equal(New Size(264, 528), ThumbnailImageCreator.FitSizeInSize(New Size(500, 1000), New Size(816, 528)))
        Assert.Equal(New Size(100, 50), ThumbnailImageCreator.FitSizeInSize(New Size(100, 50), New Size(816, 528)))

        ' With a 4:1 side ratio, w·h = 4h² ≤ 65536 gives h = 128 and w = 512, exactly 65536
        ' pixels; 300x1200 gives 128x512 the same way; 200x300 = 60000 pixels is kept.
        Dim breit = ThumbnailImageCreator.FitSizeInPixels(New Size(4000, 1000), 65536)
        Assert.True(ThumbnailImageCreator.GetNumberOfPixels(breit) <= 65536)
        Assert.Equal(New Size(512, 128), breit)
        Dim hoch = ThumbnailImageCreator.FitSizeInPixels(New Size(300, 1200), 65536)
        Assert.Equal(New Size(128, 512), hoch)
        Assert.Equal(New Size(200, 300), ThumbnailImageCreator.FitSizeInPixels(New Size(200, 300), 65536))
    End Sub

    <Fact>
    Public Sub CompressResizeImageSchreibtKleinereJpegs()
        Dim ordner = TestBuch.NeuerOrdner()
        Dim png = Bild(Path.Combine(ordner, "breit.png"), 400, 100, format:=ImageFormat.Png)
        ' The 400x100 PNG fitted into 200x200 scales by 0.5 to 200x50; the stream comes back at
        ' position 0, ready to read, and holds a JPEG.
        Using jpeg = ThumbnailImageCreator.CompressResizeImage(png, New Size(200, 200), 70)
            Assert.Equal(0, jpeg.Position)
            Using b As New Bitmap(jpeg)
                Assert.Equal(New Size(200, 50), b.Size)
                Assert.Equal(ImageFormat.Jpeg.Guid, b.RawFormat.Guid)
            End Using
        End Using
        Dim ziel = Path.Combine(ordner, "ziel.jpg")
        ' The overload that writes to a file, given Size.Empty, keeps the original 400x100.
        ThumbnailImageCreator.CompressResizeImage(png, ziel, Size.Empty, 90, True)
        Using b = Image.FromFile(ziel)
            Assert.Equal(New Size(400, 100), b.Size)
        End Using
    End Sub
End Class
