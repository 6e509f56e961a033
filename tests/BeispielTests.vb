Imports System.Drawing
Imports ValdaVio.KochbuchLib

''' <summary>
''' The example program, run as a process of its own.
''' </summary>
Public Class BeispielTests
    ''' <summary>
    ''' Starten runs Example.exe under mono with the test's own folder as base, quotes the program
    ''' path and every argument so paths with spaces stay one argument, and returns the exit code
    ''' together with everything the program wrote to standard output.
    ''' </summary>
    Private Shared Function Starten(ParamArray args() As String) As Tuple(Of Integer, String)
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example.exe")}.Concat(args).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' The output is read to the end before waiting, because a child that fills the
            ' redirected pipe would block while the test waits for it to exit, and neither would
            ' go on.
            Dim ausgabe = p.StandardOutput.ReadToEnd()
            ' The run fails the test if the program takes longer than 60 seconds.
            Assert.True(p.WaitForExit(60000))
            Return Tuple.Create(p.ExitCode, ausgabe)
        End Using
    End Function

    <Fact>
    Public Sub ImportiertJedesFormatInEinNeuesBuch()
        Dim dateien = TestBuch.NeuerOrdner()
        Using quelle = New TestBuch().Öffnen()
            ' The default categories must be removed before the recipe is added, since once a book
            ' holds recipes they stay; the exported book then carries only the category Eigenes.
            quelle.Manager.RemoveDefaultCategories()
            quelle.NeuesRezept("Eigenes Rezept", "Eigenes")
            Dim export As New ExportReze(quelle.Data, Nothing, quelle.BilderOrdner, quelle.ThumbOrdner)
            Directory.CreateDirectory(dateien)
            ' The same export object writes the book twice, first as a plain .reze and then, with
            ' the last flag True, as a zip; renaming the only recipe in between lets each file be
            ' told apart by its recipe name.
            export.Export(Path.Combine(dateien, "buch.reze"), False, False, Size.Empty, -1, False)
            quelle.Data.Rezepte.Values.Single().Name = "Gezipptes Rezept"
            export.Export(Path.Combine(dateien, "buch.zip"), False, False, Size.Empty, -1, True)
        End Using
        ' Nine input files: seven in foreign formats written from the sample texts of the import
        ' tests, and the two book exports made above.
        Dim formate = {ImportTests.Datei(dateien, "a.rbk", ImportTests.Rbk), ImportTests.Datei(dateien, "b.rip", ImportTests.Rip),
                       ImportTests.Datei(dateien, "c.xml", ImportTests.RecipeML), ImportTests.Datei(dateien, "d.xml", ImportTests.Vineta),
                       ImportTests.Datei(dateien, "e.mm", TextImportTests.MealMaster), ImportTests.Datei(dateien, "f.rk", TextImportTests.RezKonv),
                       ImportTests.Datei(dateien, "g.mxp", TextImportTests.MasterCook), Path.Combine(dateien, "buch.reze"), Path.Combine(dateien, "buch.zip")}
        Dim buch = TestBuch.NeuerOrdner()

        ' The first argument is the book folder and the rest are files to import; the eleven names
        ' below are what all nine files hold together.
        Dim erster = Starten({buch}.Concat(formate).ToArray())
        Assert.Equal(0, erster.Item1)
        Dim rezepte = {"Apfelkuchen", "Gulasch", "Pfannkuchen", "Käsespätzle", "Apple Pie", "Lemonade", "Kartoffelsuppe", "Apple Crumble", "Tea", "Eigenes Rezept", "Gezipptes Rezept"}
        Assert.Contains("Imported 11 of 11 recipes", erster.Item2)
        Dim zweiter = Starten(buch)
        Assert.Equal(0, zweiter.Item1)
        ' A second run with only the book folder prints one line per recipe in name order, each as
        ' a name followed by " (", so cutting there leaves the bare names to compare with the
        ' sorted list.
        Assert.Equal(rezepte.OrderBy(Function(n) n), zweiter.Item2.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(z) z.Substring(0, z.IndexOf(" ("))))
        ' The Gulasch line must mention Hauptgerichte, showing that imported recipes keep their
        ' category.
        Assert.Contains("Hauptgerichte", zweiter.Item2.Split({vbLf}, StringSplitOptions.None).Single(Function(z) z.StartsWith("Gulasch")))
    End Sub

    <Fact>
    Public Sub ZweitesProgrammGibtDateienAnDasOffeneBuch()
        Using buch = New TestBuch().Öffnen()
            Dim datei = ImportTests.Datei(Path.Combine(buch.Ordner, "Import"), "a.rbk", ImportTests.Rbk)
            Dim übergeben As List(Of String) = Nothing
            Dim ergebnis As Tuple(Of Integer, String) = Nothing
            ' The handler is attached before the program starts, and the program runs on a pool
            ' thread so this thread is free to receive FileToImport; the open book gets the file
            ' list while the second program only hands it over.
            TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.FileToImport, Sub(d)
                                                                                    übergeben = d
                                                                                    fertig()
                                                                                End Sub,
                              Sub() Threading.Tasks.Task.Run(Sub() ergebnis = Starten(buch.Ordner, datei)))
            Assert.Equal({datei}, übergeben)
            ' The event can arrive before the child process has exited, so the test waits
            ' separately for its result.
            TestBuch.WarteBis(Function() ergebnis IsNot Nothing)
            Assert.Equal(0, ergebnis.Item1)
            Assert.StartsWith("Handed the files over", ergebnis.Item2)
        End Using
    End Sub
End Class
