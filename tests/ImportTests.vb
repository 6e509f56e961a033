Imports System.Text
Imports System.Text.RegularExpressions
Imports ValdaVio.KochbuchLib

''' <summary>
''' Importing files through KochbuchManager.Import, as the program imports them.
''' </summary>
Public Class ImportTests
    ''' <summary>
    ''' Writes inhalt to ordner/name and returns the full path, so a call can go straight into the
    ''' file list of Importiere. CreateDirectory does nothing when the folder already exists, so
    ''' several files of one test can share the same Import folder.
    ''' </summary>
    Public Shared Function Datei(ordner As String, name As String, inhalt As String) As String
        Directory.CreateDirectory(ordner)
        Dim pfad = Path.Combine(ordner, name)
        ' UTF8Encoding(False) writes no byte order mark, so the file begins directly with the
        ' first character of inhalt, such as "[RECIPE_TITLE]" or "<?xml".
        File.WriteAllText(pfad, inhalt, New UTF8Encoding(False))
        Return pfad
    End Function

    ''' <summary>
    ''' Passes the files to KochbuchManager.Import in the order given, always with the language
    ''' "de". The tests show what the two flags do. With kategorien True, the first test gets
    ''' "Kuchen" from the file, while the Vineta test with False gets only "Importiert". With
    ''' sonderzeichen True, "1/2 TL" becomes "½ TL", while with False "1/2 l" stays as written.
    ''' </summary>
    Public Shared Function Importiere(buch As TestBuch, kategorien As Boolean, sonderzeichen As Boolean, ParamArray dateien() As String) As ImportResult
        Return buch.Manager.Import(dateien.ToList(), kategorien, "de", sonderzeichen)
    End Function

    ''' <summary>
    ''' Single throws when no recipe or more than one recipe carries the name, so every lookup also
    ''' asserts that the name is unique in the book. The conflict test that expects two recipes
    ''' named "Apfelkuchen" therefore filters with Where instead.
    ''' </summary>
    Public Shared Function Rezept(buch As TestBuch, name As String) As Rezept
        Return buch.Data.Rezepte.Values.Single(Function(r) r.Name = name)
    End Function

    ''' <summary>
    ''' Maps each category key of the recipe to its name through FindCategoryByKey and sorts the
    ''' names. The assertions can then compare fixed arrays such as {"Importiert", "Kuchen"},
    ''' whatever order the keys are stored in.
    ''' </summary>
    Public Shared Function Kategorien(buch As TestBuch, rezept As Rezept) As String()
        Return rezept.Kategorien.Select(Function(k) buch.Data.FindCategoryByKey(k).Name).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>
    ''' The first test expects the author section to end up in Anmerkung. It expects the category
    ''' line to become a category when kategorien is on, and the ingredient lines to be joined with
    ''' CrLf.
    ''' </summary>
    Friend Const Rbk As String = "[RECIPE_TITLE]_Apfelkuchen
[RECIPE_CATEGORY]
Kuchen
[RECIPE_AUTHOR]
Oma
[BEGIN INGREDIENTS]
500 g Äpfel
1/2 TL Zimt
[END INGREDIENTS]
[BEGIN INSTRUCTIONS]
Backen.
[END INSTRUCTIONS]_"

    ''' <summary>
    ''' A plain-text recipe: its name, a line "x", the category, the comment, then one brace line
    ''' before the ingredients and a longer one before the steps. The tests expect "Hauptgerichte"
    ''' as the category and "Scharf" as the Anmerkung, and no assertion reads the "x" line.
    ''' </summary>
    Friend Const Rip As String = "Gulasch
x
Hauptgerichte
Scharf
{*****}
1 kg Rindfleisch
1/4 l Wein
{**********}
Schmoren."

    ''' <summary>
    ''' The tests expect an amount to be written as quantity and unit, then a tab, then the item. An
    ''' ingredient marked optional="yes" gets the suffix " (optional)". Steps are joined with CrLf,
    ''' yield goes to Personenzahl and preptime goes to Zubereitungszeit.
    ''' </summary>
    Friend Const RecipeML As String = "<?xml version=""1.0""?>
