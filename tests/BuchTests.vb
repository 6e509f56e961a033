Imports System.IO.Compression
Imports System.Text
Imports ValdaVio.KochbuchLib

Public Class BuchTests
    <Fact>
    Public Sub NeuesBuchBekommtStandardKategorien()
        ' A new book starts with these five categories in this order, and removing the defaults
        ' empties the list while the book holds no recipes.
        Using buch = New TestBuch().Öffnen()
            Assert.Equal({"Vorspeisen", "Hauptgerichte", "Nachspeisen", "Kuchen", "Drinks"}, buch.Data.Kategorien.Select(Function(k) k.Name))
            buch.Manager.RemoveDefaultCategories()
            Assert.Empty(buch.Data.Kategorien)
        End Using
    End Sub

    <Fact>
    Public Sub StandardKategorienBleibenSobaldEsRezepteGibt()
        Using buch = New TestBuch().Öffnen()
            buch.NeuesRezept("Suppe")
            buch.Manager.RemoveDefaultCategories()
            ' Once a recipe exists the removal leaves all five categories in place.
            Assert.Equal(5, buch.Data.Kategorien.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RezepteKategorienUndMenüsÜberstehenSpeichernUndÖffnen()
        Dim ordner As String
        Using buch = New TestBuch().Öffnen()
            ordner = buch.Ordner
            ' Suppe gets a new category Eintöpfe here and the default Hauptgerichte by key, so
            ' after reopening it must belong to both.
            Dim suppe = buch.NeuesRezept("Suppe", "Eintöpfe")
            suppe.Zutaten = "1 l Wasser" & vbCrLf & "Salz"
            suppe.Zubereitung = "Kochen."
            suppe.Bewertung = 4
            suppe.Personenzahl = "4-6"
            suppe.Kategorien.Add(buch.KategorieKey("Hauptgerichte"))
            Dim menü As New Menü("Sonntag", "Familie")
            ' A menu entry holds the recipe's name and key; after reopening, the key still has to
            ' lead to the same recipe.
            menü.AddRezeptToMenüPunkt(New MenüRezept(suppe.Name, suppe.Key), "Vorspeise")
            buch.Data.Menüs.Add(menü)
            ' The menu was added straight to Data, so the book is marked as changed by hand, and
            ' IsSaved reports it until the book is saved.
            buch.Data.Gespeichert = False
            Assert.False(buch.Manager.IsSaved())

            buch.Speichern()
            Assert.True(buch.Manager.IsSaved())
        End Using

        Using buch = New TestBuch(ordner).Öffnen()
            Dim suppe = buch.Data.Rezepte.Values.Single()
            Assert.Equal("1 l Wasser" & vbCrLf & "Salz", suppe.Zutaten)
            Assert.Equal("Kochen.", suppe.Zubereitung)
            Assert.Equal(4, suppe.Bewertung)
            Assert.Equal("4-6", suppe.Personenzahl)
            ' Categories are stored on the recipe as keys, so each is looked up to compare names,
            ' sorted because the stored order is not tested.
            Assert.Equal({"Eintöpfe", "Hauptgerichte"}, suppe.Kategorien.Select(Function(k) buch.Data.FindCategoryByKey(k).Name).OrderBy(Function(n) n))
            Dim menü = buch.Data.Menüs.Single()
            Assert.Equal("Familie", menü.Beschreibung)
            Assert.Equal(suppe.Key, menü.FindMenüPunktByName("Vorspeise").Rezepte.Single().Key)
            ' A freshly opened book counts as saved.
            Assert.True(buch.Manager.IsSaved())
        End Using
    End Sub

    <Fact>
    Public Sub BeschädigtesBuchWirdGesichertUndSeinLesbarerTeilBehalten()
        Dim ordner As String
        Using buch = New TestBuch().Öffnen()
            ordner = buch.Ordner
            buch.NeuesRezept("Erstes", "A")
            buch.NeuesRezept("Zweites", "A")
            buch.Speichern()
        End Using
        ' The plain XML, cut off inside the second recipe
        Dim xml As String
        ' Rezepte.rez is stored gzip-compressed, so it is unpacked to get the XML text.
        Using gzip As New GZipStream(File.OpenRead(Path.Combine(ordner, "Rezepte.rez")), CompressionMode.Decompress)
            xml = New StreamReader(gzip, Encoding.UTF8).ReadToEnd()
        End Using
        ' This is the first "<Rezept" after the first closing tag, that is the start of the second
        ' recipe; keeping 20 more characters cuts the file off inside it, and the text is written
        ' back uncompressed.
        Dim zweites = xml.IndexOf("<Rezept", xml.IndexOf("</Rezept>"))
        File.WriteAllText(Path.Combine(ordner, "Rezepte.rez"), xml.Substring(0, zweites + 20))

        ' Opening keeps the recipe that could still be read, records exactly one error, and copies
        ' both book files into Backup under today's date with "_Fehlerhaft" in their names.
        Using buch = New TestBuch(ordner).Öffnen()
            Assert.Equal({"Erstes"}, buch.Data.Rezepte.Values.Select(Function(r) r.Name))
            Assert.Single(buch.View.Fehler)
            Dim backup = Directory.GetFiles(Path.Combine(ordner, "Backup")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
            Assert.Equal({Date.Now.ToString("yyyy.MM.dd") & "_Fehlerhaft_Menüs.mnu", Date.Now.ToString("yyyy.MM.dd") & "_Fehlerhaft_Rezepte.rez"}, backup)
        End Using
    End Sub

    <Fact>
    Public Sub ÄltereBuchdateiMitLeererUndDoppelterKategorie()
        ' The book file is written by hand before opening, so the loader reads this old format
        ' instead of creating a new book.
        Using buch = New TestBuch()
            ' Version 4, a category without recipes written as an empty element, and a second
            ' category of the same name, which gets a free one.
            File.WriteAllText(buch.Datei, "<Speicherungen><Version>4</Version><Kategorien>" &
                              "<Kategorie Name=""Suppen-"" Beschreibung="""" Key=""1"" />" &
                              "<Kategorie Name=""Suppen-"" Beschreibung="""" Key=""2""><Rezept Key=""1"" Name=""Suppe"" Bild="""" Quelle="""" Anmerkung="""" Kategorien="""">" &
                              "<Zutaten>Wasser</Zutaten><Zubereitung>Kochen.</Zubereitung></Rezept></Kategorie></Kategorien></Speicherungen>")
            buch.Öffnen()
            Assert.Empty(buch.View.Fehler)
            ' The second category of the same name gets "-2" appended, so "Suppen-" becomes
            ' "Suppen--2", and the recipe stored inside it follows that category; the empty
            ' element stays a category with no recipes and causes no error.
            Assert.Equal({"Suppen-", "Suppen--2"}, buch.Data.Kategorien.Select(Function(k) k.Name))
            Assert.Equal({"Suppen--2"}, ImportTests.Kategorien(buch, ImportTests.Rezept(buch, "Suppe")))
        End Using
    End Sub

    <Fact>
    Public Sub BackupErstellenKopiertBuchUndMenüs()
        Using buch = New TestBuch().Öffnen()
            buch.Speichern()
            Dim backupOrdner = Path.Combine(buch.Ordner, "Sicherung") & Path.DirectorySeparatorChar
            ' BackupErstellen copies the book and the menu file into the given folder, which ends
            ' with a separator; each copy is named as date, then the given suffix, then
            ' "_Rezepte.rez" or "_Menüs.mnu", and the book copy is byte-for-byte the same.
            KochbuchManager.BackupErstellen("_Test", backupOrdner, buch.Datei, buch.MenüDatei)
            Dim tag = Date.Now.ToString("yyyy.MM.dd")
            Assert.Equal(File.ReadAllBytes(buch.Datei), File.ReadAllBytes(backupOrdner & tag & "_Test_Rezepte.rez"))
            Assert.True(File.Exists(backupOrdner & tag & "_Test_Menüs.mnu"))
        End Using
    End Sub

    <Fact>
    Public Sub SchreibgeschütztesBuchLädtNeuWennEsGeändertWird()
        Using schreiber = New TestBuch().Öffnen()
            schreiber.Speichern()
            ' A second TestBuch on the same folder, opened with True, is read-only while the first
            ' stays writable; the reader starts with no recipes.
            Using leser = New TestBuch(schreiber.Ordner).Öffnen(True)
                Assert.True(leser.Manager.FilesReadOnly)
                Assert.False(schreiber.Manager.FilesReadOnly)
                Assert.Empty(leser.Data.Rezepte)

                schreiber.NeuesRezept("Neu")
                ' The Reloaded handler is attached before the writer saves, since saving is what
                ' makes the reader load the book again; afterwards the reader holds the new
                ' recipe.
                TestBuch.WarteAuf(Sub(fertig) AddHandler leser.Manager.Reloaded, Sub() fertig(), Sub() schreiber.Speichern())
                Assert.Equal("Neu", leser.Data.Rezepte.Values.Single().Name)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchreibgeschütztOhneMenüdateiMeldetDenFehler()
        Using buch = New TestBuch()
            ' An empty book file with no menu file beside it cannot be loaded read-only: LoadFiles
            ' throws OpenFileException, the manager still counts as read-only, and Data stays
            ' Nothing.
            File.WriteAllText(buch.Datei, "")
            Assert.Throws(Of OpenFileException)(Sub() buch.Manager.LoadFiles(True))
            Assert.True(buch.Manager.FilesReadOnly)
            Assert.Null(buch.Data)
        End Using
    End Sub

    <Fact>
    Public Sub RezepteKisteFolgtDemBuch()
        Using buch = New TestBuch().Öffnen()
            Dim a = buch.NeuesRezept("A").Key, b = buch.NeuesRezept("B").Key, c = buch.NeuesRezept("C").Key
            Dim kiste = buch.Manager.recipeBox
            ' AddToRecipeBox returns how many keys were new: a and b give 2, then b is already
            ' there, so b and c give 1.
            Assert.Equal(2, kiste.AddToRecipeBox({a, b}))
            Assert.Equal(1, kiste.AddToRecipeBox({b, c}))
            kiste.ReplaceRecipeBoxContent({c})
            Assert.Equal({"C"}, kiste.GetRecipeBoxRecipes().Select(Function(r) r.Name))
            kiste.AddToRecipeBox({a})
            ' Removing recipe c through a command also takes its key out of the box, leaving only
            ' a; the box itself is compared as a sequence of keys.
            buch.Manager.ExecuteCommand(New RemoveRecipes({c}, Nothing))
            Assert.Equal({a}, kiste)
            kiste.ClearRecipeBox()
            Assert.Empty(kiste.GetRecipeBoxRecipes())
        End Using
    End Sub

    <Fact>
    Public Sub MenüsFolgenDenRezepten()
        Using buch = New TestBuch().Öffnen()
            Dim a = buch.NeuesRezept("Suppe"), b = buch.NeuesRezept("Braten")
            Dim menü As New Menü("Sonntag", "")
            menü.AddRezeptToMenüPunkt(New MenüRezept(a.Name, a.Key), "Vorspeise")
            menü.AddRezeptToMenüPunkt(New MenüRezept(b.Name, b.Key), "Hauptgang")
            buch.Data.Menüs.Add(menü)

            ' An edit is made on a copy from BeginEditingRecipe and applied with
            ' CommitEditedRecipe; the new name reaches the menu entry, whose key stays the same.
            Dim geändert = buch.Manager.BeginEditingRecipe(a.Key)
            geändert.Name = "Tomatensuppe"
            Assert.True(buch.Manager.CommitEditedRecipe(geändert))
            buch.Manager.ExecuteCommand(New RemoveRecipes({b.Key}, Nothing))

            Dim suppe = menü.FindMenüPunktByName("Vorspeise").Rezepte.Single()
            Assert.Equal("Tomatensuppe", suppe.Name)
            Assert.Equal(a.Key, suppe.Key)
            Dim braten = menü.FindMenüPunktByName("Hauptgang").Rezepte.Single()
            Assert.Equal("Braten", braten.Name)
            ' A removed recipe keeps its menu entry under its old name, but the entry's key
            ' becomes -1.
            Assert.Equal(-1, braten.Key)
        End Using
    End Sub
End Class
