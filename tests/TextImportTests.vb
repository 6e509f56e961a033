Imports ValdaVio.KochbuchLib

''' <summary>
''' Meal-Master, RezKonv and MasterCook text recipes, from files and from the clipboard.
''' </summary>
Public Class TextImportTests
    ''' <summary>
    ''' Two Meal-Master recipes with lead-in text before them. The first uses an MMMMM header, a
    ''' FILLING section line and "-" continuation lines; the second uses a dashed header and a
    ''' Servings line instead of Yield.
    ''' </summary>
    Friend Const MealMaster As String = "Some text before the recipes.

MMMMM----- Recipe via Meal-Master (tm) v8.05

      Title: Apple Pie
 Categories: Desserts, Pies
      Yield: 8 servings

      2 c  Flour
    1/2 ts Salt
      1 c  Butter
           -cold

MMMMM--------------------------FILLING-------------------------------
      6    Apples
           -sliced

  Mix flour and salt. Cut in butter.
  Fill and bake.

MMMMM

---------- Recipe via Meal-Master (tm) v8.02

      Title: Lemonade
 Categories: Drinks
   Servings: 4

      4    Lemons
      1 l  Water

  Squeeze the lemons.

-----
"

    ''' <summary>
    ''' One RezKonv recipe with an Einlage section, and a QUELLE block of two indented lines before
    ''' the method.
    ''' </summary>
    Friend Const RezKonv As String = "=====REZKONV-Rezept - RezkonvSuite v1.4

Titel: Kartoffelsuppe
Kategorien: Suppen, Eintöpfe
Menge: 4 Personen

      1     kg Kartoffeln
      1        Zwiebel

=====Einlage=====
    100     g  Speck

===== QUELLE =====
                   Omas Kochbuch
             -- Erfasst von Max

Kartoffeln schälen und würfeln.
In der Brühe weich kochen.

====="

    ''' <summary>
    ''' Two MasterCook recipes, each after its own export banner. The second has an empty Recipe By
    ''' and a zero preparation time, to test the blank cases.
    ''' </summary>
    Friend Const MasterCook As String = "                     *  Exported from  MasterCook  *

                                 Apple Crumble

Recipe By     : Grandma Smith
Serving Size  : 6     Preparation Time :1:15
Categories    : Desserts

  Amount  Measure       Ingredient -- Preparation Method
--------  ------------  --------------------------------
   4                    apples -- peeled and sliced
   1      cup           flour
   1/2    cup           butter

Put the apples in a dish.
Rub flour and butter, sprinkle over the apples and bake.

                   - - - - - - - - - - - - - - - - - -

NOTES : Serve with custard.

                     *  Exported from  MasterCook  *

                                 Tea

Recipe By     : 
Serving Size  : 1     Preparation Time :0:00
Categories    : Drinks

  Amount  Measure       Ingredient -- Preparation Method
--------  ------------  --------------------------------
   1      bag           tea

Pour boiling water over the bag.

                   - - - - - - - - - - - - - - - - - -