<recipeml version=""0.5"">
<recipe>
<head><title>Pfannkuchen</title><categories><cat>Frühstück</cat></categories><yield>4</yield><preptime type=""preparation"">10 min</preptime></head>
<ingredients><ing><amt><qty>1/2</qty><unit>l</unit></amt><item>Milch</item></ing><ing optional=""yes""><item>Zucker</item></ing></ingredients>
<directions><step>Verrühren.</step><step>Backen.</step></directions>
</recipe>
</recipeml>"

    ''' <summary>
    ''' The DOCTYPE names a DTD file that the test never creates, and the entities &amp;auml; and
    ''' &amp;oslash; are not predefined in XML. The test still expects no error and decoded text. It
    ''' also expects Wertung="7" to end up as Bewertung 5, and alkoholhaltig="ja" to become the
    ''' prefix "alkoholhaltig; " before the Geschmack text in Anmerkung.
    ''' </summary>
    Friend Const Vineta As String = "<?xml version=""1.0"" encoding=""UTF-8""?>
<!DOCTYPE Rezepte SYSTEM ""vineta.dtd"">
<Rezepte>
<Rezept Wertung=""7"" alkoholhaltig=""ja"">
  <Name>K&auml;sesp&auml;tzle</Name>
  <Rubrik>Hauptgerichte</Rubrik>
  <Geschmack>würzig wie Sm&oslash;rrebr&oslash;d</Geschmack>
  <Zutaten>
    <Zutat>500 g Mehl</Zutat>
    <Zutat>1/2 l Wasser</Zutat>
  </Zutaten>
  <Anleitung>
    <A>Teig schlagen.</A>
    <A>Schaben.</A>
  </Anleitung>
