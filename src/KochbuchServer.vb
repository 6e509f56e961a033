' Keeps a local cookbook in sync with a remote server. Each public request (register, login,
' refresh, push, picture transfer, merge download, network check) is wrapped in a job and queued
' on one WorkList, and that WorkList runs it against the ServerAPI, the SQLite Database and the
' KochbuchData. Jobs reach back into this object only through the nested
' KochbuchServerInnerAccess, which exposes the server state, the API and the database, and
' forwards job results to the public events. Two timers drive the work: a refresh timer queues a
' RefreshJob on each tick, and a push timer gathers bursts of local data changes into a single
' PushJob, optionally followed by a picture upload. Setting Enabled to True starts the timers and
' the first refresh, and Dispose shuts down the queue before closing the database.
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Drawing
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Drawing.Imaging

Public Class KochbuchServer
    Implements IDisposable
    ''' <summary>
    ''' Der Http-Client für den Zugriff auf die Server zum Versionsabgleich und zum Bilderdownload/upload
    ''' </summary>
    Private ReadOnly sServer As New ServerAPI(If(Environment.GetEnvironmentVariable("KOCHBUCH_SYNC_SERVER"), SYNC_SERVER), If(Environment.GetEnvironmentVariable("KOCHBUCH_SYNC_SERVER_UI"), SYNC_SERVER_UI), SYNC_SERVER_COOKIE_PREFIX)
    ''' <summary>
    ''' Der Pfad zur Kochbuchdatei
    ''' </summary>
    Private ReadOnly kochbuchDateiPfad As String
    ''' <summary>
    ''' Der Pfad zum Bilderverzeichnis mit den Rezeptbildern
    ''' </summary>
    Private ReadOnly kochbuchBilderPfad As String
    ''' <summary>
    ''' Der Pfad zum Thumbnailverzeichnis mit den verkleinerten Rezeptbildern
    ''' </summary>
    Private ReadOnly kochbuchBilderThumbPfad As String
    '''<summary>Die Kochbuchdaten</summary>
    Private ReadOnly kData As KochbuchData
    ''' <summary>
    ''' Der Verbindungsaufbau zur SQL-Lite Datenbank
    ''' </summary>
    Private db As Database
    ''' <summary>
    ''' Checks recipe pictures in the background; when a check finishes, the constructor's handler
    ''' queues a picture download and a delayed push that includes pictures.
    ''' </summary>
    Private ReadOnly checkPictures As CheckPicturesSyncro
    ''' <summary>Ist der User eingeloggt</summary>
    Private lLoggedIn As Boolean
    ''' <summary>Aktueller Öffentlicher Status des Servers</summary>
    Private sServerState As NetworkState = NetworkState.Online
    ''' <summary>Letzte erfolgreiche Aktualisierung</summary>
    Public LastSuccessfulRefresh As Date
    Public DaysLeft As Integer?
    ''' <summary>
    ''' Friend so that code in the same assembly can set it, while outside code can only read it
    ''' through PushDisabled.
    ''' </summary>
    Friend pPushDisabled As Boolean
    Public ReadOnly Property PushDisabled As Boolean
        Get
            Return pPushDisabled
        End Get
    End Property
#Region "Events"
    ''' <summary>Passwort ist gültig.</summary>
    ''' <param name="token">Das neue Token</param>
    ''' <param name="loggedIn">Ist der Nutzer jetzt eingeloggt?</param>
    ''' <param name="error">Der aufgetretene Fehler oder Nothing</param>
    Public Event LoginResult(token As String, loggedIn As Boolean, [error] As Exception)
    ''' <summary>New Account successfully registered</summary>
    Public Event Registered(token As String, [error] As Exception)
    ''' <summary>Neue Rezepte wurden übertragen</summary>
    ''' <param name="pushed">true, wenn es Neuigkeiten auf dem Server gab.</param>
    Public Event PushCompleted(pushed As Boolean)
    ''' <summary>Es wurden neue Serverdaten heruntergeladen und angewendet.</summary>
    Public Event RefreshComplete()
    ''' <summary>Ein neuer Konflikt wurde hereingereicht</summary>
    Public Event NewConflict()
    ''' <summary>Neue gelöschte Rezepte wurden hereingereicht</summary>
    Public Event DownloadedDeletedRecipes(page As Integer, cookbook As KochbuchServerData)
    ''' <summary>Die Refreshclass beinhaltet noch nicht alle Änderungen und 
    ''' wird gleich zurückgesetzt, woraufhin ein Refresh erhalten wird, der
    ''' alle Änderungen berücksichtigt.</summary>
    Public Event BeforeRefresh()
    Public Event UploadedPicture()
    Public Event DownloadedPicture(bild As String, success As Boolean)
    ''' <summary>Zeigt an, dass es ein Problem mit dem Server gibt (oder wieder in Ordnung ist).</summary>
    Public Event ServerStateChanged(serverState As NetworkState)
    ''' <summary>Wird nach einer Änderung des Enabled-Status aufgerufen</summary>
    Public Event EnabledChanged(enabled As Boolean)
