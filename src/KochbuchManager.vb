' Manages an open cookbook from start to finish. The file watcher opens the recipe and menu files
' and asks for a reload. The files are then parsed on a background worker, and the result is
' wrapped with a saver, the recipe box and a new sync server. Save, undo, commands and imports all
' raise DoCommitChanges first, so views can push pending edits into Data. The watcher's read-only
' state turns the autosave timer and the local import listener on or off. Pictures are copied into
' the picture folder, and SHA1 content hashes are used to avoid duplicates.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Imports ValdaVio.TranslationLib

''' <summary>
''' generischer Kochbuchkontrollmechanismus, behinhatet alle nötigen Werkzeuge zum Durchführen nötiger Aktionen.
''' </summary>
''' <remarks></remarks>
Public Class KochbuchManager
    Implements IDisposable

    ''' <summary>
    ''' Shared translator used for error captions and for default category names, so it must be set
    ''' before a reload reaches those lines.
    ''' </summary>
    Public Shared Property Übersetzen As Translation

    ''' <summary>
    ''' The picture and backup paths are joined to file names with plain string concatenation, so
    ''' they must end with a directory separator for files to land inside the folder.
    ''' </summary>
    Private ReadOnly kochbuchDateiPfad, kochbuchBackupPfad, kochbuchMenüsPfad, kochbuchBilderPfad, kochbuchBilderThumbPfad As String
    ''' <summary>
    ''' Assigned only by LoadFiles; its ReloadRequired and SchreibgeschütztChange events drive
    ''' ReloadNow and the read-only handler below.
    ''' </summary>
    Private WithEvents kochbuchFile As KochbuchFileWatcher

    ''' <summary>
    ''' Replaced by a new instance on every reload and set to Nothing when stopped; ServerChanged
    ''' reports each swap.
    ''' </summary>
    Public WithEvents Server As KochbuchServer
    ''' <summary>
    ''' Nothing while no cookbook file is open.
    ''' </summary>
    Public Data As KochbuchData

    Friend WithEvents checkPictures As CheckPicturesLoader

    Public ReadOnly recipeBox As New RecipeBox(Nothing)
    ''' <summary>
    ''' Runs commands so that Undo and Redo can step back and forth through them.
    ''' </summary>
    Public ReadOnly invoker As New Invoker()

    ''' <summary>
    ''' Receives file lists sent by a second program instance through CheckCommandlineRemote and
    ''' re-raises them as FileToImport; it only listens while the files are writable.
    ''' </summary>
    Private ReadOnly listenerImport As ListenForImport
    ''' <summary>
    ''' Started only when the files become writable and stopped when they turn read-only.
    ''' </summary>
    Private ReadOnly tmrAutosave As New Timers.Timer

    Private mMainView As IView
    ''' <summary>
    ''' Set this before LoadFiles, because the watcher, the server and the error messages all use
    ''' the view, and the setter routes listener and timer events onto the view's thread.
    ''' </summary>
    Public Property MainView As IView
        Get
            Return mMainView
        End Get
        Set(value As IView)
            mMainView = value
            listenerImport.SynchronizingObject = mMainView
            tmrAutosave.SynchronizingObject = mMainView
        End Set
    End Property


    ''' <summary>
    ''' Bound to the streams of the last successful open; it stays Nothing until a reload has
    ''' finished and is cleared when the file is closed, so Save assumes it exists.
    ''' </summary>
    Dim speicherer As SpeicherKochbuch

    ''' <summary>
    ''' The last clipboard text that was checked; checkClipboard skips identical text, even if the
    ''' user declined it before.
    ''' </summary>
    Private lastClipboardText As String
    ''' <summary>
    ''' Kept in lowercase because HasValidPictureExtension lowercases the extension it checks.
    ''' </summary>
    Private Shared ReadOnly allowedPictureExtensions As String() = {".jpg", ".jpeg", ".gif", ".png", ".bmp", ".emf", ".wmf", ".ico"}

    Public Event FilesReadOnlyChanged(ByVal isReadOnly As Boolean)
    Public Event Reloaded()
    Public Event Saved(ByVal success As Boolean)
    Public Event FileToImport(files As List(Of String))
    Public Event DoCommitChanges()
    Public Event NewPictureAvailable(ByVal bild As String, ByVal success As Boolean)
    Public Event ServerChanged(server As KochbuchServer)
    Public Event UnusedPicturesFound(ByVal unusedPictures As ISet(Of String), ByVal unusedPicturesSize As Long)

    Public Sub New(ByVal kochbuchDateiPfad As String, ByVal kochbuchMenüsPfad As String, ByVal kochbuchBackupPfad As String, kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String)
        Me.kochbuchDateiPfad = kochbuchDateiPfad
        Me.kochbuchMenüsPfad = kochbuchMenüsPfad
        Me.kochbuchBackupPfad = kochbuchBackupPfad
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad

        ' The port file is derived from the cookbook path, so each cookbook file gets its own
        ' listener port.
        Me.listenerImport = New ListenForImport(ListenForImport.getDefaultPortFile(kochbuchDateiPfad))
        AddHandler Me.listenerImport.FileToImport, Sub(files) RaiseEvent FileToImport(files)

        ' autosave every 3 minutes
        AddHandler Me.tmrAutosave.Elapsed, Sub()
                                               ' IsSaved also counts read-only files and missing
                                               ' data as saved, so the timer never writes in those
                                               ' cases.
                                               If Not Me.IsSaved Then
                                                   Me.Save(True)
                                               End If
                                           End Sub
        AddHandler Me.FilesReadOnlyChanged, Sub(isReadOnly)
                                                If isReadOnly Then
                                                    tmrAutosave.Stop()
                                                Else
                                                    tmrAutosave.Start()
                                                    ' The interval is assigned after Start; on a running
                                                    ' System.Timers.Timer this restarts the countdown
                                                    ' with the three-minute value.
                                                    tmrAutosave.Interval = 180000 '180000 ms = 3 min
                                                End If
                                            End Sub

        ' Scans the picture folder and reports unused pictures through CheckPicturesFinished,
        ' which becomes UnusedPicturesFound.
        Me.checkPictures = New CheckPicturesLoader(kochbuchBilderPfad)
    End Sub

    ''' <summary>
    ''' Because the field is declared WithEvents, assigning it hooks up the ReloadNow and read-only
    ''' handlers before Init runs.
    ''' </summary>
    Public Sub LoadFiles(ByVal schreibgeschützt As Boolean)
        Me.kochbuchFile = New KochbuchFileWatcher()
        Me.kochbuchFile.Init(schreibgeschützt, Me.kochbuchDateiPfad, Me.kochbuchMenüsPfad, mMainView)
    End Sub

    Private Sub StartSyncServer()
        ' Receives the Data that is current now, which is why this runs only after a reload has
        ' assigned Data.
        Me.Server = New KochbuchServer(Me.kochbuchDateiPfad, Me.kochbuchBilderPfad, Me.kochbuchBilderThumbPfad, Me.Data)
        Me.Server.SynchronizingObject = mMainView

        AddHandler Me.Server.DownloadedPicture, Sub(bild, success) RaiseEvent NewPictureAvailable(bild, success)
        ' Gives views a chance to commit pending edits before the server refreshes from the data.
        AddHandler Me.Server.BeforeRefresh, Sub() RaiseEvent DoCommitChanges()


        ' All three conditions must hold: sync switched on through SyncEnabled, Data.Sync.IsSet,
        ' and writable files; SyncEnabled applies the same rule later.
        Me.Server.Enabled = sSyncEnabled AndAlso Me.Data.Sync.IsSet AndAlso Not Me.FilesReadOnly

        RaiseEvent ServerChanged(Me.Server)
    End Sub
    ''' <summary>
    ''' Does nothing if no server exists; otherwise it disables the server before disposing it and
    ''' raises ServerChanged with Nothing so listeners drop their reference.
    ''' </summary>
    Private Sub StopSyncServer()
        If Me.Server IsNot Nothing Then
            Me.Server.Enabled = False
            Me.Server.Dispose()
            Me.Server = Nothing

            RaiseEvent ServerChanged(Me.Server)
        End If
    End Sub

    ''' <summary>
    ''' The server refreshes every 60,000 ms (1 minute) while the view is active and every 600,000
    ''' ms (10 minutes) otherwise; without a server the value is ignored.
    ''' </summary>
    Public WriteOnly Property ViewActive As Boolean
        Set(value As Boolean)
            If Me.Server IsNot Nothing Then
                If value Then
                    Me.Server.SetRefreshTimerInterval(60000)
                Else
                    Me.Server.SetRefreshTimerInterval(600000)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The check ignores case: "Cake.JPG" yields ".jpg" and passes, while a name without an
    ''' extension yields "" and fails.
    ''' </summary>
    Public Shared Function HasValidPictureExtension(ByVal file As String) As Boolean
        Return Array.IndexOf(allowedPictureExtensions, Path.GetExtension(file).ToLower) > -1
    End Function

    ''' <summary>
    ''' Does nothing if the token matches the current one; otherwise it clears every recipe and
    ''' category Uid so all of them count as not yet on the server, marks the data unsaved and
    ''' resets the server database, which requires Server to exist.
    ''' </summary>
    Public Sub LoginNewToken(ByVal token As String)
        If token <> Data.Sync.Token Then
            'Schlüssel für noch nicht auf dem Server befindliche Rezepte löschen
            Data.Sync.Reset()
            For Each recipe In Data.Rezepte.Values
                recipe.uUid = Nothing
            Next
            For Each category In Data.Kategorien
                category.Uid = Nothing
            Next
            Data.Sync.Token = token
            Data.Gespeichert = False
            Server.ResetDB()
        End If
    End Sub

    ''' <summary>
    ''' After a push that transferred data, the cookbook is saved asynchronously so the synced state
    ''' reaches the disk.
    ''' </summary>
    Private Sub Server_PushCompleted(ByVal pushed As Boolean) Handles Server.PushCompleted
        If pushed Then
            Me.Save(True)
        End If
    End Sub

    ''' <summary>
    ''' Commits view edits first, then hands the callback to the saver; async only decides whether
    ''' the saver runs in the background.
    ''' </summary>
    Public Sub Save(ByVal async As Boolean)
        RaiseEvent DoCommitChanges()
        Me.speicherer.Speichern(
            Sub(ex As SaveKochbuchException)
                ' A failure shows the message and reports Saved(False); success marks the data
                ' saved only if Data still exists, since a reload may have cleared it meanwhile.
                If ex IsNot Nothing Then
                    mMainView.ErrorMessage(ex.Message, Nothing)
                    RaiseEvent Saved(False)
                ElseIf Data IsNot Nothing Then
                    Data.Gespeichert = True
                    RaiseEvent Saved(True)
                End If

            End Sub, async)
    End Sub


    ''' <summary>
    ''' Having no watcher yet counts as read-only, so nothing is saved or synced before LoadFiles.
    ''' </summary>
    Public ReadOnly Property FilesReadOnly As Boolean
        Get
            Return Me.kochbuchFile Is Nothing OrElse Me.kochbuchFile.Schreibgeschützt
        End Get
    End Property
    ''' <summary>
    ''' The server is disabled and unsaved data is written synchronously before the watcher reopens
    ''' the files, so no sync or edit is lost during the switch.
    ''' </summary>
    Public Sub Reload(ByVal schreibgeschützt As Boolean)
        If Me.Server IsNot Nothing Then Me.Server.Enabled = False
        If Not Me.IsSaved() Then Me.Save(False)

        kochbuchFile.Reload(schreibgeschützt)
    End Sub
    Public Function IsSaved() As Boolean
        RaiseEvent DoCommitChanges()

        Return Me.Data Is Nothing OrElse Me.FilesReadOnly OrElse Me.Data.Gespeichert
    End Function

    ''' <summary>
    ''' Backup names are the date in "yyyy.MM.dd" format, then Zusatz, then "_Rezepte.rez" or
    ''' "_Menüs.mnu"; File.Copy does not overwrite, so a second backup with the same day and suffix
    ''' fails silently and the earlier copy is kept.
    ''' </summary>
    Public Shared Sub BackupErstellen(ByVal Zusatz As String, kochbuchBackupPfad As String, kochbuchDateiPfad As String, kochbuchMenüsPfad As String)
        'Verzeichnisse erstellen
        Directory.CreateDirectory(kochbuchBackupPfad)
        Dim Zeitpunkt As Date = Date.Now

        'Dann Dateien kopieren
        Try
            File.Copy(kochbuchDateiPfad, kochbuchBackupPfad & Zeitpunkt.ToString("yyyy.MM.dd") & Zusatz & "_Rezepte.rez")
        Catch : End Try

        Try
            File.Copy(kochbuchMenüsPfad, kochbuchBackupPfad & Zeitpunkt.ToString("yyyy.MM.dd") & Zusatz & "_Menüs.mnu")
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Stops the server and cancels any pending async save before Data is replaced, so neither
    ''' works on the old data.
    ''' </summary>
    Private Sub ReloadNow() Handles kochbuchFile.ReloadRequired
        Me.StopSyncServer()

        If speicherer IsNot Nothing Then speicherer.CancelSpeicherAsync()

        ' No stream means the cookbook was closed, so the data, the saver and the recipe box are
        ' all cleared.
        If kochbuchFile.KochbuchDateiStream Is Nothing Then
            Data = Nothing
            speicherer = Nothing
            recipeBox.Reset(Nothing)

            RaiseEvent Reloaded()
        Else
            Dim workerOeffnen As BackgroundWorker = New BackgroundWorker()
            Dim kochbuchStream = kochbuchFile.KochbuchDateiStream
            Dim menuStream = kochbuchFile.MenüDateiStream

            ' Parsing runs on the worker thread; the result is either a KochbuchData or an
            ' exception passed on through e.Error.
            AddHandler workerOeffnen.DoWork, Sub(sender, e) e.Result = (New OeffneKochbuch(kochbuchStream, menuStream)).Öffnen()
            AddHandler workerOeffnen.RunWorkerCompleted, Sub(sender, e)
                                                             'Nur Öffnen, falls er in der Zwischenzeit nicht extern wieder geöffnet wurde
                                                             If kochbuchStream Is kochbuchFile.KochbuchDateiStream Then
                                                                 If e.Error IsNot Nothing Then
                                                                     ' Only OpenKochbuchException is recovered from: the
                                                                     ' faulty files are backed up with the suffix
                                                                     ' "_Fehlerhaft" and the partial data is kept; any
                                                                     ' other error is rethrown in the completion handler.
                                                                     Dim ex = TryCast(e.Error, OpenKochbuchException)
                                                                     If ex IsNot Nothing Then
                                                                         Try
                                                                             BackupErstellen("_Fehlerhaft", kochbuchBackupPfad, kochbuchDateiPfad, kochbuchMenüsPfad)
                                                                         Catch : End Try

                                                                         'Fehler anzeigen
                                                                         mMainView.ErrorMessage(ex.Message, Übersetzen.Translate("Öffnen"))

                                                                         'Fehlerhaftes Kochbuch übernehmen
                                                                         Data = ex.PartialData
                                                                     Else
                                                                         Throw e.Error
                                                                     End If
                                                                 Else
                                                                     Data = CType(e.Result, KochbuchData)
                                                                 End If

                                                                 ' The saver writes back to the same streams the data
                                                                 ' was read from.
                                                                 speicherer = New SpeicherKochbuch(kochbuchStream, menuStream, Data)

                                                                 Me.recipeBox.Reset(Data)
                                                                 Me.StartSyncServer()

                                                                 If Not kochbuchFile.Schreibgeschützt Then
                                                                     'Standardkategorien in neue Kochbücher inkludieren
                                                                     If Data.Kategorien.Count = 0 And Data.Rezepte.Count = 0 Then
                                                                         ' A writable cookbook with no categories and no
                                                                         ' recipes gets the five translated default
                                                                         ' categories in one batch between BeginChanges and
                                                                         ' EndChanges.
                                                                         Data.BeginChanges()
                                                                         For Each name In defaultCategories
                                                                             Data.AddNewCategory(Übersetzen.Translate(name), "")
                                                                         Next
                                                                         Data.EndChanges()
                                                                     End If

                                                                     ' Unused pictures are only looked for when the files
                                                                     ' are writable.
                                                                     checkPictures.CheckPictures(Data.Rezepte.Values)
                                                                 End If

                                                                 RaiseEvent Reloaded()
                                                             End If
                                                         End Sub


            workerOeffnen.RunWorkerAsync()
        End If
    End Sub


    ''' <summary>
    ''' Returns the SHA1 hash as 40 lowercase hex characters; FileShare.ReadWrite allows hashing a
    ''' file that another process has open for writing.
    ''' </summary>
    Public Shared Function GetFileHash(sFile As String) As String
        Using stream As FileStream = New FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Dim hash As Byte() = SHA1.Create().ComputeHash(stream)
            Dim sb As New StringBuilder()
            For i = 0 To hash.GetUpperBound(0)
                ' "x2" gives two lowercase hex digits per byte, so byte 10 becomes "0a".
                sb.Append(hash(i).ToString("x2"))
            Next

            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Returns the picture's name relative to the picture folder, or Nothing on failure. The steps
    ''' are: check the extension; a file already in the folder keeps its name; a BMP is converted to
    ''' JPEG; then a match by hash on the server, then a same-name local file with the same hash,
    ''' and otherwise a copy under a unique name.
    ''' </summary>
    Private Function AddPictureToFolder(ByVal file As String) As String
        Dim filename As String = Path.GetFileName(file)

        'Abbrechen, falls nicht erlaubte Endung oder bereits existents
        If Not HasValidPictureExtension(filename) Then
            Return Nothing
        ElseIf String.Compare(Path.GetDirectoryName(file), Path.GetFullPath(kochbuchBilderPfad), StringComparison.OrdinalIgnoreCase) = 0 Then
            Return filename
        Else
            'BMP in JPEG konvertieren
            If Path.GetExtension(filename).ToLower = ".bmp" Then
                Try
                    Using bmp As New Bitmap(file)
                        Dim jpgFilename As String = Path.ChangeExtension(filename, ".jpg")
                        ' A unique name in the temp folder avoids overwriting an existing temp
                        ' file; the JPEG is written at quality 90.
                        Dim jpgUniqueName As String = Path.Combine(Path.GetTempPath(), GetUniqueFilename(Path.GetTempPath(), jpgFilename))
                        ThumbnailImageCreator.CompressJPEG(bmp, jpgUniqueName, 90)

                        ' The file and its name switch to the JPEG only after a successful
                        ' conversion; if it fails, the BMP is used unchanged.
                        file = jpgUniqueName
                        filename = jpgFilename
                    End Using
                Catch ex As Exception
                    Trace.TraceError("Error converting bitmap to PNG, continuing with BMP ""{0}"": {1}", file, ex.Message)
                End Try
            End If

            Dim hash As String
            Try
                ' The hash of the file, which may be the converted JPEG, is used both for the
                ' server lookup and for the local comparison.
                hash = GetFileHash(file)
            Catch ex As Exception
                Trace.TraceError("Couldn't create hash of ""{0}"": {1}", file, ex.Message)
                Return Nothing
            End Try

            'get pictures with same hash
            Dim sameHashPicture = Server.GetPictureFileFromHash(hash)
            ' The server's known picture is reused only if its file really exists locally.
            If sameHashPicture IsNot Nothing AndAlso IO.File.Exists(kochbuchBilderPfad & sameHashPicture) Then
                'existing picture with same hash exists
                Return sameHashPicture
            Else
                'remove forbidden characters
                filename = filename.Replace("<", "_").Replace(">", "_").Replace(":", "_").Replace("/", "_").Replace("\", "_").Replace("!", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")


                'get same pictures from local folder by filename or hash to avoid duplicates
                Dim sameNamePictureFiles As String()
                'check filename
                Dim samePictureFilesPattern As String = Path.GetFileNameWithoutExtension(filename) & "*" & Path.GetExtension(filename)

                ' For "cake.jpg" the pattern is "cake*.jpg", which also matches the "cake (2).jpg"
                ' names produced by GetUniqueFilename.
                sameNamePictureFiles = Nothing

                Try
                    ' A missing folder leaves the list empty; the folder is created before the
                    ' copy below.
                    sameNamePictureFiles = Directory.GetFiles(kochbuchBilderPfad, samePictureFilesPattern)
                Catch ex As DirectoryNotFoundException

                End Try


                If sameNamePictureFiles IsNot Nothing AndAlso sameNamePictureFiles.Length > 0 Then
                    'filename maybe exists
                    For Each pictureFile In sameNamePictureFiles
                        Try
                            ' If one candidate cannot be hashed, the error is logged and the loop
                            ' moves on to the next file.
                            If GetFileHash(pictureFile) = hash Then
                                'already exists and identical
                                Return Path.GetFileName(pictureFile)
                            End If
                        Catch ex As Exception
                            Trace.TraceError("Couldn't create hash of ""{0}"": {1}", file, ex.Message)
                        End Try
                    Next
                End If

                ' If "cake.jpg" already exists with different content, the copy becomes "cake
                ' (2).jpg".
                filename = GetUniqueFilename(kochbuchBilderPfad, filename)

                Try
                    Directory.CreateDirectory(kochbuchBilderPfad)
                    IO.File.Copy(file, kochbuchBilderPfad & filename, True)
                Catch ex As Exception
                    Trace.TraceError("Couldn't copy file ""{0}"": {1}", file, ex.Message)
                    Return Nothing
                End Try
                Return filename
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike AddPictureToFolder, no hash is compared: an existing thumbnail with the same name is
    ''' reused whatever its content.
    ''' </summary>
    Friend Function AddThumbPictureToFolder(ByVal file As String) As String
        Dim filename As String = Path.GetFileName(file)

        'Abbrechen, falls nicht erlaubte Endung
        If Not HasValidPictureExtension(filename) Then
            Return Nothing
        ElseIf String.Compare(Path.GetDirectoryName(file), Path.GetFullPath(kochbuchBilderThumbPfad), StringComparison.OrdinalIgnoreCase) = 0 Then
            Return filename
        Else
            Try
                Dim thumbFile = Path.Combine(kochbuchBilderThumbPfad, filename)
                If IO.File.Exists(thumbFile) Then
                    Return filename
                End If
                Directory.CreateDirectory(kochbuchBilderThumbPfad)
                IO.File.Copy(file, thumbFile, True)
            Catch ex As Exception
                Trace.TraceError("Couldn't copy file ""{0}"": {1}", file, ex.Message)
                Return Nothing
            End Try

            Return filename
        End If
    End Function

    ''' <summary>
    ''' generates filename that doesn't exists in folder, max. filename (100), filename (101),...
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetUniqueFilename(ByVal folder As String, ByVal fileName As String) As String
        ' Numbering starts at 2: if "a.png" and "a (2).png" exist, the result is "a (3).png"; the
        ' folder is not part of the returned name.
        If IO.File.Exists(IO.Path.Combine(folder, fileName)) Then
            Dim pictureNameComponents As String = IO.Path.GetFileNameWithoutExtension(fileName) & " ("
            Dim pictureExtensionComponent As String = ")" & IO.Path.GetExtension(fileName)

            Dim pictureFileWithoutNumber As String = IO.Path.Combine(folder, pictureNameComponents)

            'find unique filename
            Dim picCount As Integer = 1
            Do
                picCount += 1
            Loop While IO.File.Exists(pictureFileWithoutNumber & picCount & pictureExtensionComponent)

            'generate new filename
            fileName = pictureNameComponents & picCount & pictureExtensionComponent
        End If

        Return fileName
    End Function

    ''' <summary>
    ''' Returns the picture's index in the list, or -1 if adding it to the folder failed. A name
    ''' already in the list keeps its old index and is not moved. Position must be between 0 and
    ''' Count, otherwise the name is appended: with ["a","b"], position 1 gives ["a","c","b"] and
    ''' returns 1, while position 5 appends and returns 2.
    ''' </summary>
    Public Function AddPicture(ByVal file As String, ByRef pictures As List(Of String), Optional ByVal position As Integer = -1) As Integer
        'Bild in Ordner kopieren
        Dim bildname As String = AddPictureToFolder(file)
        If bildname Is Nothing Then Return -1

        'Bildname in Liste an gewünschter Position einfügen, sofern er dort nicht schon ist
        Dim alteIndex As Integer = pictures.IndexOf(bildname)
        If alteIndex > -1 Then
            Return alteIndex
        ElseIf position > -1 AndAlso position <= pictures.Count Then
            pictures.Insert(position, bildname)
            Return position
        Else
            pictures.Add(bildname)
            Return pictures.Count - 1
        End If
    End Function

    Public Sub EnsureConsistentData()
        RaiseEvent DoCommitChanges()
    End Sub

    ''' <summary>
    ''' The command is bound to the current Data just before it runs, so undo and redo act on the
    ''' data that was open at that time.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal command As Command)
        RaiseEvent DoCommitChanges()

        command.SetKData(Me.Data)
        Me.invoker.execute(command)
    End Sub
    Public Sub Undo()
        RaiseEvent DoCommitChanges()

        Me.invoker.undo()
    End Sub
    Public Sub Redo()
        RaiseEvent DoCommitChanges()

        Me.invoker.redo()
    End Sub

    ''' <summary>
    ''' Returns a clone, so editing does not touch the stored recipe until CommitEditedRecipe; an
    ''' unknown key gives Nothing.
    ''' </summary>
    Public Function BeginEditingRecipe(ByVal recipeKey As Integer) As Rezept
        Dim original = Me.Data.FindRezeptByKey(recipeKey)
        If original Is Nothing Then Return Nothing

        Return original.Clone()
    End Function
    ''' <summary>
    ''' Returns False when the recipe is Nothing, its key no longer exists or its content is
    ''' unchanged; otherwise the change goes through a CommitRezept command, which makes it
    ''' undoable.
    ''' </summary>
    Public Function CommitEditedRecipe(ByVal changedRecipe As Rezept) As Boolean
        If changedRecipe Is Nothing Then Return False

        Dim original = Me.Data.FindRezeptByKey(changedRecipe.Key)
        If original Is Nothing Then Return False

        If changedRecipe.IsContentEqual(original) Then Return False

        Dim command = New CommitRezept(original.Key, changedRecipe)
        command.SetKData(Data)
        invoker.execute(command)
        Return True
    End Function

    Public Function GetRecipeConflict(ByVal recipeUid As Long) As RezeptConflictUser
        If Me.Server Is Nothing Then Return Nothing

        Return Me.Server.GetRecipeConflict(recipeUid)
    End Function

    ''' <summary>
    ''' Remembered so that servers created by later reloads use it in StartSyncServer.
    ''' </summary>
    Private sSyncEnabled As Boolean
    Public WriteOnly Property SyncEnabled As Boolean
        Set(value As Boolean)
            sSyncEnabled = value
            If Me.Server IsNot Nothing Then
                ' Uses the same three conditions as StartSyncServer.
                Me.Server.Enabled = value AndAlso Not Me.FilesReadOnly AndAlso Me.Data.Sync.IsSet
            End If
        End Set
    End Property

    ''' <summary>
    ''' Expects both Server and Data to exist.
    ''' </summary>
    Public Sub LogoutSyncro()
        'Remove all User-Data
        Me.Server.Enabled = False
        Me.Data.Sync.Reset()
    End Sub
    ''' <summary>
    ''' Forwarding the event also stops or starts the autosave timer through the constructor's
    ''' handler; the import listener only accepts files from other instances while the files are
    ''' writable.
    ''' </summary>
    Private Sub kochbuch_FilesReadOnlyChanged(ByVal [readOnly] As Boolean) Handles kochbuchFile.SchreibgeschütztChange
        RaiseEvent FilesReadOnlyChanged([readOnly])

        If [readOnly] Then
            Me.listenerImport.StopOpenListener()
        Else
            Me.listenerImport.StartOpenListener()
        End If
    End Sub

    ''' <summary>
    ''' Translation keys, translated on use; creating and removing the defaults share this list, so
    ''' both match by the same translated names.
    ''' </summary>
    Private Shared ReadOnly defaultCategories As String() = {"StandardVorspeisen", "StandardHauptgerichte", "StandardNachspeisen", "StandardKuchen", "StandardDrinks"}
    ''' <summary>
    ''' Only runs when there are no recipes. It removes each default category found by its
    ''' translated name whose Uid is zero or less; Finally ensures EndChanges runs even if a removal
    ''' throws.
    ''' </summary>
    Public Sub RemoveDefaultCategories()
        If Me.Data.Rezepte.Count = 0 Then
            Try
                Me.Data.BeginChanges()

                For Each name In defaultCategories
                    Dim index = Me.Data.Kategorien.IndexOfName(Übersetzen.Translate(name))
                    ' check if default category exists and has no User-Uid (0 or NULL) and no recipes
                    If index <> -1 Then
                        Dim category = Me.Data.Kategorien.Item(index)
                        If category.Uid <= 0 Then
                            Me.Data.RemoveCategory(category.Key, True)
                        End If
                    End If
                Next
            Finally
                Me.Data.EndChanges()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' GetPort returns -1 when no listener port is recorded. True means the command-line files were
    ''' handed to the running instance; any failure, or having no files, returns False.
    ''' </summary>
    Public Shared Function CheckCommandlineRemote(ByVal kochbuchDateiPfad As String) As Boolean
        Dim port = ListenForImport.GetPort(ListenForImport.getDefaultPortFile(kochbuchDateiPfad))
        If port > -1 Then
            'server is running
            Try
                Dim files = GetFileFromCommandLine()
                If files.Count = 0 Then
                    Return False
                End If

                Using client = New TcpClient()
                    client.Connect(New IPEndPoint(IPAddress.Loopback, port))
                    Using writer = New StreamWriter(client.GetStream())
                        ' The paths are joined with "|", so "a.rez" and "b.txt" are sent as
                        ' "a.rez|b.txt"; disposing the writer ends the message.
                        writer.Write(String.Join("|", files.ToArray()))
                    End Using
                End Using
                Return True
            Catch : End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Requires LoadFiles to have created the watcher; read-only files ignore command-line imports.
    ''' </summary>
    Public Sub CheckCommandLine()
        If kochbuchFile.Schreibgeschützt Then Return

        Dim files = GetFileFromCommandLine()
        If files.Count > 0 Then RaiseEvent FileToImport(files)
    End Sub
    Private Shared Function GetFileFromCommandLine() As List(Of String)
        Dim args As String() = Environment.GetCommandLineArgs
        Dim files As New List(Of String)()

        ' Index 0 is the program itself, so scanning starts at 1 and keeps only arguments that
        ' name existing files.
        For i As Integer = 1 To args.Length - 1
            If IO.File.Exists(args(i)) Then
                files.Add(args(i))
            End If
        Next

        Return files
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' The watcher is disposed before the sync server is stopped, and the fields are cleared
    ''' afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'dispose managed state (managed objects).
                Me.listenerImport.Dispose()
                Me.tmrAutosave.Dispose()
                If Me.kochbuchFile IsNot Nothing Then Me.kochbuchFile.Dispose()
                Me.StopSyncServer()
                Me.kochbuchFile = Nothing
                Me.Server = Nothing
                Me.Data = Nothing
                Me.checkPictures = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Commits pending edits, runs the import through ImportFile and selects the imported recipes
    ''' in the view, if there is one.
    ''' </summary>
    Public Function Import(ByVal files As List(Of String), ByVal RKMMKategorienImportieren As Boolean, ByVal programmSprache As String, ByVal ersetzeSonderzeichen As Boolean) As ImportResult
        RaiseEvent DoCommitChanges()

        Dim importFile = New ImportFile(Me, kochbuchBilderPfad, mMainView, RKMMKategorienImportieren, programmSprache, ersetzeSonderzeichen)

        Dim result = importFile.Import(files)
        If result Is Nothing Then Return Nothing

        If mMainView IsNot Nothing Then mMainView.SelectRecipes(result.ImportRezeptKeys, 0, True)

        Return result
    End Function

    ''' <summary>
    ''' Only the first 5,000,000 characters are used for the repeat check and detection, but the
    ''' full clipboardText is imported. Text counts as an import candidate when it contains
    ''' "Meal-Master" or "REZKONV" plus a run of five "-", "=" or "M". Asking the user requires
    ''' mMainView.
    ''' </summary>
    Public Function checkClipboard(clipboardText As String, programmSprache As String, rKMMKategorienImportieren As Boolean, ersetzeSonderzeichen As Boolean) As ImportResult
        'Clipboard auf enthaltene Rezepte checken, falls Zwischenablage Text enthält
        Dim importText As String

        If clipboardText.Length > 5000000 Then
            importText = clipboardText.Substring(0, 5000000)
        Else
            importText = clipboardText
        End If

        If importText <> lastClipboardText Then
            lastClipboardText = importText

            'Importtext testen nach RKMM/RZKN (eventuell inkompetent, aber geht schneller...)
            'RKMM und Rezeptkonverter haben IMMER "Meal-Master" in der ersten oder zweiten Zeile
            If importText.IndexOf("Meal-Master", StringComparison.OrdinalIgnoreCase) > -1 OrElse
                importText.IndexOf("REZKONV", StringComparison.OrdinalIgnoreCase) > -1 Then
                'RKMM hat ausserdem immer eine Zeichenkette aus - oder aus = oder aus M in Folge
                If importText.IndexOf("-----", StringComparison.OrdinalIgnoreCase) > -1 OrElse
                    importText.IndexOf("=====", StringComparison.OrdinalIgnoreCase) > -1 OrElse
                    importText.IndexOf("MMMMM", StringComparison.OrdinalIgnoreCase) > -1 Then

                    If mMainView.AskClipboardImport Then
                        RaiseEvent DoCommitChanges()

                        Dim importer As New Import(Me, kochbuchBilderPfad, mMainView)
                        Dim importerteRezepte As New ImportRKMM(programmSprache, rKMMKategorienImportieren, ersetzeSonderzeichen)

                        Dim result = importer.Importieren(importerteRezepte.ImportRK_MMRezepte(clipboardText), "")
                        If result Is Nothing Then Return Nothing

                        If mMainView IsNot Nothing Then mMainView.SelectRecipes(result.ImportRezeptKeys, 0, True)

                        Return result
                    End If
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A download is requested when no path is found, or when a big picture was wanted but
    ''' isBigPicture is False after the lookup: full size for big pictures, 256x256 otherwise. The
    ''' path known now is returned, possibly Nothing, and NewPictureAvailable reports the result.
    ''' </summary>
    Public Function GetPicturePath(name As String, useBigPicture As Boolean) As String
        Dim isBigPicture As Boolean = useBigPicture
        Dim picturePath = KochbuchData.GetPicturePath(name, isBigPicture, kochbuchBilderPfad, kochbuchBilderThumbPfad)

        If picturePath Is Nothing OrElse useBigPicture And Not isBigPicture Then
            If useBigPicture Then
                Server.DownloadPicture(name, Nothing)
            Else
                Server.DownloadPicture(name, New Size(256, 256))
            End If
        End If
        Return picturePath
    End Function

    ''' <summary>
    ''' Passes the unused picture names and their total size on to the view.
    ''' </summary>
    Private Sub checkPictures_CheckPicturesFinished(result As CheckPicturesLoader.CheckPicturesResult) Handles checkPictures.CheckPicturesFinished
        RaiseEvent UnusedPicturesFound(result.ungenutzteBilder, result.ungenutzteBilderSize)
    End Sub

    Public Function getSortedRecipes() As ICollection(Of Rezept)
        Dim result = New List(Of Rezept)(Data.Rezepte.Values)

        ' Sorted by Name with String.CompareTo, which compares by the current culture.
        result.Sort(Function(r1, r2) r1.Name.CompareTo(r2.Name))

        Return result
    End Function

    ''' <summary>
    ''' Picture names must match exactly.
    ''' </summary>
    Public Function GetRecipesWithPicture(picture As String) As ICollection(Of Rezept)
        Dim result = New List(Of Rezept)
        For Each r In Data.Rezepte.Values
            If r.Bilder.Contains(picture) Then
                result.Add(r)
            End If
        Next
        Return result
    End Function
End Class
