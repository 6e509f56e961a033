Imports ValdaVio.KochbuchLib

Public Class BuchTests
    <Fact>
    Public Sub NeuesBuchBekommtStandardKategorien()
        Using buch = New TestBuch().Öffnen()
            Assert.Equal({"Vorspeisen", "Hauptgerichte", "Nachspeisen", "Kuchen", "Drinks"}, buch.Data.Kategorien.Select(Function(k) k.Name))
            buch.Manager.RemoveDefaultCategories()
            Assert.Empty(buch.Data.Kategorien)
        End Using
    End Sub
End Class