#End Region
    ''' <summary>
    ''' VB runs field initializers in the order they appear, so this must stay above workList;
    ''' otherwise WorkList would receive Nothing.
    ''' </summary>
    Private ReadOnly innerAccess As New KochbuchServerInnerAccess(Me)
    Private ReadOnly workList As New WorkList(innerAccess)
    ''' <summary>
    ''' Gives jobs narrow access to the server's private state and Raise methods, so the public
    ''' surface of KochbuchServer does not need to expose them.
    ''' </summary>
    Public Class KochbuchServerInnerAccess
        Private ReadOnly parent As KochbuchServer
        Sub New(parent As KochbuchServer)
            Me.parent = parent
        End Sub
        Friend Property ServerState As NetworkState
            Get
                Return parent.sServerState
            End Get
            Set(value As NetworkState)
                ' The value is stored before the event is raised, so handlers that read
                ' ServerState already see the new value.
                parent.sServerState = value
                parent.RaiseServerStateChanged(value)
            End Set
        End Property
        Friend ReadOnly Property pub As KochbuchServer
            Get
                Return parent
            End Get
        End Property
        Friend ReadOnly Property ServerAPI As ServerAPI
            Get
                Return parent.sServer
            End Get
        End Property
        Public ReadOnly Property db As Database
            Get
                Return parent.db
            End Get
        End Property
        Friend Sub RaiseRefreshComplete()
            parent.RaiseRefreshComplete()
        End Sub
        Friend Sub RaiseNewConflict()
            parent.RaiseNewConflict()
        End Sub
        Friend Sub RaiseBeforeRefresh()
            parent.RaiseBeforeRefresh()
        End Sub
        Friend Sub RaisePushCompleted(pushed As Boolean)
            parent.RaisePushCompleted(pushed)
        End Sub
        Friend Sub RaiseDownloadedDeletedRecipes(page As Integer, cookbook As KochbuchServerData)
            parent.RaiseDownloadedDeletedRecipes(page, cookbook)
        End Sub
        Friend Sub RaiseUploadedPicture()
            parent.RaiseUploadedPicture()
        End Sub
        Friend Sub RaiseLoginResult(token As String, loggedIn As Boolean, Optional [error] As Exception = Nothing)
            parent.RaiseLoginResult(token, loggedIn, [error])
        End Sub
        Friend Sub RaiseDownloadedPicture(bild As String, success As Boolean)
            parent.RaiseDownloadedPicture(bild, success)
        End Sub
        Friend Sub RaiseRegistered(token As String, Optional [error] As Exception = Nothing)
            parent.RaiseRegistered(token, [error])
        End Sub
    End Class
    Public Sub New(kochbuchDateiPfad As String, kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String, kdata As KochbuchData)
        Me.kData = kdata
        Me.kochbuchDateiPfad = kochbuchDateiPfad
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad
        ' The SQLite file sits next to the cookbook file; for example, a cookbook at
        ' D:\Daten\kochbuch.xml uses D:\Daten\db.sqlite.
        Me.db = New Database(Path.Combine(Path.GetDirectoryName(kochbuchDateiPfad), "db.sqlite"))
        Me.checkPictures = New CheckPicturesSyncro(db, kochbuchBilderPfad, kochbuchBilderThumbPfad)
        ' A finished picture check queues a download with no picture name and schedules a push
        ' that also uploads pictures.
        AddHandler checkPictures.CheckPicturesFinished, Sub()
                                                            DownloadPicture()
                                                            PushLater(True)
                                                        End Sub
        ' Picture changes only set the upload flag and schedule nothing by themselves. Category or
        ' recipe changes start a picture check and restart the push delay: the check covers just
        ' the changed recipe when exactly one changed, and all recipes otherwise.
        AddHandler kdata.DataChanged, Sub(kategorienKey As ICollection(Of Integer), rezepteKey As ICollection(Of Integer), bilderKey As ICollection(Of String))
                                          If bilderKey.Count > 0 Then uploadPicturesWithNextPush = True
                                          If kategorienKey.Count > 0 OrElse rezepteKey.Count > 0 Then
                                              If rezepteKey.Count = 1 Then
                                                  ' ICollection has no indexer, so the single key is
                                                  ' read through an enumerator.
                                                  Using e = rezepteKey.GetEnumerator
                                                      e.MoveNext()
                                                      Dim r = kData.FindRezeptByKey(e.Current)
                                                      ' The key may belong to a recipe that no longer
                                                      ' exists; in that case no check is started.
                                                      If r IsNot Nothing Then checkPictures.CheckPictures(r.Bilder)
                                                  End Using
                                              Else
                                                  checkPictures.CheckPictures(kData.Rezepte.Values)
                                              End If
                                              PushLater()
                                          End If
                                      End Sub
        ' 60000 ms means one queued refresh per minute until SetRefreshTimerInterval changes it.
        tmrRefresh.Interval = 60000
        AddHandler tmrRefresh.Elapsed, Sub() StartRefresh()
        ' 2000 ms is the push delay; each call to PushLater restarts it.
        tmrPush.Interval = 2000
        AddHandler tmrPush.Elapsed, Sub()
                                        ' Timers.Timer repeats by default, so it is switched off
                                        ' first; this makes each push delay fire once. The picture
                                        ' upload is queued after the push job.
                                        tmrPush.Enabled = False
                                        StartPush()
                                        If uploadPicturesWithNextPush Then
                                            uploadPicturesWithNextPush = False
                                            UploadPicture()
                                        End If
                                    End Sub
    End Sub
    ''' <summary>
    ''' Gibt oder setzt das ComponentModel.ISynchronizeInvoke-Objekt.
    ''' Dieses wird nach dem Cross-Thread Events verwendet.
    ''' Bei einer Konsolenanwendung kann es Nothing sein, dann werden
    ''' die Events sofort ausgeführt.
    ''' </summary>
    Public Property SynchronizingObject As ComponentModel.ISynchronizeInvoke
        Get
            ' Only the refresh timer is read back; the setter keeps both timers and the WorkList
            ' on the same object.
            Return tmrRefresh.SynchronizingObject
        End Get
        Set(value As ComponentModel.ISynchronizeInvoke)
            tmrRefresh.SynchronizingObject = value
            tmrPush.SynchronizingObject = value
            workList.SynchronizingObject = value
        End Set
    End Property
