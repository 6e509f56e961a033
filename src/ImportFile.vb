' Turns a list of recipe files into one import. Each file is routed by extension to a format
' handler that fills a shared KochbuchData. Zip archives are first unpacked into temporary
' folders, and their recipe files are fed back through the same routing. The combined data then
' goes through Import.Importieren. Per-file ImportResult objects are merged with add, which
' carries error texts, file names and temp folders up to the list overload, and that overload
' deletes the folders after the import.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Reads every file into one shared KochbuchData and hands it to Import.Importieren once.
''' Selection and conflict handling therefore cover all files together.
''' </summary>
Public Class ImportFile
    Private ReadOnly kochbuch As KochbuchManager
    Private ReadOnly mainView As IView
    Private ReadOnly kochbuchBilderPfad As String
    ''' <summary>
    ''' These options are passed through unchanged to the format handlers.
    ''' </summary>
    Private ReadOnly RKMMKategorienImportieren As Boolean
    Private ReadOnly programmSprache As String
    Private ReadOnly ersetzeSonderzeichen As Boolean


    Public Sub New(ByVal kochbuch As KochbuchManager, ByVal kochbuchBilderPfad As String, ByVal mainView As IView, ByVal RKMMKategorienImportieren As Boolean, ByVal programmSprache As String, ByVal ersetzeSonderzeichen As Boolean)
        Me.kochbuch = kochbuch
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.mainView = mainView
        Me.RKMMKategorienImportieren = RKMMKategorienImportieren
        Me.programmSprache = programmSprache
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub


    ''' <summary>
    ''' Datein importieren
    ''' </summary>
    ''' <param name="files">absoluter Pfad</param>
    ''' <remarks></remarks>
    Public Function Import(files As List(Of String)) As ImportResult
        '
        ' Der Zu importierende Baum:
        '
        Dim ImportCookbook = New KochbuchData()
        ' Collects the per-file results; its error text is what the selection dialog receives.
        Dim importRes = New ImportResult
        ' Import der Dateien
        For Each datei In files
            ' Errors are collected per file and passed on to Importieren. A file that raises
            ' ImportException does not stop the others.
            importRes.add(Me.Import(datei, ImportCookbook))
        Next
        '
        ' Import aufrufen
        '
        Dim importer As New Import(kochbuch, kochbuchBilderPfad, mainView)
        Dim res = importer.Importieren(ImportCookbook, importRes.Fehler)
        ' Temp Ordner entfernen
        For Each path In importRes.ExtractedZipPathsToDelete
            Try
                Directory.Delete(path, True)
            Catch
            End Try
        Next
        ' Nothing means the selection was cancelled, and the per-file results are discarded with
        ' it.
        If res Is Nothing Then
            Return Nothing
        Else
            importRes.add(res)
            ' Pfade löschen, damit diese nicht für spätere Imports verwendet werden.
            importRes.ExtractedZipPathsToDelete.Clear()
            Return importRes
        End If
    End Function
    ''' <summary>
    ''' Datein importieren
    ''' </summary>
    ''' <param name="datei">absoluter Pfad</param>
    ''' <remarks></remarks>
    Public Function Import(datei As String, cookbook As KochbuchData) As ImportResult
        ' Returns a result for this file only; for a zip it aggregates the results of every recipe
        ' file inside.
        Dim ImportRes = New ImportResult
        ' Importklasse raussuchen:
        Dim importfileHandler As ImportFileHandler

        ' The extension match ignores case, and every extension not listed falls to the RKMM
        ' handler.
        Select Case IO.Path.GetExtension(datei).ToLower
            Case ".zip"
                ' kein eigener Import notwendig
                ' Bilder aus .zip auslesen: 
                Using zipBaum = New ZipFile(New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.Read))
                    ' Extrahieren.
                    'Temporären Pfad auswählen
                    Dim TempOrdner = System.IO.Path.GetTempPath & New Random().Next & "_" & Date.Now.Ticks
                    For Each zipBaumEintrag As ZipEntry In zipBaum
                        If zipBaumEintrag.IsFile Then
                            Dim Extension = IO.Path.GetExtension(zipBaumEintrag.Name).ToLower()
                            Select Case Extension
                                ' A .rez or .reze recipe is extracted together with its menu file
                                ' and picture folders before it is imported, so the handler finds
                                ' them next to the extracted recipe.
                                Case ".rez", ".reze"
                                    Dim ParentDir = GetZipDirectoryName(zipBaumEintrag.Name)
                                    ExtractfromZip(zipBaum.GetInputStream(zipBaumEintrag), zipBaumEintrag.Name, TempOrdner)
                                    ' Example: entry "a/Suppe.rez" looks for "a/Suppe.mnu", then
                                    ' for "a/Menü.mnu". For "Suppe.rez" at the root ParentDir is
                                    ' empty, and TrimStart turns "/Suppe.mnu" into "Suppe.mnu".
                                    Dim menuPathFromRezept = (ParentDir & "/" & IO.Path.GetFileNameWithoutExtension(zipBaumEintrag.Name) & ".mnu").TrimStart("/"c)
                                    ' Menu Datei aus Relative selben Ordner Extrahieren
                                    Dim menuEntry = zipBaum.GetEntry(menuPathFromRezept)
                                    If menuEntry Is Nothing Then
                                        ' Menu Datei aus Standard Ordner Extrahieren
                                        menuEntry = zipBaum.GetEntry((ParentDir & "/Menü.mnu").TrimStart("/"c))
                                    End If
                                    If menuEntry IsNot Nothing Then
                                        ExtractfromZip(zipBaum.GetInputStream(menuEntry), menuEntry.Name, TempOrdner)
                                    End If


                                    ' die Bilder im rezeptname + RezepteBilder Ordner extrahieren
                                    Dim PicturePath = (ParentDir & "/" & IO.Path.GetFileNameWithoutExtension(zipBaumEintrag.Name) & " RezepteBilder").TrimStart("/"c)
                                    ' Pictures are accepted from "<name> RezepteBilder" or from
                                    ' the shared "RezepteBilder" folder in the same directory,
                                    ' plus each one's thumb subfolder.
                                    Dim GenericPicturePath = (ParentDir & "/RezepteBilder").TrimStart("/"c)
                                    Dim PictureThumbPath = PicturePath & "/thumb"
                                    Dim GenericPictureThumbPath = GenericPicturePath & "/thumb"

                                    ' The whole archive is rescanned for every recipe entry, so a
                                    ' shared picture folder is extracted again for each recipe,
                                    ' and File.Create overwrites the same files.
                                    For Each zipPicEntry As ZipEntry In zipBaum
                                        If zipPicEntry.IsFile Then
                                            If GetZipDirectoryName(zipPicEntry.Name) = PicturePath OrElse GetZipDirectoryName(zipPicEntry.Name) = GenericPicturePath Then
                                                If KochbuchManager.HasValidPictureExtension(zipPicEntry.Name) Then
                                                    ExtractfromZip(zipBaum.GetInputStream(zipPicEntry), zipPicEntry.Name, TempOrdner)
                                                End If
                                            ElseIf GetZipDirectoryName(zipPicEntry.Name) = PictureThumbPath OrElse GetZipDirectoryName(zipPicEntry.Name) = GenericPictureThumbPath Then
                                                If KochbuchManager.HasValidPictureExtension(zipPicEntry.Name) Then
                                                    ExtractfromZip(zipBaum.GetInputStream(zipPicEntry), zipPicEntry.Name, TempOrdner)
                                                End If
                                            Else
                                                'Prüfen ob Rezept Ordner vorhanden ist : 
                                                'Korrektere Gestaltung (bilder im Gleichen Ordner)
                                                Dim zipNameFixed = zipPicEntry.Name.Replace("\"c, "/"c)
                                                ' Names that use backslashes contain no "/" and so
                                                ' yield an empty directory. After the replacement,
                                                ' "Suppe RezepteBilder\bild.jpg" matches "Suppe
                                                ' RezepteBilder" and is extracted under the
                                                ' normalised name.
                                                If GetZipDirectoryName(zipNameFixed) = PicturePath OrElse GetZipDirectoryName(zipNameFixed) = GenericPicturePath Then
                                                    If KochbuchManager.HasValidPictureExtension(zipNameFixed) Then
                                                        ExtractfromZip(zipBaum.GetInputStream(zipPicEntry), zipNameFixed, TempOrdner)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ImportRes.DateiNamen.Add(IO.Path.GetFileName(zipBaumEintrag.Name))
                                    ' The extracted .rez goes back through this method and lands
                                    ' in the ImportReze branch.
                                    ImportRes.add(Import(Path.Combine(TempOrdner, zipBaumEintrag.Name), cookbook))
                                ' In the recursive call, .txt, .rk and .mm files reach the Case
                                ' Else branch, i.e. the RKMM handler. Entries with other
                                ' extensions, nested zips included, are ignored.
                                Case ".rbk", ".xml", ".rip", ".txt", ".rk", ".mm", ".mxp"
                                    ' weitere Rezeptformate extrahieren und importieren
                                    ExtractfromZip(zipBaum.GetInputStream(zipBaumEintrag), zipBaumEintrag.Name, TempOrdner)
                                    ImportRes.add(Import(Path.Combine(TempOrdner, zipBaumEintrag.Name), cookbook))
                                    ImportRes.DateiNamen.Add(IO.Path.GetFileName(zipBaumEintrag.Name))
                            End Select
                        End If
                    Next
                    ' Temp Ordner zum späteren Löschen vormerken:
                    ImportRes.ExtractedZipPathsToDelete.Add(TempOrdner)
                End Using

                Return ImportRes
            Case ".reze", ".rez"
                importfileHandler = New ImportReze(datei)
            Case ".rip"
                importfileHandler = New ImportRIP(datei, RKMMKategorienImportieren, ersetzeSonderzeichen)
            Case ".rbk"
                importfileHandler = New ImportRBK(datei, RKMMKategorienImportieren, ersetzeSonderzeichen)
            Case ".xml"
                ' XML is tried as RecipeML first and, if IsValidFile rejects it, read as Vineta.
                importfileHandler = New ImportRecipeML(datei, RKMMKategorienImportieren, ersetzeSonderzeichen)
                ' Abfage auf Validität hat sich als Unsauber erwiesen.
                If Not CType(importfileHandler, ImportRecipeML).IsValidFile Then
                    importfileHandler = New ImportVineta(datei, RKMMKategorienImportieren, ersetzeSonderzeichen)
                End If
            Case ".mxp"
                importfileHandler = New ImportMXP(datei, ersetzeSonderzeichen)
            Case Else
                importfileHandler = New ImportRKMM(datei, programmSprache, RKMMKategorienImportieren, ersetzeSonderzeichen)
        End Select
        ' Only ImportException is caught: its message is recorded as "file: message" and the file
        ' name is not listed. Any other exception propagates to the caller.
        Try
            importfileHandler.ImportFile(cookbook)
            ImportRes.DateiNamen.Add(IO.Path.GetFileName(datei))
        Catch e As ImportException
            ImportRes.Fehler += IO.Path.GetFileName(datei) & ": " & e.Message & Environment.NewLine
        End Try
        Return ImportRes
    End Function

    ''' <summary>
    ''' Liefert den Ordnerpfad eines Zip-Eintrags
    ''' </summary>
    ''' <param name="file"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetZipDirectoryName(ByVal file As String) As String
        ' Only "/" counts as a separator: "a/b/c.jpg" gives "a/b", and "c.jpg" gives an empty
        ' string.
        Dim pos = file.LastIndexOf("/")
        If pos = -1 Then Return String.Empty
        Return file.Substring(0, pos)
    End Function
    ''' <summary>
    ''' Entpackt alles aus der Zip in den Path als "DateiName"
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="name"></param>
    ''' <param name="TempOrdner"></param>
    ''' <remarks></remarks>
    Private Shared Sub ExtractfromZip(s As IO.Stream, name As String, TempOrdner As String)
        ' The base gets a trailing separator so the prefix check cannot accept a sibling folder
        ' such as "..._45x" for base "..._45". Entries whose resolved path lies outside the base,
        ' e.g. through "..", are skipped without error.
        Dim BasisPfad = Path.GetFullPath(TempOrdner)
        If Not BasisPfad.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            BasisPfad &= Path.DirectorySeparatorChar
        End If
        Dim ZielPfad = Path.GetFullPath(Path.Combine(BasisPfad, name))
        ' Nur Einträge innerhalb des Temp-Ordners entpacken
        If Not ZielPfad.StartsWith(BasisPfad, StringComparison.OrdinalIgnoreCase) Then Return
        ' Creates the entry's subfolders inside the temp folder as needed.
        Directory.CreateDirectory(Path.GetDirectoryName(ZielPfad))

        Using FileStream = File.Create(ZielPfad)
            Dim Size As Integer
            ' VB array bounds are upper indices, so this buffer holds 2049 bytes; the loop copies
            ' until Read returns 0.
            Dim Buffer(2 * 1024) As Byte
            Do
                Size = s.Read(Buffer, 0, Buffer.Length)
                If Size <= 0 Then Exit Do
                FileStream.Write(Buffer, 0, Size)
            Loop
        End Using
    End Sub


End Class
