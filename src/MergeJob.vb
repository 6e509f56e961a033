' Fetches older server versions of recipes in sync conflict, then either three-way merges each
' into the local recipe or caches it so the conflict can be resolved later. A job covers either
' every stored conflict or one conflict given to the constructor, and StartJob only starts the
' background work when a list holds a conflict. DoWork downloads the origin versions for
' conflictsO and the current sync versions for conflictsR and returns both lists. Completed caches
' the current versions first and then merges or caches the origin versions.
Imports System.ComponentModel
Friend Class MergeJob
	Inherits ServerJob

    ''' <summary>
    ''' Conflicts whose origin version is fetched; Nothing means the job loads every stored conflict
    ''' in StartJob.
    ''' </summary>
    Private conflictsO As IList(Of RezeptConflict)
    ''' <summary>
    ''' Conflicts whose version at kdata.Sync.Version is fetched; set whenever conflictsO is set.
    ''' </summary>
    Private conflictsR As IList(Of RezeptConflict)

    Public Sub New(ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, True, 13)
    End Sub
    ''' <summary>
    ''' A conflict is queued only for the versions the cache lacks, so when both are cached StartJob
    ''' starts nothing.
    ''' </summary>
    Public Sub New(ByVal conflict As RezeptConflict, ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, True, 15)
        conflictsO = New List(Of RezeptConflict)
        If server.db.GetRezeptFromCache(conflict.Uid, conflict.VersionOrigin) Is Nothing Then
            conflictsO.Add(conflict)
        End If
        conflictsR = New List(Of RezeptConflict)
        If server.db.GetRezeptFromCache(conflict.Uid, kdata.Sync.Version) Is Nothing Then
            conflictsR.Add(conflict)
        End If
    End Sub
    Public Overrides Sub StartJob()
        If conflictsO Is Nothing Then
            conflictsO = server.db.GetConflicts(True, False)
            conflictsR = server.db.GetConflicts(False, True)
        End If
        If conflictsO.Count > 0 OrElse conflictsR.Count > 0 Then
            MyBase.StartJob()
        End If
    End Sub

    ''' <summary>
    ''' A download that yields no recipe is left out, so a list can hold fewer recipes than
    ''' conflicts; only the second loop catches exceptions.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Fetch old versions for merging")

        Dim oldRecipieConflictsO As New List(Of RezeptUid)
		Dim oldRecipieConflictsR As New List(Of RezeptUid)

		' conflictsO
        For Each conflict In conflictsO
            If e.Cancel Then Return
            Dim altesRezept As RezeptUid = HoleAltesRezept(conflict.Uid, conflict.VersionOrigin)
            If altesRezept IsNot Nothing Then
                oldRecipieConflictsO.Add(altesRezept)
			Else
                Trace.TraceError("Error downloading old version of recipe {1} from the server: {0}", conflict.VersionOrigin, conflict.Uid)
            End If
		Next

        ' conflictsR
		For Each conflict In conflictsR
            If e.Cancel Then Return
            Try
                Dim altesRezept As RezeptUid = HoleAltesRezept(conflict.Uid, kdata.Sync.Version)
                If altesRezept IsNot Nothing Then _
                oldRecipieConflictsR.Add(altesRezept)
            Catch ex As Exception
                Trace.TraceError("Error downloading old version {0} of recipe {1} from the server: {2}", kdata.Sync.Version, conflict.Uid, ex.Message)
            End Try
        Next
		' Completed reads index 0 as origin versions and index 1 as current versions.
		e.Result = New List(Of RezeptUid)() {oldRecipieConflictsO, oldRecipieConflictsR}
	End Sub
    ''' <summary>
    ''' Returns the first recipe of the downloaded data, or Nothing when the server sent none.
    ''' </summary>
    Private Function HoleAltesRezept(ByVal uid As Long, ByVal version As Long) As RezeptUid
        Trace.TraceInformation("Fetch old version {0} of recipe {1}", version, uid)
        Dim kbs As New KochbuchServerData
        ' Nothing from the server (304 or 404) holds no recipe.
        Dim stream = server.ServerAPI.HoleAltesRezept(uid, version)
        If stream IsNot Nothing Then kbs.RezepteServerÖffnen(stream)
        If kbs.Rezepte IsNot Nothing AndAlso kbs.Rezepte.Count > 0 Then
            Trace.TraceInformation("Downloaded old version {0} of recipe {1} from the server", version, uid)
            Return kbs.Rezepte(0)
        End If
        Trace.TraceInformation("Couldn't download old version {0} of recipe {1} from the server", version, uid)
        Return Nothing
    End Function
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
		If CheckError(e.Error) Then
            Trace.TraceError("Error fetching old versions: {0}", e.Error.Message)
			MyBase.Completed(sender, e)
			Return
		End If
		If Me.IsCancelled OrElse e.Cancelled Then
			Trace.TraceInformation("Fetching old versions cancelled")
			MyBase.Completed(sender, e)
			Return
		End If

        ' The Finally ends this bracket even when caching or merging throws.
        kdata.BeginChanges()
        Try
            Trace.TraceInformation("Finished fetching old versions -> merging or storing in database...")
            Dim res = CType(e.Result, List(Of RezeptUid)())
            For Each r In res(1)
                For Each conflict As RezeptConflict In conflictsR
                    If conflict.Uid <> r.Uid Then Continue For
                    server.db.AddRezeptToCache(r)
                Next
            Next

            server.RaiseBeforeRefresh()

            ' The current versions are cached first because the merge reads them back at
            ' kdata.Sync.Version.
            For Each r In res(0)
                For Each conflict As RezeptConflict In conflictsO
                    If conflict.Uid <> r.Uid Then Continue For
                    Dim rNeu As RezeptUid = server.db.GetRezeptFromCache(conflict.Uid, kdata.Sync.Version)
                    Dim rLocal As Rezept = kdata.FindRezeptByUid(conflict.Uid)
                    If rNeu IsNot Nothing AndAlso rLocal IsNot Nothing Then
                        Try
                            Trace.TraceInformation("Trying to merge")

                            Dim mRezept As Rezept = kdata.ConvertServerRezeptToLocal(rNeu)
                            ' Three-way merge with the origin version as base; a MergeException
                            ' leaves the conflict unresolved.
                            Dim mr As Rezept = MergeRezept.MergeRezept(kdata.ConvertServerRezeptToLocal(r), rLocal, mRezept, False)
                            ' Modified only when the result differs from the server version, so
                            ' taking the server's content needs no push.
                            mr.Modified = Not mr.IsContentEqual(mRezept)

                            server.pub.ResolveRecipeConflict(rLocal.Key, mr)

                            Trace.TraceInformation("Merge successfull")
                            Exit For
                        Catch ex As MergeException
                            Trace.TraceInformation("Merge failed, saving mergeconflict for later")
                        End Try
                    End If

                    ' Reached when the merge failed or a recipe is missing; the origin version is
                    ' kept for a later attempt.
                    server.db.AddRezeptToCache(r, conflict.VersionOrigin)
                ' Only the first conflict with a matching Uid is handled for each origin version.
                Exit For
                Next
            Next
            Trace.TraceInformation("Finished merging or storing in database...")
        Finally
            kdata.EndChanges()
        End Try

        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Two whole-database jobs are equal; otherwise the counts must match and every conflict of the
    ''' other job must be found by Contains here.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then Return False

        Dim job As MergeJob = obj
        If job.conflictsO Is Nothing AndAlso conflictsO Is Nothing Then
            Return True
        ElseIf conflictsO Is Nothing OrElse job.conflictsO Is Nothing Then
            Return False
        ElseIf job.conflictsO.Count <> conflictsO.Count OrElse job.conflictsR.Count <> conflictsR.Count Then
            Return False
        Else
            For Each conflict As RezeptConflict In job.conflictsO
                If Not conflictsO.Contains(conflict) Then Return False
            Next
            For Each conflict As RezeptConflict In job.conflictsR
                If Not conflictsR.Contains(conflict) Then Return False
            Next
        End If

        Return True
    End Function
End Class