#Region "Aktivität"
    Private ReadOnly tmrRefresh As New Timers.Timer
    Private ReadOnly tmrPush As New Timers.Timer
    ''' <summary>
    ''' Stop then Start restarts the countdown, so five changes within a second produce one push 2 s
    ''' after the last change. The flag is ORed, so a later call without pictures does not cancel an
    ''' earlier picture request.
    ''' </summary>
    Public Sub PushLater(Optional alsoPictures As Boolean = False)
        uploadPicturesWithNextPush = uploadPicturesWithNextPush Or alsoPictures
        tmrPush.Stop()
        tmrPush.Start()
    End Sub
    ''' <summary>
    ''' Shortening the interval triggers an immediate refresh when the last success is already older
    ''' than the new interval. Example: interval 60000, new 10000, last refresh 30 s ago, so 30000
    ''' &gt; 10000 and a refresh starts. If the last refresh was 5 s ago, only the interval changes.
    ''' Lengthening the interval never refreshes.
    ''' </summary>
    Public Sub SetRefreshTimerInterval(newInterval As Integer)
        If tmrRefresh.Interval > newInterval Then
            ' LastSuccessfulRefresh is compared with UtcNow, so it is expected in UTC; its default
            ' Date.MinValue always counts as overdue.
            If Date.UtcNow.Subtract(LastSuccessfulRefresh).TotalMilliseconds > newInterval Then
                tmrRefresh.Stop()
                tmrRefresh.Start()
                StartRefresh()
            End If
        End If
        tmrRefresh.Interval = newInterval
    End Sub
#End Region
#Region "Serverabfragen"
    Private Const SYNC_SERVER As String = "https://api.recipe-sync.example/"
    Private Const SYNC_SERVER_UI As String = "https://app.recipe-sync.example/"
    Private Const SYNC_SERVER_COOKIE_PREFIX As String = "kb_"
    ''' <summary>
    ''' Like every request below, this only queues a job and returns at once; the outcome arrives
    ''' later through the events.
    ''' </summary>
    Public Sub Register(email As String, agb As Boolean)
        workList.Add(New RegisterJob(email, agb, innerAccess, kData))
    End Sub
    Public Sub LoginToken()
        ' Logs in again with the token and email already stored in the sync settings.
        workList.Add(New LoginTokenJob(kData.Sync.Token, kData.Sync.Email, innerAccess, kData))
    End Sub
    Public Sub StartRefresh()
        workList.Add(New RefreshJob(innerAccess, kData))
    End Sub
    Public Sub StartDownloadDeletedRecipes(page As Integer)
        workList.Add(New DownloadDeletedJob(page, innerAccess, kData))
    End Sub
    ''' <summary>
    ''' Stopping the push timer first keeps a pending delayed push from queuing a second PushJob.
    ''' </summary>
    Public Sub StartPush()
        tmrPush.Stop()
        workList.Add(New PushJob(innerAccess, kData))
    End Sub
    Public Sub UploadPicture()
        workList.Add(New UploadPictureJob(innerAccess, kData, kochbuchBilderPfad, kochbuchBilderThumbPfad))
    End Sub
    Public Sub DownloadPicture()
        ' Passes no picture name and an empty size, unlike the overload that asks for one named
        ' picture.
        workList.Add(New DownloadPictureJob(Nothing, Size.Empty, innerAccess, kData, kochbuchBilderPfad, kochbuchBilderThumbPfad))
    End Sub
    ''' <summary>
    ''' For the Size structure, Nothing is Size.Empty, so leaving out größe gives the same size as
    ''' the parameterless overload.
    ''' </summary>
    Public Sub DownloadPicture(bild As String, Optional größe As Size = Nothing)
        workList.Add(New DownloadPictureJob(bild, größe, innerAccess, kData, kochbuchBilderPfad, kochbuchBilderThumbPfad))
    End Sub
    ''' <summary>
    ''' Lädt die alten Versionen aller Rezepte herunter, um sie als Merge-Grundlage zu verwenden.
    ''' </summary>
    Public Sub DownloadOldRezeptVersionsForMerging()
        workList.Add(New MergeJob(innerAccess, kData))
    End Sub

    ''' <summary>
    ''' Lädt die alten Versionen des konfliktierenden Rezeptes herunter.
    ''' </summary>
    Public Sub DownloadOldRezeptVersionsForMerging(conflict As RezeptConflict)
        workList.Add(New MergeJob(conflict, innerAccess, kData))
    End Sub
    Public Sub CheckNetworkState()
        workList.Add(New CheckNetworkJob(innerAccess, kData))
    End Sub
