''' <summary>
''' Reconciles the database's picture records with the image files on disk and merges the outcome
''' back into the database. CheckPictures gathers the distinct file names to check, using the stored
''' Bild for each name that has one and a new Bild otherwise, and hands the set to a background
''' worker. The worker compares each entry with the picture folder and the thumbnail folder,
''' changing only the in-memory objects: hash, last-change time, IsThumb and the upload/download
''' states. When the worker completes, the results are compared with freshly loaded records and
''' written in one transaction, and then CheckPicturesFinished is raised. Calling CheckPictures
''' while a scan runs replaces the worker and detaches the old one's handlers, so the earlier scan's
''' results are never written.
''' </summary>
Public Class CheckPicturesSyncro
    Private ReadOnly db As Database
    Private checkPicturesWorker As System.ComponentModel.BackgroundWorker
    Private ReadOnly kochbuchBilderPfad As String
    ''' <summary>
    ''' Folder that is checked for a thumbnail when the full image is missing from
    ''' kochbuchBilderPfad.
    ''' </summary>
    Private ReadOnly kochbuchBilderThumbPfad As String

    ''' <summary>
    ''' Raised only after a run that neither failed nor was cancelled has written its results to the
    ''' database.
    ''' </summary>
    Public Event CheckPicturesFinished()

    Public Sub New(db As Database, kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String)
        Me.db = db
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad
    End Sub

    ''' <summary>
    ''' Indexes the stored pictures by file name; Dictionary.Add throws if two stored records share
    ''' a Dateiname.
    ''' </summary>
    Private Function GetDbBilder() As Dictionary(Of String, Bild)
        Dim bilderDB As New Dictionary(Of String, Bild)

        For Each bild As Bild In db.GetBilder(False, False, -1)
            bilderDB.Add(bild.Dateiname, bild)
        Next

        Return bilderDB
    End Function

    ''' <summary>
    ''' A name listed by several recipes is added only once; the check uses HashSet.Contains with a
    ''' new Bild built from the name, so it depends on how Bild defines equality.
    ''' </summary>
    Friend Sub CheckPictures(recipes As ICollection(Of Rezept))
        ' Must run first so a worker exists before RunWorkerAsync and any scan still running is
        ' abandoned.
        ResetCheckPicturesWorker()

        Dim bilderHash As New HashSet(Of Bild)
        Dim bilderDB = GetDbBilder()

        For Each rezept As Rezept In recipes
            For Each dateiname As String In rezept.Bilder
                Dim bildHash As New Bild(dateiname)
                If Not bilderHash.Contains(bildHash) Then

                    Dim bildDB As Bild = Nothing
                    bilderDB.TryGetValue(dateiname, bildDB)

                    ' The stored record is preferred so the worker sees its hash, LastChanged and
                    ' server states; an unknown file gets a fresh Bild, which the completion step
                    ' inserts with AddBild.
                    If Not bildDB Is Nothing Then
                        bilderHash.Add(bildDB)
                    Else
                        bilderHash.Add(bildHash)
                    End If
                End If
            Next
        Next

        checkPicturesWorker.RunWorkerAsync(bilderHash)
    End Sub

    ''' <summary>
    ''' Same procedure for a plain list of file names rather than recipes.
    ''' </summary>
    Friend Sub CheckPictures(bilder As ICollection(Of String))
        ResetCheckPicturesWorker()

        Dim bilderHash As New HashSet(Of Bild)
        Dim bilderDB = GetDbBilder()

        For Each dateiname As String In bilder
            Dim bildHash As New Bild(dateiname)
            If Not bilderHash.Contains(bildHash) Then

                Dim bildDB As Bild = Nothing
                bilderDB.TryGetValue(dateiname, bildDB)

                If Not bildDB Is Nothing Then
                    bilderHash.Add(bildDB)
                Else
                    bilderHash.Add(bildHash)
                End If
            End If
        Next

        checkPicturesWorker.RunWorkerAsync(bilderHash)
    End Sub

    Friend Sub ResetCheckPicturesWorker()
        ' A new worker is created when none exists or the current one is busy; an idle worker is
        ' reused with the handlers it already has.
        If checkPicturesWorker Is Nothing OrElse checkPicturesWorker.IsBusy Then
            If Not checkPicturesWorker Is Nothing Then
                checkPicturesWorker.CancelAsync()
                ' Detaching means the old worker's DoWork keeps running, but its completion no
                ' longer reaches this class, so its results are dropped.
                RemoveHandler checkPicturesWorker.DoWork, AddressOf CheckPicturesWorker_DoWork
                RemoveHandler checkPicturesWorker.RunWorkerCompleted, AddressOf CheckPicturesWorker_Completed
            End If

            checkPicturesWorker = New System.ComponentModel.BackgroundWorker
            checkPicturesWorker.WorkerSupportsCancellation = True
            AddHandler checkPicturesWorker.DoWork, AddressOf CheckPicturesWorker_DoWork
            AddHandler checkPicturesWorker.RunWorkerCompleted, AddressOf CheckPicturesWorker_Completed
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread and touches only the file system and the Bild objects from
    ''' e.Argument, never db.
    ''' </summary>
    Private Sub CheckPicturesWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Trace.TraceInformation("Begin checking and hashing pictures")

        Dim bilder As HashSet(Of Bild) = e.Argument

        'Pictures which exists in the filesystem
        Dim bilderFilesystem As New HashSet(Of String)
        Try
            Dim filePaths As String() = IO.Directory.GetFiles(kochbuchBilderPfad)
            For Each filePath As String In filePaths
                bilderFilesystem.Add(IO.Path.GetFileName(filePath))
            Next
        Catch
            ' If the folder cannot be listed, the set is emptied, so every picture is handled as
            ' missing from disk.
            bilderFilesystem.Clear()
        End Try

        For Each picture As Bild In bilder
            If e.Cancel Then Return

            If Not bilderFilesystem.Remove(picture.Dateiname) Then
                ' Missing file: a picture already waiting for a download is left as it is. If a
                ' thumbnail exists, it is marked IsThumb. Otherwise, a record with a change time
                ' (Ticks > 0) is reset to need a download, with no hash and a zero time. A record
                ' whose Ticks are already 0 stays unchanged.
                If picture.NeedDownload <> BildServerState.Needed Then
                    If IO.File.Exists(IO.Path.Combine(kochbuchBilderThumbPfad, picture.Dateiname)) Then
                        picture.IsThumb = True
                    ElseIf picture.LastChanged.Ticks > 0 Then
                        picture.NeedDownload = BildServerState.Needed
                        picture.NeedUpload = BildServerState.Normal
                        picture.Hash = Nothing
                        picture.LastChanged = New DateTime(0, DateTimeKind.Utc)
                    End If
                End If

                Continue For
            End If

            Dim filePath As String = IO.Path.Combine(kochbuchBilderPfad, picture.Dateiname)

            ' Converted to UTC so it can be compared with the stored LastChanged.
            Dim LastChanged = IO.File.GetLastWriteTime(filePath).ToUniversalTime()
            picture.IsThumb = False

            ' A present file is skipped when it still awaits a download and has a change time
            ' (Ticks > 0).
            If picture.NeedDownload <> BildServerState.Needed OrElse picture.LastChanged.Ticks <= 0 Then
                ' Unchanged time and a known hash mean no rehash; only a failed upload is
                ' re-armed.
                If Not picture.Hash Is Nothing AndAlso LastChanged = picture.LastChanged Then
                    'Nur wenn ein Upload fehlgeschlagen ist oder ein Download nötig ist darf der Upload wieder versucht werden
                    If picture.NeedUpload = BildServerState.Failed Then
                        picture.NeedUpload = BildServerState.Needed
                    End If
                Else
                    ' Recorded before hashing, so it stays updated even when the file disappears
                    ' and the loop continues below.
                    picture.LastChanged = LastChanged

                    Dim hash As String

                    Try
                        hash = KochbuchManager.GetFileHash(filePath)
                    Catch ex As IO.FileNotFoundException
                        Continue For
                    End Try

                    If hash = picture.Hash Then
                        'Bei übereinstimmendem Hash ist der Download nicht mehr nötig
                        picture.NeedDownload = BildServerState.Normal
                    ElseIf picture.NeedDownload <> BildServerState.Needed Then
                        'Neuer Hash, Download, falls nötig, überspringen und lieber überschreiben
                        picture.Hash = hash
                        'Upload starten
                        picture.NeedUpload = BildServerState.Needed
                    End If
                End If
            End If
        Next

        ' Returning the same set that came in lets the completion step read every change the scan
        ' made.
        e.Result = New CheckPicturesResult(bilder)

        Trace.TraceInformation("Finished checking pictures")
    End Sub

    ''' <summary>
    ''' Errors are only traced and cancelled runs dropped; in both cases nothing reaches the
    ''' database and the event is not raised.
    ''' </summary>
    Private Sub CheckPicturesWorker_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            Trace.TraceError("Error occured while checking pictures: {0}", e.Error.Message)
            Return
        ElseIf e.Cancelled Then
            Return
        End If

        Dim tr = db.BeginTransaction

        Dim result As CheckPicturesResult = e.Result

        ' Reloaded here so the scan result is compared with the current rows, not with the objects
        ' the scan modified.
        Dim bilderDB = GetDbBilder()

        Try
            For Each bildHash As Bild In result.bilderHash
                Dim bildDB As Bild = Nothing
                bilderDB.TryGetValue(bildHash.Dateiname, bildDB)
                If Not bildDB Is Nothing Then
                    ' An upload is recorded when the hash differs or the stored upload had failed.
                    If bildHash.NeedUpload = BildServerState.Needed AndAlso (bildDB.Hash <> bildHash.Hash OrElse bildDB.NeedUpload = BildServerState.Failed) Then
                        bildDB.Hash = bildHash.Hash
                        bildDB.NeedUpload = BildServerState.Needed
                    ElseIf bildDB.NeedDownload = BildServerState.Needed OrElse bildHash.NeedDownload = BildServerState.Needed Then
                        ' Also taken when the scan found the file missing and asks for a download.
                        bildDB.NeedDownload = bildHash.NeedDownload
                        ' When the scan found the file missing, this copies Nothing as the hash.
                        bildDB.Hash = bildHash.Hash
                    ElseIf bildDB.LastChanged = bildHash.LastChanged Then
                        Continue For
                    End If

                    ' Every branch that reaches here stores the scanned time and writes the row.
                    bildDB.LastChanged = bildHash.LastChanged
                    db.UpdateBild(bildDB)
                Else
                    ' Pictures with no stored record are inserted exactly as the scan left them.
                    db.AddBild(bildHash)
                End If
            Next
        Finally
            tr.Commit()
        End Try

        ' Raised only after the commit, so handlers see the merged data.
        RaiseEvent CheckPicturesFinished()
    End Sub

    ''' <summary>
    ''' Carries the scanned set from DoWork to the completion handler through e.Result.
    ''' </summary>
    Private Class CheckPicturesResult
        Public ReadOnly bilderHash As HashSet(Of Bild)

        Public Sub New(bilderHash As HashSet(Of Bild))
            Me.bilderHash = bilderHash
        End Sub
    End Class
End Class
