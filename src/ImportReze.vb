Imports System.IO

''' <summary>
''' Imports the program's own recipe files (.rez gzip or .reze plain XML) with their menus and the
''' pictures that ExportReze wrote beside them.
''' </summary>
Public Class ImportReze
    Implements ImportFileHandler

    Private ReadOnly datei As String

    Public Sub New(ByVal datei As String)
        Me.datei = datei
    End Sub

    Public Sub ImportFile(ByVal cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Dim gelesen As KochbuchData
        Try
            ' The menus lie beside the file as "<name>.mnu", or as "Menü.mnu" in the same folder.
            Dim menüDatei = Path.ChangeExtension(datei, ".mnu")
            If Not File.Exists(menüDatei) Then menüDatei = Path.Combine(Path.GetDirectoryName(datei), "Menü.mnu")
            Using kochbuchStream As New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using menüStream As Stream = If(File.Exists(menüDatei), New FileStream(menüDatei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Nothing)
                    gelesen = New OeffneKochbuch(kochbuchStream, menüStream).Öffnen()
                End Using
            End Using
        Catch ex As Exception
            Throw New ImportException(ex.Message, ex)
        End Try

        Dim kategorienKeys As New Dictionary(Of Integer, Integer)
        For Each kategorie In gelesen.Kategorien
            kategorienKeys(kategorie.Key) = cookbook.AddNewCategory(kategorie.Name, kategorie.Beschreibung)
        Next

        Dim rezepteKeys As New Dictionary(Of Integer, Integer)
        For Each rezept In gelesen.Rezepte.Values.ToList()
            Dim alteKategorien = rezept.Kategorien.ToList()
            rezept.Kategorien.Clear()
            For Each key In alteKategorien
                Dim neuerKey As Integer
                If kategorienKeys.TryGetValue(key, neuerKey) Then rezept.Kategorien.Add(neuerKey)
            Next

            ' Each picture becomes the path of the file that ExportReze wrote for it, so that the
            ' import can copy it; a picture without a file keeps its bare name.
            For i = 0 To rezept.Bilder.Count - 1
                Dim bildDatei = FindeBild(rezept.Bilder(i))
                If bildDatei IsNot Nothing Then rezept.Bilder(i) = bildDatei
            Next

            Dim alterKey = rezept.Key
            rezepteKeys(alterKey) = cookbook.AddNewRecipe(rezept).Key
        Next

        For Each menü In gelesen.Menüs
            Dim kopie = menü.Clone()
            For Each punkt In kopie.Menüpunkte
                For Each menüRezept In punkt.Rezepte
                    Dim neuerKey As Integer
                    ' An entry whose recipe is not in this file is marked deleted, as
                    ' Menüs.DataChanged marks one.
                    If rezepteKeys.TryGetValue(menüRezept.Key, neuerKey) Then menüRezept.Key = neuerKey Else menüRezept.SetzeRezept(Nothing)
                Next
            Next
            cookbook.Menüs.Add(kopie)
        Next
    End Sub

    Private Function FindeBild(ByVal bild As String) As String
        Dim ordner = Path.GetDirectoryName(datei)
        For Each bilderOrdner In {Path.GetFileNameWithoutExtension(datei) & " RezepteBilder", "RezepteBilder"}
            For Each kandidat In {Path.Combine(ordner, bilderOrdner, bild), Path.Combine(ordner, bilderOrdner, "thumb", bild)}
                If File.Exists(kandidat) Then Return kandidat
            Next
        Next
        Return Nothing
    End Function
End Class