#End Region
#Region "Arbeitsliste"
    ''' <summary>
    ''' Öffnet eine Seite, die ein einloggen erfordert.
    ''' </summary>
    ''' <param name="page">Die zu öffnende Seite</param>
    Public Sub OpenLoggedinPage(page As String)
        workList.Add(New OpenLoggedinPageJob(page, innerAccess, kData))
    End Sub
    ''' <summary>
    ''' Ist der User eingeloggt?
    ''' </summary>
    Public ReadOnly Property LoggedIn As Boolean
        Get
            Return lLoggedIn
        End Get
    End Property
    Public ReadOnly Property ServerState As NetworkState
        Get
            Return sServerState
        End Get
    End Property
    ''' <summary>
    ''' The setter acts only on a real change. Disabling logs out, then stops the queue, the picture
    ''' worker and both timers. Enabling starts the refresh timer and always checks all pictures,
    ''' but queues a refresh and a push only when a token is stored.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return workList.Enabled
        End Get
        Set(value As Boolean)
            If value <> workList.Enabled Then
                If Not value Then Logout()
                workList.Enabled = value
                If value Then
                    tmrRefresh.Start()
                    If Not String.IsNullOrEmpty(kData.Sync.Token) Then

                        StartRefresh()
                        PushLater()
                    End If
                    checkPictures.CheckPictures(kData.Rezepte.Values)
                Else
                    checkPictures.ResetCheckPicturesWorker()
                    tmrPush.Stop()
                    tmrRefresh.Stop()
                End If
                RaiseEvent EnabledChanged(value)
            End If
        End Set
    End Property
#End Region
#Region "Konflikte"
    ''' <summary>
    ''' BeginChanges and EndChanges are paired through Finally, so EndChanges also runs on the early
    ''' exit. When ReplaceRezept returns False, the conflict stays open in the database and no event
    ''' is raised.
    ''' </summary>
    Public Sub ResolveRecipeConflict(recipeKey As Integer, mergedRecipe As Rezept)
        Try
            kData.BeginChanges()
            If Not kData.ReplaceRezept(recipeKey, mergedRecipe) Then Exit Sub
            db.ResolveConflict(mergedRecipe.Uid)
            ' Raised after the conflict is removed, so handlers that count conflicts already see
            ' the lower number.
            RaiseNewConflict()
        Finally
            kData.EndChanges()
        End Try
    End Sub
    Public Function RecipeConflictCount() As Integer
        Return db.GetConflicts(False, False).Count
    End Function
    ''' <summary>
    ''' The refresh is queued ahead of the push; the pending picture-upload flag is not consumed
    ''' here.
    ''' </summary>
    Public Sub SynchronizeNow()
        StartRefresh()
        StartPush()
        checkPictures.CheckPictures(kData.Rezepte.Values)
    End Sub
    Public Function GetPictureFileFromHash(fileHash As String) As String
        Dim bild = db.GetBildWithHash(fileHash)
        If bild Is Nothing Then Return Nothing
        Return bild.Dateiname
    End Function
    ''' <summary>
    ''' Conflicts whose recipe no longer exists locally are marked resolved while scanning. The
    ''' first conflict that has a local recipe is returned, or Nothing if there is none.
    ''' </summary>
    Public Function GetRecipeWithConflict() As Rezept
        For Each konflikt In db.GetConflicts(False, False)
            Dim r = kData.FindRezeptByUid(konflikt.Uid)
            If r Is Nothing Then
                db.ResolveConflict(konflikt.Uid)
            Else
                Return r
            End If
        Next
        Return Nothing
    End Function
    Public Function GetRecipeConflict(recipeUid As Long) As RezeptConflictUser
        Dim c = db.GetRezeptConflict(recipeUid)
        If c Is Nothing Then Return Nothing
        ' The origin version comes from the conflict itself, and the remote version comes from the
        ' cookbook's current sync version.
        Dim origJson = db.GetRezeptFromCache(c.Uid, c.VersionOrigin)
        Dim remJson = db.GetRezeptFromCache(c.Uid, kData.Sync.Version)
        ' If either cached version is missing, a download for this conflict is queued, but the
        ' method still returns at once. The missing side is left empty, so a later call can return
        ' the full set.
        If origJson Is Nothing OrElse remJson Is Nothing Then
            DownloadOldRezeptVersionsForMerging(c)
        End If
        Dim conflictUser As New RezeptConflictUser(c)
        conflictUser.rezeptLokal = kData.FindRezeptByUid(c.Uid)
        If remJson IsNot Nothing Then conflictUser.rezeptRemote = kData.ConvertServerRezeptToLocal(remJson)
        If origJson IsNot Nothing Then conflictUser.rezeptOrigin = kData.ConvertServerRezeptToLocal(origJson)
        Return conflictUser
    End Function