"

    <Fact>
    Public Sub MealMasterUndRezKonvMitKategorien()
        Using buch = New TestBuch().Öffnen()
            Dim ordner = Path.Combine(buch.Ordner, "Import")
            ' Both files go through one import. The lead-in text before the first Meal-Master
            ' header yields no recipe, so 2 + 1 gives the count of 3.
            Dim ergebnis = ImportTests.Importiere(buch, True, True, ImportTests.Datei(ordner, "rezepte.mm", MealMaster), ImportTests.Datei(ordner, "suppe.rk", RezKonv))
            Assert.Equal(3, ergebnis.RezepteCount)

            Dim pie = ImportTests.Rezept(buch, "Apple Pie")
            ' Traced from the text: "1/2" becomes "½", and the "-cold" line is joined to the
            ' ingredient above it with a space. The FILLING divider becomes a blank line followed
            ' by "FILLING:".
            Assert.Equal("2 c Flour" & vbCrLf & "½ ts Salt" & vbCrLf & "1 c Butter cold" & vbCrLf & vbCrLf & "FILLING:" & vbCrLf & "6 Apples sliced", pie.Zutaten)
            Assert.Equal("Mix flour and salt. Cut in butter." & vbCrLf & "Fill and bake.", pie.Zubereitung)
            Assert.Equal("8 servings", pie.Personenzahl)
            ' The file's categories plus "Importiert", compared in sorted order.
            Assert.Equal({"Desserts", "Importiert", "Pies"}, ImportTests.Kategorien(buch, pie))
            Dim limonade = ImportTests.Rezept(buch, "Lemonade")
            ' A Servings line keeps only the number, while Yield kept "8 servings" whole.
            Assert.Equal("4", limonade.Personenzahl)
            Assert.Equal("Squeeze the lemons.", limonade.Zubereitung)

            Dim suppe = ImportTests.Rezept(buch, "Kartoffelsuppe")
            Assert.Equal("1 kg Kartoffeln" & vbCrLf & "1 Zwiebel" & vbCrLf & vbCrLf & "Einlage:" & vbCrLf & "100 g Speck", suppe.Zutaten)
            ' The two QUELLE lines are trimmed and joined with one space.
            Assert.Equal("Omas Kochbuch -- Erfasst von Max", suppe.Quelle)
            Assert.Equal("Kartoffeln schälen und würfeln." & vbCrLf & "In der Brühe weich kochen.", suppe.Zubereitung)
            Assert.Equal("4 Personen", suppe.Personenzahl)
            Assert.Equal({"Eintöpfe", "Importiert", "Suppen"}, ImportTests.Kategorien(buch, suppe))
        End Using
    End Sub

    <Fact>
    Public Sub OhneKategorienNurInDieImportKategorie()
        Using buch = New TestBuch().Öffnen()
            ' With both flags False, the file's categories are not taken and fractions stay as
            ' written (see the 1/2 check below).
            ImportTests.Importiere(buch, False, False, ImportTests.Datei(Path.Combine(buch.Ordner, "Import"), "rezepte.txt", MealMaster))
            Dim pie = ImportTests.Rezept(buch, "Apple Pie")
            Assert.Equal({"Importiert"}, ImportTests.Kategorien(buch, pie))
            Assert.Contains("1/2 ts Salt", pie.Zutaten)
        End Using
    End Sub

    <Fact>
    Public Sub ZwischenablageFragtEinmalProText()
        Using buch = New TestBuch().Öffnen()
            ' TestView.AskClipboardImport counts each call and always answers True, so a count of
            ' 1 shows the user was asked exactly once.
            Dim ergebnis = buch.Manager.checkClipboard(RezKonv, "de", True, False)
            Assert.Equal(1, buch.View.ClipboardFragen)
            Assert.Equal(1, ergebnis.RezepteCount)
            Assert.Equal({"Eintöpfe", "Importiert", "Suppen"}, ImportTests.Kategorien(buch, ImportTests.Rezept(buch, "Kartoffelsuppe")))

            ' The same text a second time gives Nothing and does not ask again.
            Assert.Null(buch.Manager.checkClipboard(RezKonv, "de", True, False))
            Assert.Equal(1, buch.View.ClipboardFragen)

            ' A text that only looks like one holds no recipe.
            Assert.Null(buch.Manager.checkClipboard("Einkaufsliste", "de", True, False))
            ' A text with a format marker but no recipe gives a result with zero recipes, not
            ' Nothing.
            Dim leer = buch.Manager.checkClipboard("Das Meal-Master Format" & vbCrLf & "-----", "de", True, False)
            Assert.Equal(0, leer.RezepteCount)
            ' Only the Kartoffelsuppe from the first call is in the book.
            Assert.Equal(1, buch.Data.Rezepte.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MasterCookMitMehrerenRezepten()
        Using buch = New TestBuch().Öffnen()
            ' Imported with the first flag True and the second False.
            ImportTests.Importiere(buch, True, False, ImportTests.Datei(Path.Combine(buch.Ordner, "Import"), "export.mxp", MasterCook))
            Dim crumble = ImportTests.Rezept(buch, "Apple Crumble")
            Assert.Equal("Grandma Smith", crumble.Quelle)
            Assert.Equal("6", crumble.Personenzahl)
            ' "Preparation Time :1:15" gives "1:15"; for Tea, "0:00" gives an empty string.
            Assert.Equal("1:15", crumble.Zubereitungszeit)
            Assert.Equal("4 apples -- peeled and sliced" & vbCrLf & "1 cup flour" & vbCrLf & "1/2 cup butter", crumble.Zutaten)
            Assert.Equal("Put the apples in a dish." & vbCrLf & "Rub flour and butter, sprinkle over the apples and bake.", crumble.Zubereitung)
            ' The NOTES line after the dashed divider becomes the note, with its label removed.
            Assert.Equal("Serve with custard.", crumble.Anmerkung)
            ' The file's Categories line (Desserts) is not taken with these flags, so only the
            ' import category is left.
            Assert.Equal({"Importiert"}, ImportTests.Kategorien(buch, crumble))

            Dim tee = ImportTests.Rezept(buch, "Tea")
            Assert.Equal("", tee.Zubereitungszeit)
            Assert.Equal("1 bag tea", tee.Zutaten)
            Assert.Equal("Pour boiling water over the bag.", tee.Zubereitung)
        End Using
    End Sub
End Class
