Imports ValdaVio.KochbuchLib

''' <summary>
''' Editing through ExecuteCommand, Undo and Redo, as the program edits the book.
''' </summary>
Public Class BefehlTests
    ''' <summary>
    ''' Sorts the names so that the comparisons do not depend on the order Rezepte.Values yields
    ''' them in.
    ''' </summary>
    Private Shared Function Namen(buch As TestBuch) As String()
        Return buch.Data.Rezepte.Values.Select(Function(r) r.Name).OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function KategorieNamen(buch As TestBuch) As String()
        ' Keeps the order of Data.Kategorien and does not sort, so tests that move or re-add
        ' categories can check their positions.
        Return buch.Data.Kategorien.Select(Function(k) k.Name).ToArray()
    End Function

    ''' <summary>
    ''' Looks the recipe up again by key, so the result reflects the book's stored recipe rather
    ''' than the object passed in. Each category key is mapped to its name, and the names are
    ''' sorted.
    ''' </summary>
    Private Shared Function KategorienVon(buch As TestBuch, rezept As Rezept) As String()
        Return buch.Data.FindRezeptByKey(rezept.Key).Kategorien.Select(Function(k) buch.Data.FindCategoryByKey(k).Name).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>
    ''' Removes the categories a fresh book opens with, so each test sees only the categories and
    ''' recipes it creates.
    ''' </summary>
    Private Shared Function LeeresBuch() As TestBuch
        Dim buch = New TestBuch().Öffnen()
        buch.Manager.RemoveDefaultCategories()
        Return buch
    End Function

    ''' <summary>
    ''' Every test here starts from LeeresBuch, so the book has no categories. The undo in
    ''' AddCategory therefore expects an empty list, not the default categories.
    ''' </summary>
    <Fact>
    Public Sub AddCategory()
        Using buch = LeeresBuch()
            Dim key = -1
            ' The command reports the key of the new category through the callback; key stays -1
            ' until then.
            buch.Manager.ExecuteCommand(New AddCategory(New Kategorie("Suppen", "warm"), Sub(k) key = k))
            Assert.Equal("warm", buch.Data.FindCategoryByKey(key).Beschreibung)
            ' The undo tag is how the test tells which command is on top of the undo stack.
            Assert.Equal("NeuK", buch.Manager.invoker.GetCurrentUndoTag())
            buch.Manager.Undo()
            Assert.Empty(KategorieNamen(buch))
            buch.Manager.Redo()
            Assert.Equal({"Suppen"}, KategorieNamen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub AddRezeptUndAddRezepte()
        Using buch = LeeresBuch()
            Dim kategorie = buch.KategorieKey("Suppen")
            Dim key = -1
            ' Given a category key, AddRezept creates a recipe named "Neues Rezept" whose only
            ' category is that key.
            buch.Manager.ExecuteCommand(New AddRezept(kategorie, Sub(k) key = k))
            Assert.Equal("Neues Rezept", buch.Data.FindRezeptByKey(key).Name)
            Assert.Equal({kategorie}, buch.Data.FindRezeptByKey(key).Kategorien)
            Assert.Equal("mnuNeu", buch.Manager.invoker.GetCurrentUndoTag())

            Dim keys As ICollection(Of Integer) = Nothing
            ' The keys come back in the order the recipes were given, as the ordered assertion on
            ' "A", "B" shows.
            buch.Manager.ExecuteCommand(New AddRezepte({New Rezept("A"), New Rezept("B")}, Sub(k) keys = k))
            Assert.Equal({"A", "B"}, keys.Select(Function(k) buch.Data.FindRezeptByKey(k).Name))
            Assert.Equal("RezepteHinzufügen", buch.Manager.invoker.GetCurrentUndoTag())
            ' Undo works newest first: the first undo removes the batch A and B, and the second
            ' removes "Neues Rezept".
            buch.Manager.Undo()
            Assert.Equal({"Neues Rezept"}, Namen(buch))
            buch.Manager.Undo()
            Assert.Empty(Namen(buch))
            buch.Manager.Redo()
            ' Two redos reapply both commands; because Namen sorts, the check does not depend on
            ' the order they are re-added in.
            buch.Manager.Redo()
            Assert.Equal({"A", "B", "Neues Rezept"}, Namen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub RezeptBearbeiten()
        Using buch = LeeresBuch()
            Dim rezept = buch.NeuesRezept("Suppe")
            ' The book is untouched until the commit: the edit goes to the copy, and the stored
            ' recipe keeps its empty Zutaten.
            Dim kopie = buch.Manager.BeginEditingRecipe(rezept.Key)
            ' Committing a copy with no change reports False; after the change below it reports
            ' True and stores the edit.
            Assert.False(buch.Manager.CommitEditedRecipe(kopie))
            kopie.Zutaten = "Wasser"
            Assert.Equal("", buch.Data.FindRezeptByKey(rezept.Key).Zutaten)
            Assert.True(buch.Manager.CommitEditedRecipe(kopie))
            Assert.Equal("Wasser", buch.Data.FindRezeptByKey(rezept.Key).Zutaten)
            Assert.Equal("RezeptBearbeiten", buch.Manager.invoker.GetCurrentUndoTag())
            buch.Manager.Undo()
            Assert.Equal("", buch.Data.FindRezeptByKey(rezept.Key).Zutaten)
            buch.Manager.Redo()
            Assert.Equal("Wasser", buch.Data.FindRezeptByKey(rezept.Key).Zutaten)
        End Using
    End Sub

    <Fact>
    Public Sub CommitCategory()
        Using buch = LeeresBuch()
            ' Whatever KategorieKey does, the test relies on "Supen" then being the book's only
            ' category. CommitCategory renames it in place, which is why the key stays the same
            ' and stays at index 0.
            Dim key = buch.KategorieKey("Supen")
            buch.Manager.ExecuteCommand(New CommitCategory(key, New Kategorie("Suppen", "heiß")))
            Assert.Equal({"Suppen"}, KategorieNamen(buch))
            Assert.Equal(key, buch.Data.Kategorien(0).Key)
            buch.Manager.Undo()
            Assert.Equal({"Supen"}, KategorieNamen(buch))
            buch.Manager.Redo()
            Assert.Equal("heiß", buch.Data.FindCategoryByKey(key).Beschreibung)
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateRecipe()
        Using buch = LeeresBuch()
            Dim rezept = buch.NeuesRezept("Suppe", "Suppen")
            Dim neu As ICollection(Of Integer) = Nothing
            ' The copy gets the name plus " - (Kopie)" and the same category keys as the original.
            ' Undo removes only the copy.
            buch.Manager.ExecuteCommand(New DuplicateRecipe({rezept.Key}, Sub(k) neu = k))
            Dim kopie = buch.Data.FindRezeptByKey(neu.Single())
            Assert.Equal("Suppe - (Kopie)", kopie.Name)
            Assert.Equal(rezept.Kategorien, kopie.Kategorien)
            buch.Manager.Undo()
            Assert.Equal({"Suppe"}, Namen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub MergeCategories()
        Using buch = LeeresBuch()
            Dim a = buch.NeuesRezept("A", "Suppen"), b = buch.NeuesRezept("B", "Eintöpfe")
            ' Both categories are replaced by one new one with an empty description, and the
            ' recipes of both end up in it.
            buch.Manager.ExecuteCommand(New MergeCategories({buch.KategorieKey("Suppen"), buch.KategorieKey("Eintöpfe")}, "Suppen und Eintöpfe", ""))
            Assert.Equal({"Suppen und Eintöpfe"}, KategorieNamen(buch))
            Assert.Equal({"Suppen und Eintöpfe"}, KategorienVon(buch, b))
            Assert.Equal("KategorienVereinen", buch.Manager.invoker.GetCurrentUndoTag())
            ' Undo brings back both categories in their old order and gives each recipe its own
            ' category again.
            buch.Manager.Undo()
            Assert.Equal({"Suppen", "Eintöpfe"}, KategorieNamen(buch))
            Assert.Equal({"Eintöpfe"}, KategorienVon(buch, b))
            Assert.Equal({"Suppen"}, KategorienVon(buch, a))
            ' the redo reports its changes as one batch
            Dim meldungen = 0
            ' The handler is attached only after the undo, so the count covers the redo alone.
            AddHandler buch.Data.DataChanged, Sub(k, r, bilder) meldungen += 1
            buch.Manager.Redo()
            Assert.Equal(1, meldungen)
            Assert.Equal({"Suppen und Eintöpfe"}, KategorienVon(buch, b))
        End Using
    End Sub

    <Fact>
    Public Sub MoveCategories()
        Using buch = LeeresBuch()
            Dim a = buch.KategorieKey("A"), b = buch.KategorieKey("B"), c = buch.KategorieKey("C")
            ' Each tuple is a category key and a target index. Applied in turn to A, B, C: C to
            ' index 0 gives C, A, B, then A to index 2 gives C, B, A.
            buch.Manager.ExecuteCommand(New MoveCategories({Tuple.Create(c, 0), Tuple.Create(a, 2)}))
            Assert.Equal({"C", "B", "A"}, KategorieNamen(buch))
            buch.Manager.Undo()
            Assert.Equal({"A", "B", "C"}, KategorieNamen(buch))
            buch.Manager.Redo()
            Assert.Equal({"C", "B", "A"}, KategorieNamen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub MoveRecipesToCategory()
        Using buch = LeeresBuch()
            Dim a = buch.NeuesRezept("A", "Alt"), b = buch.NeuesRezept("B", "Alt")
            ' The arguments are the recipe keys, then the category they leave, then the category
            ' they join.
            buch.Manager.ExecuteCommand(New MoveRecipesToCategory(New List(Of Integer) From {a.Key, b.Key}, buch.KategorieKey("Alt"), buch.KategorieKey("Neu")))
            Assert.Equal({"Neu"}, KategorienVon(buch, a))
            Assert.Equal({"Neu"}, KategorienVon(buch, b))
            buch.Manager.Undo()
            Assert.Equal({"Alt"}, KategorienVon(buch, b))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveCategories()
        Using buch = LeeresBuch()
            Dim a = buch.NeuesRezept("A", "Suppen")
            ' This changes the recipe object directly, not through a command. KategorienVon still
            ' sees "Schnell" afterwards, so NeuesRezept returns the book's own recipe.
            a.Kategorien.Add(buch.KategorieKey("Schnell"))
            buch.Manager.ExecuteCommand(New RemoveCategories({buch.KategorieKey("Suppen")}))
            Assert.Equal({"Schnell"}, KategorieNamen(buch))
            Assert.Equal({"Schnell"}, KategorienVon(buch, a))
            buch.Manager.Undo()
            ' Undo puts "Suppen" back ahead of "Schnell", its old position. The recipe's list on
            ' the next line is sorted by KategorienVon, so its order says nothing about
            ' restoration.
            Assert.Equal({"Suppen", "Schnell"}, KategorieNamen(buch))
            Assert.Equal({"Schnell", "Suppen"}, KategorienVon(buch, a))
            buch.Manager.Redo()
            Assert.Equal({"Schnell"}, KategorieNamen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveRecipes()
        Using buch = LeeresBuch()
            Dim a = buch.NeuesRezept("A"), b = buch.NeuesRezept("B")
            buch.Manager.ExecuteCommand(New RemoveRecipes({a.Key}, Nothing))
            ' Deleting one recipe gets the tag "RezeptWirklichLöschenCaption", while deleting
            ' several gets "RezepteLöschen". The second argument is Nothing in every call here.
            Assert.Equal("RezeptWirklichLöschenCaption", buch.Manager.invoker.GetCurrentUndoTag())
            buch.Manager.ExecuteCommand(New RemoveRecipes({b.Key}.ToList(), Nothing))
            buch.Manager.Undo()
            buch.Manager.Undo()
            Assert.Equal({"A", "B"}, Namen(buch))
            buch.Manager.ExecuteCommand(New RemoveRecipes({a.Key, b.Key}, Nothing))
            Assert.Equal("RezepteLöschen", buch.Manager.invoker.GetCurrentUndoTag())
            Assert.Empty(Namen(buch))
        End Using
    End Sub

    <Fact>
    Public Sub AbgelehntesUndoLeertDenVerlauf()
        Using buch = LeeresBuch()
            Dim erster = -1
            ' This overload of AddRezept takes a ready Rezept instead of a category key.
            buch.Manager.ExecuteCommand(New AddRezept(New Rezept("A"), Sub(k) erster = k))
            buch.Manager.ExecuteCommand(New AddRezept(New Rezept("B"), Nothing))
            ' The first recipe is changed outside the history, so its AddRezept can't be undone.
            buch.Data.FindRezeptByKey(erster).Zutaten = "geändert"
            ' The first undo removes B, which nothing touched since, so the history still has A's
            ' entry.
            buch.Manager.Undo()
            Assert.True(buch.Manager.invoker.CanUndo())
            ' Undoing A is refused because of the outside change. Afterwards the undo history is
            ' empty, the redo for B is kept, and A stays in the book.
            buch.Manager.Undo()
            Assert.False(buch.Manager.invoker.CanUndo())
            Assert.True(buch.Manager.invoker.CanRedo())
            Assert.Equal({"A"}, Namen(buch))
        End Using
    End Sub
End Class
