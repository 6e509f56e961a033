' Runs one server refresh as a background job. DoWork asks the server for the recipe list relative
' to the local sync version and parses it into a KochbuchServerData. Completed folds that data
' into the local cookbook inside one database transaction and a nested pair of
' BeginChanges/EndChanges. The data is applied in this order: categories, category deletions,
' category order, recipe deletions, recipes and picture rows. Locally changed recipes are merged
' against a cached base version, or stored as conflicts when merging is impossible. The local sync
' version is advanced only after commit, and then the refresh-complete and new-conflict events are
' raised.
Imports System.ComponentModel

''' <summary>
''' Background-Task für Aktualisieren vom Server
''' </summary>
Friend Class RefreshJob
   Inherits ServerJob

   Public Sub New(server As KochbuchServer.KochbuchServerInnerAccess, kdata As KochbuchData)
      ' Requires login and uses priority 10; picture uploads use 4 and registration uses 30.
      MyBase.New(server, kdata, True, 10)
   End Sub

   ''' <summary>
   ''' Runs on the worker thread and leaves either a parsed KochbuchServerData or Nothing in
   ''' e.Result for Completed.
   ''' </summary>
   Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
      Trace.TraceInformation("Get and open recipe list from server")
      If e.Cancel Then
         Return
      End If
      ' A Nothing stream gives a Nothing result, which Completed handles the same way as "no new
      ' version".
      Dim stream = server.ServerAPI.HoleRezeptListe(kdata.Sync.Version)
      If stream Is Nothing Then
         e.Result = Nothing
         Return
      End If
      Dim data As New KochbuchServerData
      data.RezepteServerÖffnen(stream)
      ' The placeholders are not in argument order: {6} is deleted recipes and {5} is pictures.
      Trace.TraceInformation("Read {0} recipes, {6} deleted recipes, {1} categories, {2} deleted categories, {5} pictures (version {3} to version {4})",
                             data.Rezepte.Count, data.Kategorien.Count, data.GelöschteKategorien.Count, kdata.Sync.Version, data.SyncVersion, data.Bilder.Count, data.GelöschteRezepte.Count)
      e.Result = data
   End Sub

   ''' <summary>
   ''' Every exit path ends in MyBase.Completed, which clears the busy flag. If an exception escapes
   ''' the Try, the events at the end are not raised.
   ''' </summary>
   Protected Overrides Sub Completed(sender As Object, e As RunWorkerCompletedEventArgs)
      'Error
      If CheckError(e.Error) Then
         ' CheckError has already triggered a login or network check, depending on the exception
         ' type.
         Trace.TraceError("Error getting new recipes from server: {0}", e.Error.Message)
         MyBase.Completed(sender, e)
         Return
      End If

      'Abgebrochen
      If IsCancelled OrElse e.Cancelled Then
         Trace.TraceInformation("Get and open recipe list from server cancelled")
         MyBase.Completed(sender, e)
         Return
      End If

      'Abgeschlossen
      Dim data = DirectCast(e.Result, KochbuchServerData)
      ' For example, if the local version is 5 and the server also reports 5, nothing is applied,
      ' but the refresh still counts as successful.
      If data Is Nothing OrElse kdata.Sync.Version = data.SyncVersion Then
         server.pub.LastSuccessfulRefresh = Date.UtcNow
         Trace.TraceInformation("No new version available")
         server.RaiseRefreshComplete()
         MyBase.Completed(sender, e)
         Return
      End If

      Trace.TraceInformation("Refresh cookbook with recipes from server")
      ' Raised only when server data will actually be applied.
      server.RaiseBeforeRefresh()

      'Synchronisieren abschließen
      Dim haveNewConflict As Boolean = False
      ' This outer bracket is always closed in Finally, even when the transaction or a merge
      ' throws.
      kdata.BeginChanges()
      ' Set when a conflicted recipe has no cached base version, so older versions are downloaded
      ' after the commit.
      Dim needOldVersions As Boolean
      ' Set while the inner BeginChanges below has no EndChanges yet.
      Dim innerChanges As Boolean
      Try
         ' Sync.Version is advanced only after Commit. If anything throws before that, the old
         ' version stays and the next refresh asks for the same changes again.
         Using trans = server.db.BeginTransaction()
            server.db.SetCurrentSyncVersion(kdata.Sync.Version, data.SyncVersion)

            kdata.BeginChanges()
            innerChanges = True
            ' New categories are collected here and added only after the server deletions are
            ' processed.
            Dim newCategories As New List(Of Kategorie)

            'Neue und geänderte Kategorien hinzufügen
            For Each serverKategorie In data.Kategorien
               server.db.AddKategorieToCache(serverKategorie)

               Dim localCategory = kdata.FindCategoryByUid(serverKategorie.Uid)
               ' An unknown category is added unless its Uid is listed in
               ' Sync.GelöschteKategorien.
               If localCategory Is Nothing Then
                  'neue kategorie
                  If Not kdata.Sync.GelöschteKategorien.Contains(serverKategorie.Uid) Then
                     newCategories.Add(serverKategorie)
                  End If
               Else
                  ' A locally modified category is merged with the cached copy for the current
                  ' sync version. The result stays Modified only if it differs from that base.
                  ' Without a cached base, the server copy replaces the local one unmerged.
                  If localCategory.Modified Then
                     Dim oldCategory = server.db.GetKategorieFromCache(serverKategorie.Uid, kdata.Sync.Version)
                     If oldCategory IsNot Nothing Then
                        serverKategorie = MergeRezept.MergeKategorie(oldCategory, localCategory, serverKategorie)
                        serverKategorie.Modified = Not oldCategory.IsContentEqual(serverKategorie)
                     End If
                  End If
                  kdata.ReplaceCategory(localCategory.Key, serverKategorie, False)
                  server.pub.PushLater(False)
               End If
            Next

            'Kategorien löschen
            For Each kat In data.GelöschteKategorien
               Dim localCategory = kdata.FindCategoryByUid(kat)
               If localCategory Is Nothing Then
                  ' If the category is not present locally, its entry in the local deleted list is
                  ' no longer needed.
                  kdata.Sync.GelöschteKategorien.Remove(kat)
               Else
                  kdata.RemoveCategory(localCategory.Key, False)
               End If
               server.db.RemoveKategorieFromCache(kat)
            Next

            'Temporäre Kategorien dem kdata hinzufügen
            For Each kat In newCategories
               kdata.AddNewCategory(kat.Name, kat.Uid, kat.Beschreibung)
            Next

            'Kategorienreihenfolge setzen
            If data.KategorienReihenfolge.Count > 1 AndAlso Not Merge.AreListsEqual(server.db.GetKategorienSequence(-1), data.KategorienReihenfolge) Then
               Dim i As Integer = 0
               For Each uid In data.KategorienReihenfolge
                  Dim kat = kdata.FindCategoryByUid(uid)
                  If kat IsNot Nothing Then
                     kdata.MoveCategory(kat.Key, i)
                     i += 1
                  End If
               Next
            End If

            'Rezepte löschen
            For Each rezeptUid In data.GelöschteRezepte
               Dim localRezept = kdata.FindRezeptByUid(rezeptUid)
               If localRezept IsNot Nothing Then
                  kdata.RemoveRecipe(localRezept.Key, False)
               End If
               ' Any stored conflict for the deleted recipe is resolved, and its cached versions
               ' are removed.
               server.db.ResolveConflict(rezeptUid)
               server.db.RemoveRezeptFromCache(rezeptUid)
            Next

            'Rezepte analysieren
            Dim lokaleRezepte = MakeDictionary(kdata.Rezepte.Values)
            For Each tmp In data.Rezepte
               'Rezept zu lokaler klasse konvertiern
               Dim serverRezept = kdata.ConvertServerRezeptToLocal(tmp)

               'existierendes rezept finden und vergleichen
               Dim lokalesRezept = kdata.FindRezeptByUid(tmp.Uid)
               If lokalesRezept Is Nothing Then
                  ' A recipe deleted locally is cached but not re-added.
                  If kdata.Sync.GelöschteRezepte.Contains(tmp.Uid) Then
                     'wurde gelöscht, daher nicht hinzufügen
                     server.db.AddRezeptToCache(tmp)
                     Continue For
                  End If
                  ' A local recipe with identical content adopts the server Uid and counts as
                  ' unmodified. It becomes Modified only if merging adds categories or pictures.
                  If lokaleRezepte.TryGetValue(serverRezept.GetRezeptInhalt, lokalesRezept) Then
                     lokalesRezept.Modified = False
                     lokalesRezept.uUid = serverRezept.Uid

                     'Kategorien vereinen
                     Dim c = lokalesRezept.Kategorien.Count
                     For Each kategorie In serverRezept.Kategorien
                        lokalesRezept.Kategorien.Add(kategorie)
                     Next
                     ' Modified is set only when the category count grew while the server
                     ' categories were being added.
                     If lokalesRezept.Kategorien.Count <> c Then
                        lokalesRezept.Modified = True
                     End If

                     'Bilder vereinen
                     For Each Bild In serverRezept.Bilder
                        If Not lokalesRezept.Bilder.Contains(Bild) Then
                           lokalesRezept.Bilder.Add(Bild)
                           lokalesRezept.Modified = True
                        End If
                     Next
                  Else
                     'neues rezept
                     server.db.AddRezeptToCache(tmp)
                     ' The new recipe keeps the server Uid, so later refreshes find it by
                     ' FindRezeptByUid.
                     kdata.AddNewRecipeKeepUid(serverRezept)
                  End If
               Else
                  Dim conflict = server.db.GetRezeptConflict(serverRezept.Uid)
                  ' Only an unmodified recipe with no stored conflict is simply replaced.
                  If Not lokalesRezept.Modified AndAlso conflict Is Nothing Then
                     'neue version vom server ersetzen
                     server.db.AddRezeptToCache(tmp)
                     kdata.ReplaceRezept(lokalesRezept.Key, serverRezept, False)
                  Else
                     'rezept wurde verändert
                     Trace.TraceInformation("Refreshed recipe from server also changed locally -> merging")
                     Dim baseVersion As Long
                     Dim baseRecipe As RezeptUid
                     ' With a stored conflict, the merge base is the version that caused it.
                     ' Otherwise it is the newest cached server copy.
                     If conflict IsNot Nothing Then
                        'Use the version that produced the conflict as the old version
                        baseVersion = conflict.VersionOrigin
                        baseRecipe = server.db.GetRezeptFromCache(serverRezept.Uid, baseVersion)
                     Else
                        baseVersion = kdata.Sync.Version
                        'Just take the latest version from the server
                        baseRecipe = server.db.GetRezeptFromCache(serverRezept.Uid)
                     End If

                     ' The server copy is cached only after the base lookup. Done earlier, the
                     ' latest-version lookup would return this server copy as the base.
                     server.db.AddRezeptToCache(tmp)

                     'Try to merge, if old version not available, save conflict
                     If baseRecipe Is Nothing Then
                        Trace.TraceWarning("Old version {0} of recipe {1} not found in local cache, saving mergeconflict for later", baseVersion, serverRezept.Uid)

                        needOldVersions = True
                        server.db.AddConflictedRezept(serverRezept.Uid, baseVersion)
                        haveNewConflict = True
                     Else
                        Trace.TraceInformation("Found old version {0} of recipe {1} in local cache", baseVersion, serverRezept.Uid)
                        Try
                           Trace.TraceInformation("Trying to merge")
                           ' This is a three-way merge of the base, local and server copies. The
                           ' result stays Modified if the server copy was Modified or if the merge
                           ' differs from it, so local edits are pushed again.
                           Dim r = MergeRezept.MergeRezept(kdata.ConvertServerRezeptToLocal(baseRecipe), lokalesRezept, serverRezept, False)
                           r.Modified = serverRezept.Modified OrElse Not r.IsContentEqual(serverRezept)
                           server.pub.ResolveRecipeConflict(lokalesRezept.Key, r)
                           Trace.TraceInformation("Merge successfull")
                        Catch ex As MergeException
                           Trace.TraceInformation("Merge failed, saving mergeconflict for later")
                           ' The base is re-cached under its version, so the stored conflict can
                           ' still be resolved later.
                           server.db.AddRezeptToCache(baseRecipe, baseVersion)

                           server.db.AddConflictedRezept(serverRezept.Uid, baseVersion)
                           haveNewConflict = True
                        End Try
                     End If
                  End If
               End If
            Next
            ' Stored on every applied refresh, so the next order comparison uses this sequence.
            server.db.SetKategorienSequence(data.KategorienReihenfolge)

            'Bilder eintragen
            For Each Bild In data.Bilder
               ' Each picture row is handled in one of three ways. An unknown picture is added. A
               ' changed hash marks it for download. The same hash on a thumbnail-only row marks
               ' it for a full download.
               Dim bnew = server.db.GetBild(Bild.Dateiname)
               If bnew Is Nothing Then
                  server.db.AddBild(Bild)

               ElseIf Bild.Hash <> bnew.Hash Then
                  bnew.NeedDownload = BildServerState.Needed
                  bnew.Hash = Bild.Hash
                  server.db.UpdateBild(bnew)

               ElseIf bnew.IsThumb Then
                  bnew.NeedDownload = BildServerState.Needed
                  server.db.UpdateBild(bnew)
               End If
            Next

            ' Inner EndChanges before commit; the outer one runs in Finally, and so does the inner
            ' one when the merge throws.
            kdata.EndChanges()
            ' The flag is cleared before Commit, so Finally does not end the inner bracket a
            ' second time.
            innerChanges = False
            trans.Commit()
         End Using

         ' Reached only after a successful Commit.
         If needOldVersions Then
            server.pub.DownloadOldRezeptVersionsForMerging()
         End If

         server.pub.DownloadPicture()

         ' Advanced last, so every earlier step is retried if something before it fails.
         kdata.Sync.Version = data.SyncVersion
         server.pub.LastSuccessfulRefresh = Date.UtcNow
      Finally
         If innerChanges Then kdata.EndChanges()
         kdata.EndChanges()
      End Try

      Trace.TraceInformation("Refresh completed")
      server.RaiseRefreshComplete()
      If haveNewConflict Then
         server.RaiseNewConflict()
      End If
      MyBase.Completed(sender, e)
   End Sub

   ''' <summary>
   ''' Keys recipes without a Uid (Uid = 0) by their content text. When several recipes have the
   ''' same content, the first one wins. Recipes that already have a Uid are left out.
   ''' </summary>
   Private Shared Function MakeDictionary(rezepte As ICollection(Of Rezept)) As Dictionary(Of String, Rezept)
      Dim dic As New Dictionary(Of String, Rezept)(rezepte.Count)

      For Each x In rezepte
         If x.Uid = 0 Then
            Dim s = x.GetRezeptInhalt()
            If Not dic.ContainsKey(s) Then
               dic.Add(s, x)
            End If
         End If
      Next

      Return dic
   End Function

   ''' <summary>
   ''' Any two RefreshJob instances compare equal; an object of any other exact type, including a
   ''' subclass, does not.
   ''' </summary>
   Public Overrides Function Equals(obj As Object) As Boolean
      If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
         Return False
      End If
      Return True
   End Function

End Class
