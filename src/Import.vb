''' <summary>
''' Merges recipes, categories and menus from a separately loaded KochbuchData into the open
''' cookbook of a KochbuchManager. Importieren builds two lookup dictionaries over the existing
''' recipes and can let the view narrow the import to chosen recipes. For each recipe it then uses
''' FindeVorhandenesRezept to find a match and ImportiereRezept to copy the recipe, its categories
''' and its pictures in. Keys of added or matched recipes are recorded so that menu entries can be
''' repointed before menus with new names are appended. SetzeHashs must run before
''' FindeVorhandenesRezept, which reads both dictionaries, and all cookbook changes run between
''' BeginChanges and EndChanges.
''' </summary>
Public Class Import

    Private RezepteHash As Dictionary(Of String, Rezept)
    Private RezepteNamenHash As Dictionary(Of String, Rezept)
    ''' <summary>
    ''' Holds the conflict choice the user asked to reuse; once set, later name conflicts are
    ''' resolved without asking. Being a field, it persists across calls on the same instance.
    ''' </summary>
    Private ImportStandardResult As IView.ImportConflictOptions?
    Private ReadOnly kochbuch As KochbuchManager
    Private ReadOnly mainView As IView
    Private ReadOnly kochbuchBilderPfad As String

    Public Sub New(ByVal kochbuch As KochbuchManager, ByVal kochbuchBilderPfad As String, ByVal mainView As IView)
        Me.kochbuch = kochbuch
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.mainView = mainView
    End Sub

    ''' <summary>
    ''' Indexes the current recipes by content string and by name, with capacity preset to the
    ''' recipe count. With duplicate keys the first recipe enumerated wins, so later duplicates are
    ''' never returned by FindeVorhandenesRezept.
    ''' </summary>
    Private Sub SetzeHashs()
        RezepteHash = New Dictionary(Of String, Rezept)(kochbuch.Data.Rezepte.Count)
        RezepteNamenHash = New Dictionary(Of String, Rezept)(kochbuch.Data.Rezepte.Count)

        For Each Rezept As Rezept In kochbuch.Data.Rezepte.Values
            Dim s = Rezept.GetRezeptInhalt
            If Not RezepteHash.ContainsKey(s) Then RezepteHash.Add(s, Rezept)
            If Not RezepteNamenHash.ContainsKey(Rezept.Name) Then RezepteNamenHash.Add(Rezept.Name, Rezept)
        Next
    End Sub

    Private Sub ReleaseHashs()
        ' Clears and drops both dictionaries; a later Importieren rebuilds them through
        ' SetzeHashs.
        If RezepteHash IsNot Nothing Then
            RezepteHash.Clear()
            RezepteHash = Nothing
        End If
        If RezepteNamenHash IsNot Nothing Then
            RezepteNamenHash.Clear()
            RezepteNamenHash = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the view's selection dialog is cancelled, otherwise the counts and keys
    ''' of what was imported. Without a view every recipe and menu is taken and name conflicts
    ''' default to Overwrite.
    ''' </summary>
    Public Function Importieren(ByVal importSpeicherung As KochbuchData, Optional ByVal importErrorMessages As String = "") As ImportResult
        ' Hash aufbauen, der schnelle Suchfunktionen ermöglicht
        ' (wird beim Import sehr oft verwendet)
        SetzeHashs()

        If mainView IsNot Nothing Then
            ' The tuple carries the selected recipe keys (Item1), the selected category keys
            ' (Item2) and whether to take the menus (Item3); the current-recipe dictionaries and
            ' the error text are handed to the view as well.
            Dim selectedRecipes = mainView.UserSelectImportRecipes(importSpeicherung, RezepteHash, RezepteNamenHash, importErrorMessages)
            If selectedRecipes Is Nothing Then Return Nothing

            ' Reduced ImportSpeicherung mit ausgewählten Rezepten
            Dim ImportSpeicherung2 = New KochbuchData()
            ' A chosen category is copied only if at least one chosen recipe uses it: e.g. with
            ' categories {1,2} chosen and the only chosen recipe listing {2,3}, just category 2 is
            ' taken.
            Dim selectedCategories = New HashSet(Of Integer)
            For Each i In selectedRecipes.Item1
                Dim recipe = importSpeicherung.FindRezeptByKey(i)
                If recipe IsNot Nothing Then
                    ImportSpeicherung2.AddRecipe(recipe)
                    For Each kategorieKey In recipe.Kategorien
                        selectedCategories.Add(kategorieKey)
                    Next
                End If
            Next
            For Each kategorieKey In selectedRecipes.Item2
                If selectedCategories.Contains(kategorieKey) Then
                    ImportSpeicherung2.AddCategory(importSpeicherung.FindCategoryByKey(kategorieKey))
                End If
            Next
            If selectedRecipes.Item3 Then
                ImportSpeicherung2.Menüs.AddRange(importSpeicherung.Menüs)
            End If
            ' From here on the parameter refers to the reduced set, so the counts and menus below
            ' reflect only the selection.
            importSpeicherung = ImportSpeicherung2
        End If

        ' Platzhalter für neu importierte Rezepte 
        ' (bei Konflikten kann es dann Rezepte geben, die Rezepte aus der Import-Datei ersetzen wollen)
        Dim returnRes = New ImportResult
        ' Hash mit alten und neuen Rezept-Keys
        Dim newKeyDict = New Dictionary(Of Integer, Integer)
        ' Import durchführen
        kochbuch.Data.BeginChanges()
        Try
            ' einzelne Rezepte importieren
            For Each ImportRezept In importSpeicherung.Rezepte.Values
                Dim newKey As Integer
                ' Counted before conflict handling, so pictures of ignored recipes are included in
                ' the total.
                returnRes.BilderCountGesamt += ImportRezept.Bilder.Count

                ' Yields a recipe with identical content (possibly under another name), a
                ' same-named one, or Nothing for a new recipe.
                Dim ZielRezept = FindeVorhandenesRezept(ImportRezept)
                Dim ZielRezCont = False

                ' Das ImportRezept in ZielRezept importieren
                If ZielRezept IsNot Nothing Then
                    'Rezept-Inhalt ist identisch -> kein Import notwendig.
                    If ZielRezept.GetRezeptInhalt = ImportRezept.GetRezeptInhalt Then
                        ' Identical recipes still pass through ImportiereRezept, which keeps the
                        ' existing key and merges categories and pictures, but they are not listed
                        ' as imported.
                        ZielRezCont = True
                    Else
                        ' namens- aber nicht inhaltsgleich : Konflikt:
                        Dim res As IView.ImportConflictOptions
                        ' A remembered choice skips the dialog; the view's Item1 says whether
                        ' Item2 should be reused for all later conflicts.
                        If Not ImportStandardResult.HasValue Then
                            If mainView Is Nothing Then
                                res = IView.ImportConflictOptions.Overwrite
                            Else
                                With mainView.AskUserImportConflictChoice(ZielRezept, ImportRezept)
                                    res = .Item2
                                    If .Item1 Then
                                        ImportStandardResult = res
                                    End If
                                End With
                            End If
                        Else
                            res = ImportStandardResult.Value
                        End If

                        Select Case res
                            ' Ignored recipes get no entry in newKeyDict, so menu items pointing
                            ' at them keep their key from the import file.
                            Case IView.ImportConflictOptions.Ignore
                                ' ignorieren
                                Continue For
                            ' Clearing the target makes ImportiereRezept add a separate recipe
                            ' with a fresh key.
                            Case IView.ImportConflictOptions.AsNew
                                ' als neu importieren:
                                ZielRezept = Nothing
                            Case IView.ImportConflictOptions.Overwrite
                                ' überschreiben
                        End Select
                    End If
                End If

                ' ImportiereRezept sets newKey to the existing key when overwriting or merging,
                ' otherwise to the newly assigned key.
                returnRes.BilderCount += ImportiereRezept(ImportRezept, ZielRezept, importSpeicherung.Kategorien, newKey)
                ' Only the first mapping for an import key is kept.
                If Not newKeyDict.ContainsKey(ImportRezept.Key) Then newKeyDict.Add(ImportRezept.Key, newKey)

                'Protokoll schreiben
                If Not ZielRezCont Then
                    returnRes.AppendRezept(ImportRezept.Name)
                    returnRes.ImportRezeptKeys.Add(newKey)
                    returnRes.RezepteCount += 1
                End If
            Next
            ' Counts every recipe of the possibly reduced import, including ignored and unchanged
            ' ones.
            returnRes.RezepteCountGesamt = importSpeicherung.Rezepte.Count

            ' neue Rezept-Keys in Menüs eintragen
            For Each Menü In importSpeicherung.Menüs
                For Each Menüpunkt In Menü.Menüpunkte
                    For Each Rezept In Menüpunkt.Rezepte
                        Dim newKey As Integer
                        ' Keys are rewritten in place on the import's menu objects; keys without a
                        ' mapping are left as they were.
                        If newKeyDict.TryGetValue(Rezept.Key, newKey) Then
                            Rezept.Key = newKey
                        End If
                    Next
                Next
            Next
            returnRes.MenüsCountGesamt = importSpeicherung.Menüs.Count


            ' Menüs übernehmen, die noch nicht vorhanden sind
            For Each ImportMenü In importSpeicherung.Menüs
                '  Menü gleich Name ist schon vorhanden, überspringen:
                Dim MenüÜberspringen = False
                ' Menus are matched by name only: an existing menu with the same name blocks the
                ' import menu entirely, even if their contents differ.
                For Each ZielMenü In kochbuch.Data.Menüs
                    If ImportMenü.Name = ZielMenü.Name Then
                        MenüÜberspringen = True
                        Exit For
                    End If
                Next
                ' Importieren
                If Not MenüÜberspringen Then
                    kochbuch.Data.Menüs.Add(ImportMenü)
                    returnRes.MenüsCount += 1
                End If
            Next
        Finally
            ' EndChanges runs even when an exception escapes the import loop.
            kochbuch.Data.EndChanges()
        End Try
        ' Marks the cookbook as unsaved only if a recipe, menu or picture was taken over.
        If returnRes.RezepteCount > 0 OrElse returnRes.MenüsCount > 0 OrElse returnRes.BilderCount > 0 Then
            kochbuch.Data.Gespeichert = False
        End If
        ReleaseHashs()
        Return returnRes
    End Function

    ''' <summary>
    ''' Example: importing "Suppe" with content X while the cookbook holds "Suppe" with content Y
    ''' and "Brühe" with content X returns "Brühe", so Importieren sees identical content and raises
    ''' no conflict. Without a content match the same-named "Suppe" is returned and a conflict
    ''' follows.
    ''' </summary>
    Private Function FindeVorhandenesRezept(Rezept As Rezept) As Rezept
        ' zuerst nach identischem Namen suchen
        '   wenn keines vorhanden: >> Nothing
        ' sonst:
        '   nach identischem Inhalt (bis auf Bilder) suchen:
        '   wenn identisch: >> Rezept
        '   sonst:
        '       nach gleichem Inhalt suchen (Namen ignorieren)
        '       wenn leer: >> Nothing 
        '       sonst: >> Rezept    

        Dim ZielRezept As Rezept = Nothing
        ' zuerst nach identischem Namen suchen
        If Not RezepteNamenHash.TryGetValue(Rezept.Name, ZielRezept) Then
            Return Nothing ' wenn keines vorhanden dann Nothing zurückgeben
        End If

        ' Identischen Rezeptinhalt suchen
        Dim ZielRezeptInhaltsgleich As Rezept = Nothing
        If RezepteHash.TryGetValue(Rezept.GetRezeptInhalt, ZielRezeptInhaltsgleich) Then
            ' wenn identisch dann diese nehmen
            Return ZielRezeptInhaltsgleich
        Else
            ' For an unnamed recipe without a content match, Nothing is returned even if an
            ' unnamed recipe exists, so it is added as new.
            If String.IsNullOrEmpty(Rezept.Name) Then
                ' neues, inhaltsgleiches, namenloses Rezept erstellen
                Return Nothing
            Else
                Return ZielRezept
            End If
        End If
    End Function
    ''' <summary>
    ''' Copies one import recipe into the cookbook, either as a new recipe or onto
    ''' rezeptÜberschreiben, and returns how many picture files were copied. Categories are
    ''' re-created by name, pictures are copied in, and newKey receives the key the recipe ends up
    ''' under.
    ''' </summary>
    Private Function ImportiereRezept(importRezept As Rezept, rezeptÜberschreiben As Rezept,
                                      Kategorien As Kategorien, ByRef newKey As Integer) As Integer
        ' essenziell
        Dim newRez = importRezept.Clone
        ' The clone's category keys belong to the import file, so they are cleared and rebuilt
        ' below.
        newRez.Kategorien.Clear()

        ' Kategorien
        For Each key In importRezept.Kategorien
            ' Import keys missing from the import's category list are dropped. AddNewCategory
            ' receives the trimmed name and description, and its return value is stored as the
            ' recipe's category.
            Dim Index = Kategorien.IndexOfKey(key)
            If Index > -1 Then
                Dim res = Kategorien(Index)
                newRez.Kategorien.Add(kochbuch.Data.AddNewCategory(res.Name.Trim, res.Beschreibung.Trim))
            End If
        Next
        ' Kategorien der Original Rezeptes hinzufügen wenn Import existier
        If (rezeptÜberschreiben IsNot Nothing) Then
            ' When overwriting, the existing recipe's categories are merged in without duplicates,
            ' so none are lost.
            For Each key In rezeptÜberschreiben.Kategorien
                If Not newRez.Kategorien.Contains(key) Then newRez.Kategorien.Add(key)
            Next
        End If

        ' Bilder
        Dim kopierteBilder = 0
        Dim ImPfad = String.Empty
        Dim ImThumbPfad = String.Empty
        If importRezept.Bilder.Count > 0 Then
            ' The folder of the first import picture serves as the source folder for all pictures,
            ' with its "thumb" subfolder as fallback.
            ImPfad = IO.Path.GetDirectoryName(importRezept.Bilder(0))
            ImThumbPfad = IO.Path.Combine(ImPfad, "thumb")
        End If
        Dim p = New List(Of String)(importRezept.Bilder.Count)
        ' Bilder des Originals übernehmen. (direkt hinzufügen)
        If rezeptÜberschreiben IsNot Nothing Then
            ' Each picture of the existing recipe is looked up by name in the import folder, then
            ' in its thumb folder. A copy error drops that picture, and if neither file exists the
            ' bare name is kept.
            For Each Bild In rezeptÜberschreiben.Bilder
                ' check first if normal Image Exists
                Dim BildPath = IO.Path.Combine(ImPfad, Bild)
                If IO.File.Exists(BildPath) Then
                    Try
                        kochbuch.AddPicture(BildPath, p, -1)
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If
                ' then Check if Thumb Image exists.
                BildPath = IO.Path.Combine(ImThumbPfad, Bild)
                If IO.File.Exists(BildPath) Then
                    Try
                        Dim imageName = kochbuch.AddThumbPictureToFolder(BildPath)
                        If imageName IsNot Nothing Then
                            p.Add(imageName)
                        End If
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If
                ' No File with this name Found use the loaded Image
                p.Add(Bild)
            Next
        End If
        ' Bilder des Imports übernehmen
        For Each Bild In importRezept.Bilder
            Dim name = IO.Path.GetFileName(Bild)
            ' Import pictures whose file name the overwritten recipe already has are skipped.
            ' Files inside a "thumb" folder go through AddThumbPictureToFolder. Missing files keep
            ' only their name. kopierteBilder counts successful copies only.
            If rezeptÜberschreiben Is Nothing OrElse rezeptÜberschreiben.Bilder.IndexOf(name) = -1 Then
                ' Datei Existiert prüfen und ist nicht aus dem Thumb-Order Copy.
                If IO.File.Exists(Bild) AndAlso IO.Path.GetFileName(IO.Path.GetDirectoryName(Bild)) <> "thumb" Then
                    ' A file counts as a thumbnail only when its immediate parent folder is named
                    ' exactly "thumb".
                    Try
                        kochbuch.AddPicture(Bild, p, -1)
                        kopierteBilder += 1
                    Catch
                    End Try
                ElseIf IO.File.Exists(Bild) Then
                    Try
                        Dim res = kochbuch.AddThumbPictureToFolder(Bild)
                        If res IsNot Nothing Then
                            p.Add(res)
                            kopierteBilder += 1
                        End If
                    Catch
                    End Try
                Else
                    p.Add(name)
                End If
            End If
        Next
        ' The clone's picture list is replaced wholesale by the collected names: existing pictures
        ' first, then imported ones.
        newRez.Bilder.Clear()
        newRez.Bilder.AddRange(p)
        ' Rezept eintragen
        If rezeptÜberschreiben IsNot Nothing Then
            newKey = rezeptÜberschreiben.Key
            ' An unchanged recipe is not replaced, so merging identical content leaves the stored
            ' recipe as it is; only categories created through AddNewCategory remain.
            If Not newRez.IsContentEqual(rezeptÜberschreiben) Then
                newRez.Modified = True
                kochbuch.Data.ReplaceRezept(rezeptÜberschreiben.Key, newRez)
            End If
        Else
            newKey = kochbuch.Data.AddNewRecipe(newRez).Key
        End If
        Return kopierteBilder
    End Function
End Class
