' Uploads local changes to the server in batches and stores what the server accepted in the local
' cache. StartJob takes a snapshot into kbServer: deleted uids move out of kdata.Sync, new or
' modified categories and recipes are copied with their Modified flags cleared, and the category
' order is attached only when it changed. DoWork sends the snapshot. On any failure Completed
' restores flags and deletions through ResetModifiedFlag; on success it maps the server's new ids
' onto local items, writes everything in one SQLite transaction and then advances
' kdata.Sync.Version. When a batch limit held changes back, another push follows.
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports ValdaVio.KochbuchLib.ServerAPI
Imports Mono.Data.Sqlite

Friend Class PushJob
	Inherits ServerJob

    Private kbServer As KochbuchServerData
    ''' <summary>
    ''' Category order as sent, with -Key standing for each new category until Completed swaps in
    ''' its server uid.
    ''' </summary>
    Private kategorienUids As List(Of Long)
    ''' <summary>
    ''' Set when a batch limit left changes behind; a successful Completed then starts another push.
    ''' </summary>
    Private moreToPush As Boolean
    Private Const MAX_CATEGORIES_UPLOAD As Integer = 100
    Private Const MAX_RECIPIES_UPLOAD As Integer = 100

    Public Sub New(ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, True, 7)
    End Sub
    Public Overrides Sub StartJob()
        Trace.TraceInformation("Saving data to push to server")

        ' A disabled push reports failure through PushCompleted without starting the work.
        If server.pub.PushDisabled Then
            Trace.TraceInformation("Syncro has expired")
            server.RaisePushCompleted(False)
            Return
        End If

        kbServer = New KochbuchServerData

        kbServer.SyncVersion = kdata.Sync.Version
        ' The local lists are emptied once copied; ResetModifiedFlag puts the uids back if the
        ' push fails.
        kbServer.GelöschteKategorien = New List(Of Long)(kdata.Sync.GelöschteKategorien)
        kdata.Sync.GelöschteKategorien.Clear()
        kbServer.GelöschteRezepte = New List(Of Long)(kdata.Sync.GelöschteRezepte)
        kdata.Sync.GelöschteRezepte.Clear()

        Dim newCats As Integer
        kbServer.Kategorien = New List(Of Kategorie)
        kategorienUids = New List(Of Long)
        For Each k In kdata.Kategorien
            ' A new category has no Uid yet, so its negated key holds its place, e.g. key 5
            ' becomes -5; after the cap is reached new categories are left out of the order.
            If k.Uid = 0 Then
                If kbServer.Kategorien.Count < MAX_CATEGORIES_UPLOAD Then _
                kategorienUids.Add(-1 * k.Key)
            Else
                kategorienUids.Add(k.Uid)
            End If
            ' Known categories upload only when modified, new ones always, up to 100 per push.
            If Not k.Modified AndAlso k.Uid <> 0 Then Continue For

            If kbServer.Kategorien.Count >= MAX_CATEGORIES_UPLOAD Then Continue For

            If k.Uid = 0 Then newCats += 1
            k.Modified = False
            kbServer.Kategorien.Add(k.Clone)
        Next

        ' The order is sent only when it differs from the cached order at the current sync
        ' version.
        Dim listLocal As List(Of Long) = server.db.GetKategorienSequence(kbServer.SyncVersion)
        If Not Merge.AreListsEqual(listLocal, kategorienUids) Then
            kbServer.KategorienReihenfolge = kategorienUids
        End If

        Dim newRec As Integer
        kbServer.Rezepte = New List(Of RezeptUid)
        ' With the category batch full no recipes are sent, and moreToPush schedules another push.
        If kbServer.Kategorien.Count < MAX_CATEGORIES_UPLOAD Then
            For Each r In kdata.Rezepte.Values
                ' Known recipes are skipped when unmodified or while a stored conflict exists for
                ' them; new ones (Uid 0) are always taken.
                If r.Uid <> 0 AndAlso (Not r.Modified OrElse server.db.GetRezeptConflict(r.Uid) IsNot Nothing) Then Continue For

                ' Checked before adding, so at most 100 are sent: a 101st candidate sets
                ' moreToPush, exactly 100 leaves it False.
                If kbServer.Rezepte.Count >= MAX_RECIPIES_UPLOAD Then
                    moreToPush = True
                    Exit For
                End If

                Dim rNew As RezeptUid = kdata.ConvertLocalRezeptToServer(r)
                If r.Uid = 0 Then
                    newRec += 1
                    ' The local Key travels with a new recipe so the server's newRecipeIDs can be
                    ' matched back to it.
                    rNew.Key = r.Key
                End If
                r.Modified = False
                kbServer.Rezepte.Add(rNew)
            Next
        Else
            moreToPush = True
        End If

        Trace.TraceInformation("Collected recipe data for server push: recipes: {0} new, {1} modified, {2} deleted; categories: {3} new, {4} modified, {5} deleted, sequence modified: {6};", _
                               newRec, kbServer.Rezepte.Count - newRec, kbServer.GelöschteRezepte.Count, _
                               newCats, kbServer.Kategorien.Count - newCats, kbServer.GelöschteKategorien.Count, _
                               kbServer.KategorienReihenfolge IsNot Nothing)

        ' Only a snapshot with something to send starts the background work.
        If kbServer.KategorienReihenfolge IsNot Nothing OrElse kbServer.Kategorien.Count > 0 OrElse kbServer.Rezepte.Count > 0 OrElse kbServer.GelöschteKategorien.Count > 0 OrElse kbServer.GelöschteRezepte.Count > 0 Then
            Trace.TraceInformation("Saving data to push to server completed")
            MyBase.StartJob()
        Else
            Trace.TraceInformation("Nothing to push")
            server.RaisePushCompleted(False)
        End If
    End Sub
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Beginning push to server")

        If Not e.Cancel Then _
        e.Result = server.ServerAPI.Push(kbServer)
    End Sub
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Each failure path restores the snapshot through ResetModifiedFlag and reports False.
        If CheckError(e.Error) Then
            ResetModifiedFlag()
            Trace.TraceError("Error pushing to server: {0}", e.Error.Message)
            server.RaisePushCompleted(False)
            MyBase.Completed(sender, e)
            Return
        End If
        If Me.IsCancelled OrElse e.Cancelled Then
            ResetModifiedFlag()
            Trace.TraceInformation("Push cancelled")
            server.RaisePushCompleted(False)
            MyBase.Completed(sender, e)
            Return
        End If

        If e.Result Is Nothing Then
            ResetModifiedFlag()
            Trace.TraceError("Error pushing to server: invalid result")
            server.RaisePushCompleted(False)
            MyBase.Completed(sender, e)
            Return
        End If

        Dim res As Dictionary(Of String, Object) = e.Result
        If res.ContainsKey("error") Then
            ResetModifiedFlag()
            Dim [error] As String = res("error")
            ' The server is ahead, so a refresh and then a new push are started to resend the
            ' restored changes.
            If [error] = "newer_version_available" Then
                Trace.TraceInformation("Push delayed, first updating to current version")
                server.pub.StartRefresh()
                server.pub.StartPush()
            Else
                Trace.TraceError("Error pushing to server: {0}", [error])
            End If
            server.RaisePushCompleted(False)
            MyBase.Completed(sender, e)
            Return
        End If

        ' Keys are the local recipe Keys as strings; a recipe deleted locally meanwhile gets its
        ' new uid queued for deletion and another push.
        Dim newRecipieIDs As Dictionary(Of String, Object) = res("newRecipeIDs")
        For Each k As KeyValuePair(Of String, Object) In newRecipieIDs
            Dim newUid As Long = k.Value
            Dim recipieKey As Integer = k.Key
            Dim r As Rezept = kdata.FindRezeptByKey(recipieKey)
            If r IsNot Nothing Then
                r.uUid = newUid
            Else
                kdata.Sync.GelöschteRezepte.Add(newUid)
                server.pub.StartPush()
            End If
        Next
        Dim newCategoyIDs As Dictionary(Of String, Object) = res("newCategoryIDs")
        For Each k As KeyValuePair(Of String, Object) In newCategoyIDs
            Dim newUid As Long = k.Value
            Dim catKey As Integer = k.Key
            ' A category removed meanwhile is queued for deletion; either way its placeholder in
            ' the order is replaced, e.g. -5 by the uid given for key 5.
            Dim c As Kategorie = kdata.FindCategoryByKey(catKey)
            If c IsNot Nothing Then c.Uid = newUid Else _
            kdata.Sync.GelöschteKategorien.Add(newUid)
            For i As Integer = 0 To kategorienUids.Count - 1
                If kategorienUids(i) = -1 * catKey Then
                    kategorienUids(i) = newUid
                    Exit For
                End If
            Next
        Next
        Dim newSyncVersion As Long = res("version")

        ' If anything throws before Commit, disposing the transaction leaves the cache writes
        ' uncommitted and kdata.Sync.Version unchanged.
        Using t As SqliteTransaction = server.db.BeginTransaction
            server.db.SetCurrentSyncVersion(kdata.Sync.Version, newSyncVersion)

            For Each r As RezeptUid In kbServer.Rezepte
                Dim suid As Object = Nothing
                ' Recipes still without a uid and missing from the response are not cached.
                If newRecipieIDs.TryGetValue(r.Key.ToString, suid) Then
                    r.uUid = suid
                ElseIf r.Uid = 0 Then
                    Continue For
                End If
                For i As Integer = 0 To r.Kategorien.Count - 1
                    Dim katuid As Object = Nothing
                    ' A category value of -5 is looked up as key "5" and replaced by that
                    ' category's new uid.
                    If newCategoyIDs.TryGetValue((-1 * r.Kategorien(i)).ToString, katuid) Then _
                    r.Kategorien(i) = katuid
                Next

                server.db.AddRezeptToCache(r)
            Next
            For Each k As Kategorie In kbServer.Kategorien
                Dim kuid As Object = Nothing
                If newCategoyIDs.TryGetValue(k.Key.ToString, kuid) Then
                    k.Uid = kuid
                ElseIf k.Uid = 0 Then
                    Continue For
                End If
                server.db.AddKategorieToCache(k)
            Next
            For Each k As Long In kbServer.GelöschteKategorien
                server.db.RemoveKategorieFromCache(k)
            Next
            For Each r As Long In kbServer.GelöschteRezepte
                server.db.RemoveRezeptFromCache(r)
            Next

            If kbServer.KategorienReihenfolge IsNot Nothing Then
                server.db.SetKategorienSequence(kategorienUids)
            End If

            t.Commit()
        End Using

        ' Advanced only after the commit, so the cache and kdata agree on the version.
        kdata.Sync.Version = newSyncVersion
        Trace.TraceInformation("Push completed to version {0}", kdata.Sync.Version)
        server.RaisePushCompleted(True)

        ' Sends the next batch the limits held back.
        If moreToPush Then _
        server.pub.StartPush()

        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Marks local items whose Uid matches a snapshot item as modified again and returns the
    ''' deleted uids to kdata.Sync, so the next push sends them again.
    ''' </summary>
    Private Sub ResetModifiedFlag()
        For Each k As Kategorie In kbServer.Kategorien
            For Each k2 As Kategorie In kdata.Kategorien
                If k.Uid = k2.Uid Then
                    k2.Modified = True
                    Exit For
                End If
            Next
        Next
        For Each r As Rezept In kbServer.Rezepte
            For Each r2 As Rezept In kdata.Rezepte.Values
                If r.Uid = r2.Uid Then
                    r2.Modified = True
                    Exit For
                End If
            Next
        Next

        kdata.Sync.GelöschteKategorien.AddRange(kbServer.GelöschteKategorien)
        kdata.Sync.GelöschteRezepte.AddRange(kbServer.GelöschteRezepte)
    End Sub

    ''' <summary>
    ''' Any two PushJob instances compare equal, whatever their snapshot.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then Return False

        Return True
    End Function
End Class
