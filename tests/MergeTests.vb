Imports ValdaVio.KochbuchLib

''' <summary>
''' The three-way merge of a recipe changed both here and on the server.
''' </summary>
Public Class MergeTests
    Shared Sub New()
        ' Runs once before the first test of the class, so the language file is loaded before any
        ' Merge call.
        TestBuch.SprachdateiLaden()
    End Sub

    <Fact>
    Public Sub ZeilenBeiderSeitenWerdenÜbernommen()
        ' The arguments are original, mine, server and the line separator. Mine changes b to B and
        ' the server appends d, and both changes are kept. Every output line, including the last,
        ' ends with the separator.
        Assert.Equal("a" & vbLf & "B" & vbLf & "c" & vbLf & "d" & vbLf, Merge.MergeText("a" & vbLf & "b" & vbLf & "c", "a" & vbLf & "B" & vbLf & "c", "a" & vbLf & "b" & vbLf & "c" & vbLf & "d", vbLf))
        ' a line deleted on one side and one inserted on the other
        Assert.Equal("x" & vbLf & "a" & vbLf & "c" & vbLf, Merge.MergeText("a" & vbLf & "b" & vbLf & "c", "a" & vbLf & "c", "x" & vbLf & "a" & vbLf & "b" & vbLf & "c", vbLf))
        ' the same change on both sides is taken once
        Assert.Equal("a" & vbLf & "B" & vbLf, Merge.MergeText("a" & vbLf & "b", "a" & vbLf & "B", "a" & vbLf & "B", vbLf))
    End Sub

    <Fact>
    Public Sub GleicheZeileVerschiedenGeändertIstEinKonflikt()
        ' By default a conflict throws MergeException. With the extra True argument, as below, the
        ' two versions are written inline between markers instead.
        Assert.Throws(Of MergeException)(Function() Merge.MergeText("a" & vbLf & "b", "a" & vbLf & "mein b", "a" & vbLf & "dein b", vbLf))
        ' a line deleted on one side and changed on the other
        Assert.True(Merge.IsConflict("a" & vbCrLf & "b", "a", "a" & vbCrLf & "c"))
        Assert.Equal("a" & vbLf & "{{| Meine Version:" & vbLf & "mein b" & vbLf & "|||| Server-Version:" & vbLf & "dein b" & vbLf & "|}}" & vbLf,
                     Merge.MergeText("a" & vbLf & "b", "a" & vbLf & "mein b", "a" & vbLf & "dein b", vbLf, True))
    End Sub

    <Fact>
    Public Sub TeileEinerZeileWerdenZusammengeführt()
        ' Single-line merging works on words. Mine inserts "weißer" and the server turns "Salz"
        ' into "Meersalz", and both changes land in one line.
        Assert.Equal("Meersalz und weißer Pfeffer", Merge.MergeSingleLine("Salz und Pfeffer", "Salz und weißer Pfeffer", "Meersalz und Pfeffer"))
        ' different changes of different words of the same line
        Assert.Equal("250 g Weizenmehl" & vbLf, Merge.MergeText("200 g Mehl", "250 g Mehl", "200 g Weizenmehl", vbLf))
        Assert.Throws(Of MergeException)(Function() Merge.MergeSingleLine("Salz", "Meersalz", "Steinsalz"))
        Assert.Equal("{{| Meine Version:" & vbLf & "Meersalz" & vbLf & "|||| Server-Version:" & vbLf & "Steinsalz" & vbLf & "|}}" & vbLf,
                     Merge.MergeSingleLine("Salz", "Meersalz", "Steinsalz", vbLf, True))
    End Sub

    Private Shared Function Rezept(name As String, zutaten As String, kategorien As Integer(), bilder As String()) As Rezept
        ' Zubereitung and Bewertung are fixed, so the three versions built from this differ only
        ' in what the caller passes or sets afterwards.
        Dim r As New Rezept(name) With {.Zutaten = zutaten, .Zubereitung = "Kochen.", .Bewertung = 3}
        r.Kategorien.UnionWith(kategorien)
        r.Bilder.AddRange(bilder)
        Return r
    End Function

    <Fact>
    Public Sub RezeptBehältÄnderungenBeiderSeiten()
        Dim original = Rezept("Suppe", "Wasser" & vbCrLf & "Salz", {1, 2}, {"a.jpg"})
        Dim lokal = Rezept("Suppe", "Wasser" & vbCrLf & "Meersalz", {1, 3}, {"a.jpg", "b.jpg"})
        lokal.Key = 7
        Dim server = Rezept("Gemüsesuppe", "Wasser" & vbCrLf & "Salz" & vbCrLf & "Lauch", {2, 4}, {"c.jpg", "a.jpg"})
        server.Bewertung = 5

        ' Key 7 comes from the local side. The name and Bewertung 5 come from the server, the only
        ' side that changed them. Categories merge as sets: from {1,2}, local drops 2 and adds 3,
        ' and the server drops 1 and adds 4, giving {3,4}. Pictures come out as the union, in no
        ' asserted order.
        Dim ergebnis = MergeRezept.MergeRezept(original, lokal, server)
        Assert.Equal(7, ergebnis.Key)
        Assert.Equal("Gemüsesuppe", ergebnis.Name)
        Assert.Equal("Wasser" & vbCrLf & "Meersalz" & vbCrLf & "Lauch", ergebnis.Zutaten)
        Assert.Equal(5, ergebnis.Bewertung)
        Assert.Equal({3, 4}, ergebnis.Kategorien.OrderBy(Function(k) k))
        Assert.Equal({"a.jpg", "b.jpg", "c.jpg"}, ergebnis.Bilder.OrderBy(Function(b) b))
    End Sub

    <Fact>
    Public Sub RezeptKonfliktWirdGemeldetOderMarkiert()
        Dim original = Rezept("Suppe", "Salz", {}, {})
        Dim lokal = Rezept("Suppe", "Meersalz", {}, {})
        Dim server = Rezept("Suppe", "Steinsalz", {}, {})
        Assert.Throws(Of MergeException)(Function() MergeRezept.MergeRezept(original, lokal, server))
        Dim markiert = MergeRezept.MergeRezept(original, lokal, server, True)
        ' With the recipe's CrLf separator, the marked text has no separator after "|}}", unlike
        ' the MergeText result with vbLf above.
        Assert.Equal("{{| Meine Version:" & vbCrLf & "Meersalz" & vbCrLf & "|||| Server-Version:" & vbCrLf & "Steinsalz" & vbCrLf & "|}}", markiert.Zutaten)
    End Sub
End Class
