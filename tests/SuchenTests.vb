Imports ValdaVio.KochbuchLib

Public Class SuchenTests
    ''' <summary>
    ''' Three recipes whose values are set for the filter tests below. Rote Grütze has no
    ''' ingredients, no rating and no difficulty, and it is the only one in "Nachspeisen".
    ''' </summary>
    Private Shared Function Buch() As TestBuch
        Dim b = New TestBuch().Öffnen()
        Dim tomaten = b.NeuesRezept("Tomatensuppe", "Suppen")
        tomaten.Zutaten = "Tomaten" & vbCrLf & "rote Zwiebel"
        tomaten.Bewertung = 4
        tomaten.Schwierigkeitsgrad = 1
        tomaten.Personenzahl = "4-6"
        tomaten.Zubereitungszeit = "20 min"
        tomaten.Kochzeit = "1 h"
        tomaten.Quelle = "Omas Kochbuch"
        Dim linsen = b.NeuesRezept("Linseneintopf", "Suppen")
        linsen.Zutaten = "Linsen" & vbCrLf & "Tomaten"
        linsen.Bewertung = 2
        linsen.Schwierigkeitsgrad = 3
        linsen.Personenzahl = "2"
        linsen.Zubereitungszeit = "1 h"
        linsen.Kochzeit = "30 min"
        Dim kuchen = b.NeuesRezept("Rote Grütze", "Nachspeisen")
        kuchen.Zubereitung = "Rote Beeren kochen"
        Return b
    End Function

    ''' <summary>
    ''' Reads ergebnis right after s.Suchen returns, so it relies on SucheCompleted being raised
    ''' before that call ends. Sort uses SuchErgebnis's own ordering, which places name hits before
    ''' text hits.
    ''' </summary>
    Private Shared Function Suche(b As TestBuch, einstellungen As Suchen.SuchEinstellungen) As String()
        Dim ergebnis As List(Of Suchen.SuchErgebnis) = Nothing
        Dim s As New Suchen(b.Data, b.View)
        AddHandler s.SucheCompleted, Sub(e, muster) ergebnis = e
        s.Suchen(einstellungen)
        ergebnis.Sort()
        Return ergebnis.Select(Function(e) e.Rezept.Name).ToArray()
    End Function

    <Fact>
    Public Sub BegriffeWertenNamenVorText()
        Using b = Buch()
            ' "Tomaten" in the name of one and the ingredients of both: the name hit ranks first.
            Assert.Equal({"Tomatensuppe", "Linseneintopf"}, Suche(b, New Suchen.SuchEinstellungen With {.SuchString = "tomaten"}))
            ' A quoted term is one term; without quotes each word matches on its own.
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.SuchString = """rote Zwiebel"""}))
            ' Unquoted, "rote" finds Rote Grütze and "Zwiebel" finds Tomatensuppe. No order is
            ' asserted, so the names are sorted.
            Assert.Equal({"Rote Grütze", "Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.SuchString = "rote Zwiebel"}).OrderBy(Function(n) n))
            Assert.Empty(Suche(b, New Suchen.SuchEinstellungen With {.SuchString = "Schokolade"}))
        End Using
    End Sub

    <Fact>
    Public Sub FilterSchränkenEin()
        Using b = Buch()
            Dim suppen = b.KategorieKey("Suppen"), nachspeisen = b.KategorieKey("Nachspeisen")
            Assert.Equal({"Linseneintopf", "Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.KategorieKeys = {suppen}.ToList()}).OrderBy(Function(n) n))
            ' No recipe is in both categories, so an empty result means that every listed category
            ' must match.
            Assert.Empty(Suche(b, New Suchen.SuchEinstellungen With {.KategorieKeys = {suppen, nachspeisen}.ToList()}))
            ' Tomatensuppe (4) passes, Linseneintopf (2) does not, and Rote Grütze has no rating
            ' set.
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.MinBewertung = 3}))
            ' A difficulty limit leaves out recipes without a difficulty.
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.MaxSchwierigkeit = 2}))
            ' "5" lies inside "4-6". The range "2-4" touches both "4-6" and "2".
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.Personenzahl = "5"}))
            Assert.Equal({"Linseneintopf", "Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.Personenzahl = "2-4"}).OrderBy(Function(n) n))
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.MaxDauerVorbereitung = 30 * 60}))
            Assert.Equal({"Linseneintopf"}, Suche(b, New Suchen.SuchEinstellungen With {.MaxDauerKochzeit = 45 * 60}))
            ' "oma" matches inside "Omas Kochbuch", which shows the source filter matches parts of
            ' the text regardless of case.
            Assert.Equal({"Tomatensuppe"}, Suche(b, New Suchen.SuchEinstellungen With {.Quelle = "oma"}))
        End Using
    End Sub

    <Fact>
    Public Sub AsynchroneSucheMeldetIhrErgebnis()
        Using b = Buch()
            Dim s As New Suchen(b.Data, b.View)
            Dim ergebnis As List(Of Suchen.SuchErgebnis) = Nothing, muster As String = Nothing
            ' WarteAuf gets the handler setup, which receives the callback that ends the wait, and
            ' then the action that starts the search. The handler is attached before SuchenAsync
            ' starts. The pattern comes back as the search words joined with "|".
            TestBuch.WarteAuf(Sub(fertig) AddHandler s.SucheCompleted, Sub(e, m)
                                                                          ergebnis = e
                                                                          muster = m
                                                                          fertig()
                                                                      End Sub,
                              Sub() s.SuchenAsync(New Suchen.SuchEinstellungen With {.SuchString = "Linsen Beeren"}))
            Assert.Equal("Linsen|Beeren", muster)
            Assert.Equal({"Linseneintopf", "Rote Grütze"}, ergebnis.Select(Function(e) e.Rezept.Name).OrderBy(Function(n) n))
        End Using
    End Sub
End Class