</Rezept>
</Rezepte>"

    <Fact>
    Public Sub RbkRipUndRecipeMLMitKategorienUndSonderzeichen()
        Using buch = New TestBuch().Öffnen()
            Dim ordner = Path.Combine(buch.Ordner, "Import")
            ' a recipe without ingredients, author and category before the cake
            Dim brot = "[RECIPE_TITLE]_Brot" & vbCrLf & "[BEGIN INSTRUCTIONS]" & vbCrLf & "Backen." & vbCrLf & "[END INSTRUCTIONS]_" & vbCrLf
            ' brot ends with vbCrLf, so the Rbk recipe starts on a line of its own and a.rbk holds
            ' two recipes. That is why RezepteCount is 4 for three files: Brot, Apfelkuchen,
            ' Gulasch and Pfannkuchen.
            Dim ergebnis = Importiere(buch, True, True, Datei(ordner, "a.rbk", brot & Rbk), Datei(ordner, "b.rip", Rip), Datei(ordner, "c.xml", RecipeML))
            Assert.Equal(4, ergebnis.RezepteCount)
            ' DateiNamen holds bare file names without folders, in the order the files were
            ' passed.
            Assert.Equal({"a.rbk", "b.rip", "c.xml"}, ergebnis.DateiNamen)

            Dim kuchen = Rezept(buch, "Apfelkuchen")
            Assert.Equal("500 g Äpfel" & vbCrLf & "½ TL Zimt", kuchen.Zutaten)
            Assert.Equal("Backen.", kuchen.Zubereitung)
            Assert.Equal("Oma", kuchen.Anmerkung)
            ' Every imported recipe gets "Importiert" in addition to the categories from its file,
            ' so Brot, whose file section has no category, has only that one.
            Assert.Equal({"Importiert", "Kuchen"}, Kategorien(buch, kuchen))
            Dim brotRezept = Rezept(buch, "Brot")
            ' Sections missing from the file must come out as empty strings, not Nothing. The
            ' tuple compares all three fields in one assertion.
            Assert.Equal(("", "Backen.", ""), (brotRezept.Zutaten, brotRezept.Zubereitung, brotRezept.Anmerkung))
            Assert.Equal({"Importiert"}, Kategorien(buch, brotRezept))

            Dim gulasch = Rezept(buch, "Gulasch")
            Assert.Equal("1 kg Rindfleisch" & vbCrLf & "¼ l Wein", gulasch.Zutaten)
            Assert.Equal("Scharf", gulasch.Anmerkung)
            Assert.Equal({"Hauptgerichte", "Importiert"}, Kategorien(buch, gulasch))

            Dim pfannkuchen = Rezept(buch, "Pfannkuchen")
            ' The optional ingredient has no amt element, so its line starts directly with the tab
            ' that would follow the amount.
            Assert.Equal("½ l" & vbTab & "Milch" & vbCrLf & vbTab & "Zucker (optional)", pfannkuchen.Zutaten)
            Assert.Equal("Verrühren." & vbCrLf & "Backen.", pfannkuchen.Zubereitung)
            Assert.Equal("4", pfannkuchen.Personenzahl)
            Assert.Equal("10 min", pfannkuchen.Zubereitungszeit)
            Assert.Equal({"Frühstück", "Importiert"}, Kategorien(buch, pfannkuchen))
        End Using
    End Sub

    <Fact>
    Public Sub VinetaMitDtdUndEntitätenOhneKategorien()
        ' formatted, then written without whitespace between the elements
        For Each inhalt In {Vineta, Regex.Replace(Vineta, ">\s+<", "><")}
            Using buch = New TestBuch().Öffnen()
                Dim ergebnis = Importiere(buch, False, False, Datei(Path.Combine(buch.Ordner, "Import"), "vineta.xml", inhalt))
                ' IsNullOrEmpty treats both Nothing and "" as "no error".
                Assert.True(String.IsNullOrEmpty(ergebnis.Fehler))
                Dim spätzle = Rezept(buch, "Käsespätzle")
                Assert.Equal("500 g Mehl" & vbCrLf & "1/2 l Wasser", spätzle.Zutaten)
                Assert.Equal("Teig schlagen." & vbCrLf & "Schaben.", spätzle.Zubereitung)
                Assert.Equal("alkoholhaltig; würzig wie Smørrebrød", spätzle.Anmerkung)
                Assert.Equal(5, spätzle.Bewertung)
                Assert.Equal({"Importiert"}, Kategorien(buch, spätzle))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DieAnsichtWähltRezepteAus()
        Using buch = New TestBuch().Öffnen()
            ' Removing the default categories leaves only what the import brings, so the
            ' DoesNotContain check below can only fail because of the import itself.
            buch.Manager.RemoveDefaultCategories()
            Dim ordner = Path.Combine(buch.Ordner, "Import")
            ' The test view answers the import's selection with this list of names, so only
            ' Gulasch of the two files is taken. RezeptNamen then reads back as that single name.
            buch.View.AuswahlNamen = {"Gulasch"}
            Dim ergebnis = Importiere(buch, True, False, Datei(ordner, "a.rbk", Rbk), Datei(ordner, "b.rip", Rip))
            Assert.Equal("Gulasch", ergebnis.RezeptNamen)
            Assert.Equal({"Gulasch"}, buch.Data.Rezepte.Values.Select(Function(r) r.Name))
            ' Categories only the left-out recipe used are not taken.
            Assert.DoesNotContain("Kuchen", buch.Data.Kategorien.Select(Function(k) k.Name))
        End Using
    End Sub

    <Theory>
    <InlineData(IView.ImportConflictOptions.Overwrite, "Backen.", 1)>
    <InlineData(IView.ImportConflictOptions.AsNew, "Backen.|Roh essen.", 2)>
    <InlineData(IView.ImportConflictOptions.Ignore, "Roh essen.", 1)>
    Public Sub NamenskonfliktWirdNachDerAntwortGelöst(antwort As IView.ImportConflictOptions, zubereitungen As String, anzahl As Integer)
        Using buch = New TestBuch().Öffnen()
            ' The existing recipe gets the category "Lieblinge" and, on the next line, steps that
            ' differ from the file's "Backen.".
            Dim vorhanden = buch.NeuesRezept("Apfelkuchen", "Lieblinge")
            vorhanden.Zubereitung = "Roh essen."
            buch.View.KonfliktAntwort = antwort
            Importiere(buch, False, False, Datei(Path.Combine(buch.Ordner, "Import"), "a.rbk", Rbk))
            Assert.Equal(1, buch.View.KonfliktFragen)
            Dim kuchen = buch.Data.Rezepte.Values.Where(Function(r) r.Name = "Apfelkuchen").ToList()
            Assert.Equal(anzahl, kuchen.Count)
            ' Both sides are split on "|" and sorted, so the check does not depend on the order of
            ' Rezepte.Values.
            Assert.Equal(zubereitungen.Split("|"c).OrderBy(Function(z) z), kuchen.Select(Function(r) r.Zubereitung).OrderBy(Function(z) z))
            If antwort = IView.ImportConflictOptions.Overwrite Then
                ' The overwritten recipe keeps its key and its categories.
                Assert.Equal(vorhanden.Key, kuchen.Single().Key)
                ' Even with kategorien False, the overwritten recipe gains "Importiert" beside its
                ' own "Lieblinge".
                Assert.Equal({"Importiert", "Lieblinge"}, Kategorien(buch, kuchen.Single()))
            End If
        End Using
    End Sub

    <Fact>
    Public Sub AntwortFürAlleWirdNurEinmalErfragt()
        Using buch = New TestBuch().Öffnen()
            ' Both existing recipes carry steps that differ from the files' steps, so each of the
            ' two imported recipes meets a name conflict.
            buch.NeuesRezept("Apfelkuchen").Zubereitung = "anders"
            buch.NeuesRezept("Gulasch").Zubereitung = "anders"
            buch.View.KonfliktAntwort = IView.ImportConflictOptions.Ignore
            buch.View.KonfliktFürAlle = True
            Dim ordner = Path.Combine(buch.Ordner, "Import")
            Dim ergebnis = Importiere(buch, False, False, Datei(ordner, "a.rbk", Rbk), Datei(ordner, "b.rip", Rip))
            ' With KonfliktFürAlle set, the first answer is reused for the second conflict, so the
            ' view is asked once for two conflicts. Ignore then takes nothing: 0 recipes imported
            ' out of the 2 found in the files.
            Assert.Equal(1, buch.View.KonfliktFragen)
            Assert.Equal(0, ergebnis.RezepteCount)
            Assert.Equal(2, ergebnis.RezepteCountGesamt)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a source book. Suppe is in "Suppen", has one picture and is referenced from the menu
    ''' point "Vorspeise" of the menu "Mittag". Kuchen is in both "Gebäck" and "Suppen". The book is
    ''' returned open, and the callers dispose of it through Using.
    ''' </summary>
    Private Shared Function Quellbuch() As TestBuch
        Dim quelle = New TestBuch().Öffnen()
        quelle.Manager.RemoveDefaultCategories()
        Dim suppe = quelle.NeuesRezept("Suppe", "Suppen")
        suppe.Zutaten = "Wasser"
        Dim bilder As New List(Of String)
        ' AddPicture takes the generated 30×20 picture from the Fotos folder and appends its
        ' stored name to bilder. That list is then added to the soup. PrüfeRezeImport expects the
        ' name "suppe.jpg" to survive export and import.
        quelle.Manager.AddPicture(BilderTests.Bild(Path.Combine(quelle.Ordner, "Fotos", "suppe.jpg"), 30, 20), bilder)
        suppe.Bilder.AddRange(bilder)
        ' The cake gets a second category by key, so the import must carry over recipes that have
        ' several categories.
        quelle.NeuesRezept("Kuchen", "Gebäck").Kategorien.Add(quelle.KategorieKey("Suppen"))
        Dim menü As New Menü("Mittag", "")
        menü.AddRezeptToMenüPunkt(New MenüRezept(suppe.Name, suppe.Key), "Vorspeise")
        quelle.Data.Menüs.Add(menü)
        Return quelle
    End Function

    ''' <summary>
    ''' Shared checks for both .reze imports. The menu point must reference the soup's key in the
    ''' target book, so menu entries are expected to be mapped to the keys the import assigns.
    ''' BilderOrdner is joined with &amp;, so it must end with a path separator.
    ''' </summary>
    Private Shared Sub PrüfeRezeImport(ziel As TestBuch)
        Dim suppe = Rezept(ziel, "Suppe")
        Assert.Equal("Wasser", suppe.Zutaten)
        Assert.Equal({"Suppen"}, Kategorien(ziel, suppe))
        Assert.Equal({"Gebäck", "Suppen"}, Kategorien(ziel, Rezept(ziel, "Kuchen")))
        Assert.Equal({"suppe.jpg"}, suppe.Bilder)
        Assert.True(File.Exists(ziel.BilderOrdner & "suppe.jpg"))
        Dim menü = ziel.Data.Menüs.Single()
        Assert.Equal(suppe.Key, menü.FindMenüPunktByName("Vorspeise").Rezepte.Single().Key)
    End Sub

    <Fact>
    Public Sub RezeDateiMitMenüsUndBildern()
        Using quelle = Quellbuch(), ziel = New TestBuch().Öffnen()
            ziel.Manager.RemoveDefaultCategories()
            ' a recipe of the target takes the first key, so the imported keys differ
            ziel.NeuesRezept("Vorhanden")
            Dim datei = Path.Combine(quelle.Ordner, "Export", "Mein Buch.reze")
            Directory.CreateDirectory(Path.GetDirectoryName(datei))
            ' Nothing as the recipe selection exports every recipe of the source book, which gives
            ' the two recipes counted below. The last argument is the only difference from the zip
            ' export in the next test, where it is True.
            Dim export As New ExportReze(quelle.Data, Nothing, quelle.BilderOrdner, quelle.ThumbOrdner)
            export.Export(datei, True, True, Drawing.Size.Empty, -1, False)

            Dim ergebnis = Importiere(ziel, False, False, datei)
            Assert.Equal(2, ergebnis.RezepteCount)
            Assert.Equal(1, ergebnis.MenüsCount)
            Assert.Equal(1, ergebnis.BilderCount)
            PrüfeRezeImport(ziel)
        End Using
    End Sub

    <Fact>
    Public Sub RezeZipUndEineBeschädigteDateiInEinemImport()
        Using quelle = Quellbuch(), ziel = New TestBuch().Öffnen()
            ziel.Manager.RemoveDefaultCategories()
            Dim zip = Path.Combine(quelle.Ordner, "Export", "Buch.zip")
            Directory.CreateDirectory(Path.GetDirectoryName(zip))
            Dim export As New ExportReze(quelle.Data, Nothing, quelle.BilderOrdner, quelle.ThumbOrdner)
            export.Export(zip, True, True, Drawing.Size.Empty, -1, True)
            ' An XML text with unclosed elements, which the import is expected to reject.
            Dim kaputt = Datei(Path.Combine(quelle.Ordner, "Export"), "kaputt.rez", "<Speicherungen><Version>5</Version><Kategorien>")

            ' The broken file comes first, yet the zip after it is still imported. Fehler begins
            ' with the broken file's name and ": ", and DateiNamen names the .reze inside the zip
            ' rather than the zip itself.
            Dim ergebnis = Importiere(ziel, False, False, kaputt, zip)
            Assert.StartsWith("kaputt.rez: ", ergebnis.Fehler)
            Assert.Contains("Buch.reze", ergebnis.DateiNamen)
            PrüfeRezeImport(ziel)
        End Using
    End Sub

    <Theory>
    <InlineData("Ordner/X.reze", "Ordner/X.mnu")>
    <InlineData("X.reze", "Menü.mnu")>
    Public Sub MenüsNebenDerRezeDateiInEinerZip(rezeEintrag As String, menüEintrag As String)
        Using quelle = Quellbuch(), ziel = New TestBuch().Öffnen()
            Dim datei = Path.Combine(quelle.Ordner, "Export", "X.reze")
            Directory.CreateDirectory(Path.GetDirectoryName(datei))
            ' The test relies on this export having written X.mnu next to X.reze, because
            ' ChangeExtension below adds exactly that file to the zip.
            Call New ExportReze(quelle.Data, Nothing, quelle.BilderOrdner, quelle.ThumbOrdner).Export(datei, True, False, Drawing.Size.Empty, -1, False)
            Dim zip = Path.Combine(quelle.Ordner, "X.zip")
            ' With SharpZipLib, the entries are only written into the archive when CommitUpdate
            ' runs. The second argument of Add sets the entry's path inside the zip.
            Using z = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(zip)
                z.BeginUpdate()
                z.Add(datei, rezeEintrag)
                z.Add(Path.ChangeExtension(datei, ".mnu"), menüEintrag)
                z.CommitUpdate()
            End Using

            Assert.Equal(1, Importiere(ziel, False, False, zip).MenüsCount)
            Assert.Equal(Rezept(ziel, "Suppe").Key, ziel.Data.Menüs.Single().FindMenüPunktByName("Vorspeise").Rezepte.Single().Key)
        End Using
    End Sub

    <Fact>
    Public Sub MenüeintragOhneRezeptInDerRezeDateiWirdGelöscht()
        Using quelle = New TestBuch().Öffnen(), ziel = New TestBuch().Öffnen()
            Dim a = quelle.NeuesRezept("A"), b = quelle.NeuesRezept("B"), c = quelle.NeuesRezept("C")
            Dim menü As New Menü("Woche", "")
            menü.AddRezeptToMenüPunkt(New MenüRezept(a.Name, a.Key), "Montag")
            menü.AddRezeptToMenüPunkt(New MenüRezept(b.Name, b.Key), "Montag")
            quelle.Data.Menüs.Add(menü)
            Dim datei = Path.Combine(quelle.Ordner, "Export", "AC.reze")
            Directory.CreateDirectory(Path.GetDirectoryName(datei))
            ' Only A and C are exported, while the menu point "Montag" references A and B.
            Call New ExportReze(quelle.Data, {a, c}, quelle.BilderOrdner, quelle.ThumbOrdner).Export(datei, True, False, Drawing.Size.Empty, -1, False)

            Importiere(ziel, False, False, datei)
            Dim einträge = ziel.Data.Menüs.Single().FindMenüPunktByName("Montag").Rezepte
            ' The entries keep their order. A's entry points to A's new key in the target. B's
            ' entry stays with key -1 under its name, because B was not in the file.
            Assert.Equal({Rezept(ziel, "A").Key, -1}, einträge.Select(Function(r) r.Key))
            Assert.Equal({"A", "B"}, einträge.Select(Function(r) r.Name))
        End Using
    End Sub
End Class