#End Region
#Region "Rückfragen"
    Private Sub RaiseRefreshComplete()
        RaiseEvent RefreshComplete()
    End Sub
    Private Sub RaiseNewConflict()
        RaiseEvent NewConflict()
    End Sub
    Private Sub RaiseBeforeRefresh()
        RaiseEvent BeforeRefresh()
    End Sub
    Private Sub RaisePushCompleted(pushed As Boolean)
        RaiseEvent PushCompleted(pushed)
    End Sub
    Private Sub RaiseDownloadedDeletedRecipes(page As Integer, cookbook As KochbuchServerData)
        RaiseEvent DownloadedDeletedRecipes(page, cookbook)
    End Sub
    Private Sub RaiseUploadedPicture()
        RaiseEvent UploadedPicture()
    End Sub
    ''' <summary>
    ''' The flag is updated before the event, so handlers see the new LoggedIn value. A success
    ''' re-enables the refresh timer. A failure that is not a WebException clears all queued jobs,
    ''' while a WebException leaves the queue as it is.
    ''' </summary>
    Private Sub RaiseLoginResult(token As String, loggedIn As Boolean, Optional [error] As Exception = Nothing)
        lLoggedIn = loggedIn
        If loggedIn Then
            tmrRefresh.Enabled = True
        ElseIf Not TypeOf [error] Is WebException Then
            workList.Clear()
        End If
        RaiseEvent LoginResult(token, loggedIn, [error])
    End Sub
    Private Sub RaiseDownloadedPicture(bild As String, success As Boolean)
        RaiseEvent DownloadedPicture(bild, success)
    End Sub
    Private Sub RaiseRegistered(token As String, Optional [error] As Exception = Nothing)
        RaiseEvent Registered(token, [error])
    End Sub
    Private Sub RaiseServerStateChanged(value As NetworkState)
        RaiseEvent ServerStateChanged(value)
    End Sub
#End Region
#Region "Dispose"
    Private disposedValue As Boolean
    ''' <summary>
    ''' The queue is disabled first so that no job uses the database while it is being disposed.
    ''' disposedValue is set even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                workList.Enabled = False
                checkPictures.ResetCheckPicturesWorker()
                db.Dispose()
                tmrPush.Stop()
                tmrRefresh.Stop()
                db = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in der Methode "Dispose(disposing As Boolean)" ein.
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Sub ResetDB()
        db.Reset()
    End Sub
#End Region
    ''' <summary>
    ''' Only ends the server session and clears the flag; the timers and the queue keep running
    ''' unless Enabled is set to False.
    ''' </summary>
    Public Sub Logout()
        sServer.Logout()
        lLoggedIn = False
    End Sub
    ''' <summary>
    ''' Set by DataChanged and by PushLater, and cleared only by the push timer handler, which then
    ''' queues the picture upload.
    ''' </summary>
    Private uploadPicturesWithNextPush As Boolean
End Class
