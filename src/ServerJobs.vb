' Background server jobs: each runs one server call in DoWork and applies its result in Completed,
' which checks for an error, then cancellation, then uses the result, and ends every path with
' MyBase.Completed. CheckNetworkJob decides between online, server down and offline. LoginTokenJob
' logs in with a token and stores the account limits from the reply. DownloadDeletedJob fetches
' one page of deleted recipes. DownloadPictureJob fetches one picture into the full-size or
' thumbnail folder and records its download state in the database. Each job overrides Equals,
' comparing the values that identify its work: the type alone, the token, the page, or the picture
' name and size.
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Drawing

Class CheckNetworkJob
    Inherits ServerJob
    Public Sub New(ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, False, 50)
    End Sub

    ''' <summary>
    ''' Shared between DoWork and the ping threads: resetEvent is released by the first successful
    ''' ping or by the last failing one, toProcess counts pings whose failure is still outstanding,
    ''' and isOnline records any success.
    ''' </summary>
    Private resetEvent As ManualResetEvent
    Private toProcess As Integer
    Private isOnline As Boolean
    ''' <summary>
    ''' Online needs both an ICMP ping to the API host and the API's own ping to succeed. Otherwise
    ''' the four public sites are pinged in parallel: if any answers, the result is ServerDown, and
    ''' if none answers, Offline.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Checking server state")
        If e.Cancel Then
            Return
        End If
        Trace.Indent()
        Try
            If Ping(server.ServerAPI.Host) AndAlso server.ServerAPI.PingServer() Then
                e.Result = NetworkState.Online
                Return
            End If
            Trace.TraceInformation("check if we are online")
            Dim webs = {"www.google.com", "www.yahoo.com", "www.sueddeutsche.de", "www.heise.de"}
            resetEvent = New ManualResetEvent(False)
            toProcess = webs.Length
            For Each [host] In webs
                Dim t As New Thread(AddressOf PingThread)
                t.Start([host])
            Next
            resetEvent.WaitOne()
            If isOnline Then
                e.Result = NetworkState.ServerDown
            Else
                e.Result = NetworkState.Offline
            End If
        Finally
            Trace.Unindent()
        End Try
    End Sub

    ''' <summary>
    ''' One thread per site. A success releases DoWork at once, without waiting for the rest.
    ''' Failures count toProcess down, and only the last one releases the event. For example, with 4
    ''' sites and 3 failures, the count stops at 1 and the success alone ends the wait. With 4
    ''' failures it reaches 0 and the result is Offline.
    ''' </summary>
    Private Sub PingThread(ByVal o As Object)
        If Ping(CStr(o)) Then
            isOnline = True
            resetEvent.Set()
        Else
            If Interlocked.Decrement(toProcess) = 0 Then
                resetEvent.Set()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses a 1000 ms timeout and a fixed ASCII payload. Only IPStatus.Success counts as reachable.
    ''' Socket and ping exceptions become False, while other exceptions propagate.
    ''' </summary>
    Private Function Ping(ByVal [Host] As String) As Boolean
        Trace.TraceInformation("Pinging {0} ...", Host)
        Try

            Using piSender As New Ping()
                Dim data As String = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa"
                Dim buffer() As Byte = Encoding.ASCII.GetBytes(data)
                Dim timeout As Integer = 1000
                Dim pResponse As PingReply = piSender.Send([Host], timeout, buffer)
                If pResponse.Status = IPStatus.Success Then
                    Trace.TraceInformation("Ping successful, RTT: {0}", pResponse.RoundtripTime)
                    Return True
                Else
                    Trace.TraceInformation("Ping failed: {0}", pResponse.Status.ToString)
                    Return False
                End If
            End Using
        Catch ex As SocketException
            Trace.TraceError("Ping failed: {0}", ex.Message)
            Return False
        Catch ex As PingException
            Trace.TraceError("Ping failed: {0}", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors and cancellation leave ServerState unchanged. Otherwise the new state is stored.
    ''' Online starts a refresh, and any other state calls CheckNetworkState again.
    ''' </summary>
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If CheckError(e.Error) Then
            Trace.TraceError("Error checking server state: {0}", e.Error.Message)
            MyBase.Completed(sender, e)
            Return
        End If
        If IsCancelled OrElse e.Cancelled Then
            Trace.TraceInformation("Checking server state cancelled")
            MyBase.Completed(sender, e)
            Return
        End If
        Dim newState As NetworkState = CType(e.Result, NetworkState)
        Trace.TraceInformation("Checking server state completed: state changed from {0} to {1}", server.ServerState.ToString, newState.ToString)
        server.ServerState = newState
        If server.ServerState = NetworkState.Online Then
            server.pub.StartRefresh()
        Else
            server.pub.CheckNetworkState()
        End If
        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Compares the type only, so every CheckNetworkJob equals every other one.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        End If
        Return True
    End Function

End Class

Class LoginTokenJob
    Inherits ServerJob

    Private ReadOnly token As String
    Private ReadOnly email As String
    Public Sub New(ByVal token As String, ByVal email As String, ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, False, 20)
        Me.email = email
        Me.token = token
    End Sub

    ''' <summary>
    ''' With an email, this is a single LoginToken call. Without one, the legacy call is made first,
    ''' and if it succeeds and returns an email, the job logs out and logs in again with that email.
    ''' The email is added to the second reply if absent, so Completed can store it. If the second
    ''' login returns an error, that error becomes the result.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Beginnnig Login, email: {0}", email)
        If e.Cancel Then
            Return
        End If
        If String.IsNullOrEmpty(email) Then
            Dim o = server.ServerAPI.LoginTokenLegacy(token)
            If Not o.ContainsKey("error") Then

                If o.ContainsKey("email") Then
                    Dim e_mail As String = DirectCast(o("email"), String)
                    server.ServerAPI.Logout()
                    o = server.ServerAPI.LoginToken(e_mail, token)
                    If Not o.ContainsKey("error") Then
                        If Not o.ContainsKey("email") Then
                            o.Add("email", e_mail)
                        End If
                    End If
                End If
            End If
            e.Result = o
        Else
            e.Result = server.ServerAPI.LoginToken(email, token)
        End If
    End Sub

    ''' <summary>
    ''' The token is reported on every path, with False on error or cancellation. Only a result
    ''' without an error updates the settings.
    ''' </summary>
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If CheckError(e.Error) Then
            Trace.TraceError("Error logging in: {0}", e.Error.Message)
            server.RaiseLoginResult(token, False, e.Error)
            MyBase.Completed(sender, e)
            Return
        End If
        If IsCancelled OrElse e.Cancelled Then
            Trace.TraceInformation("Login cancelled")
            server.RaiseLoginResult(token, False, Nothing)
            MyBase.Completed(sender, e)
            Return
        End If
        Trace.TraceInformation("Login completed")
        Dim result As Dictionary(Of String, Object) = CType(e.Result, Dictionary(Of String, Object))

        ' loggedIn ends True on success: either "loggedIn" is true or the error is
        ' "already_logged_in". Any other error leaves it False.
        Dim loggedIn As Boolean
        If result.ContainsKey("error") Then
            If CStr(result("error")) = "already_logged_in" Then
                loggedIn = True
            End If
        Else
            loggedIn = CBool(result("loggedIn"))
            If loggedIn Then
                ' If the server sends no limit, a thumbs-only account is switched to full images
                ' and every picture is marked for upload. A higher limit, e.g. 4000000 over a
                ' stored 1000000, is stored, and every picture is re-uploaded. A lower one, e.g.
                ' 500000, is only stored.
                Dim maxImagePixels As Long?
                If result.ContainsKey("maxImagePixels") Then
                    maxImagePixels = CLng(result("maxImagePixels"))
                Else
                    maxImagePixels = Nothing
                End If
                If Not maxImagePixels.HasValue Then
                    If kdata.Sync.OnlyThumbs Then
                        kdata.Sync.OnlyThumbs = False
                        server.db.SetAllBilderNeedUpload()
                        server.pub.UploadPicture()
                    End If
                ElseIf maxImagePixels.Value <> kdata.Sync.MaximumImagePixels Then
                    If maxImagePixels > kdata.Sync.MaximumImagePixels Then
                        kdata.Sync.MaximumImagePixels = maxImagePixels.Value
                        server.db.SetAllBilderNeedUpload()
                        server.pub.UploadPicture()
                    Else
                        kdata.Sync.MaximumImagePixels = maxImagePixels.Value
                    End If
                End If
            End If
            ' Accepts either key spelling, and clears DaysLeft when both are absent. This block
            ' runs for any reply without an error, even when loggedIn is False.
            If result.ContainsKey("daysLeft") Then
                server.pub.DaysLeft = CInt(result("daysLeft"))
            ElseIf result.ContainsKey("days_left") Then
                server.pub.DaysLeft = CInt(result("days_left"))
            Else
                server.pub.DaysLeft = Nothing
            End If
            If result.ContainsKey("pushDisabled") Then
                server.pub.pPushDisabled = CBool(result("pushDisabled"))
            Else
                ' Without an explicit flag, push is disabled when DaysLeft is below -3, e.g. -4
                ' disables it and -3 does not. A missing DaysLeft keeps it enabled.
                server.pub.pPushDisabled = server.pub.DaysLeft.HasValue AndAlso server.pub.DaysLeft.Value < -3
            End If
            If result.ContainsKey("email") Then
                kdata.Sync.Email = DirectCast(result("email"), String)
            End If
        End If
        ' The login result is raised before the refresh is started.
        server.RaiseLoginResult(token, loggedIn, Nothing)
        If loggedIn Then
            server.pub.StartRefresh()
        End If
        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Two login jobs are equal when they carry the same token, whatever the email.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        End If
        Dim other As LoginTokenJob = CType(obj, LoginTokenJob)
        Return other.token = Me.token
    End Function

End Class

Class DownloadDeletedJob
    Inherits ServerJob
    Private ReadOnly page As Integer
    Public Sub New(ByVal page As Integer, ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, True, 12)
        Me.page = page
    End Sub

    ''' <summary>
    ''' Requests the given page with 10 recipes per page.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Fetch deleted recipes, page {0}", page)
        Dim ms As Stream = server.ServerAPI.DownloadDeletedRecipes(page, 10)
        ' A Nothing stream becomes a Nothing result, which Completed passes on just as it does for
        ' an error.
        If ms Is Nothing Then
            e.Result = Nothing
            Return
        End If
        Dim result As New KochbuchServerData
        result.RezepteServerÖffnen(ms)
        Trace.TraceInformation("Read {0} deleted recipes", result.Rezepte.Count)
        e.Result = result
    End Sub

    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If CheckError(e.Error) Then
            Trace.TraceError("Error fetching deleted recipes: {0}", e.Error.Message)
            server.RaiseDownloadedDeletedRecipes(page, Nothing)
            MyBase.Completed(sender, e)
            Return
        End If
        If IsCancelled OrElse e.Cancelled Then
            Trace.TraceInformation("Fetching deleted recipes cancelled")
            server.RaiseDownloadedDeletedRecipes(page, Nothing)
            MyBase.Completed(sender, e)
            Return
        End If
        Dim result As KochbuchServerData = CType(e.Result, KochbuchServerData)
        server.RaiseDownloadedDeletedRecipes(page, result)
        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Equal when the page number matches.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        End If
        Dim other As DownloadDeletedJob = CType(obj, DownloadDeletedJob)
        Return other.page = Me.page
    End Function
End Class

Class DownloadPictureJob
    Inherits ServerJob
    Private ReadOnly bildname As String
    Private bild As Bild
    Private ReadOnly size As Size
    Private ReadOnly kochbuchBilderPfad As String
    Private ReadOnly kochbuchBilderThumbPfad As String
    ''' <summary>
    ''' The base priority is replaced: a job without a picture name looks for the next picture
    ''' needing download and gets priority 3, while a named picture gets 8.
    ''' </summary>
    Public Sub New(ByVal bild As String, ByVal size As System.Drawing.Size, ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData, ByVal kochbuchBilderPfad As String, ByVal kochbuchBilderThumbPfad As String)
        MyBase.New(server, kdata, True, 0)
        Me.size = size
        Me.kochbuchBilderPfad = kochbuchBilderPfad
        Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad
        If bild Is Nothing Then
            pPriority = 3
            Return
        End If
        Me.bildname = bild
        pPriority = 8
    End Sub
    ''' <summary>
    ''' A named job starts only if the database has the picture and its state is Failed or Needed.
    ''' An unnamed job takes the first picture from GetBilder, starts, and then calls
    ''' DownloadPicture, and it does nothing when the list is empty.
    ''' </summary>
    Public Overrides Sub StartJob()
        If bildname IsNot Nothing Then
            bild = server.db.GetBild(bildname)
            If bild IsNot Nothing AndAlso (bild.NeedDownload = BildServerState.Failed OrElse bild.NeedDownload = BildServerState.Needed) Then
                MyBase.StartJob()
            End If
        Else
            Trace.TraceInformation("Prepare download of pictures")
            Dim bilder As List(Of Bild) = server.db.GetBilder(True, False, 1)
            If bilder.Count = 0 Then
                Trace.TraceInformation("Prepare download of pictures completed")
            Else
                bild = bilder(0)
                Trace.TraceInformation("Found picture that needs download: ""{0}""", bild.Dateiname)
                MyBase.StartJob()
                server.pub.DownloadPicture()
            End If
        End If
    End Sub

    ''' <summary>
    ''' If the hash is known and the local full-size file matches it, nothing is downloaded and the
    ''' existing file is recorded as full-size.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Trace.TraceInformation("Start download of picture ""{0}""", bild.Dateiname)
        If e.Cancel Then
            Return
        End If
        If bild.Hash IsNot Nothing Then
            Dim existingFile = CombineInFolder(kochbuchBilderPfad, bild.Dateiname)
            If File.Exists(existingFile) AndAlso KochbuchManager.GetFileHash(existingFile) = bild.Hash Then
                bild.IsThumb = False
                bild.LastChanged = System.IO.File.GetLastWriteTime(existingFile).ToUniversalTime
                e.Result = True
                Return
            End If
        End If

        Dim [in] = server.ServerAPI.DownloadPicture(bild.Dateiname, size)
        If [in] Is Nothing Then
            Trace.TraceError("Downloading picture ""{0}"" failed", bild.Dateiname)
            e.Result = False
            Return
        End If
        Dim target As String
        ' The server decides whether a thumbnail or a full image arrives. The copy in the other
        ' folder is moved away, so a picture exists in at most one of the two folders.
        If [in].thumbnail Then
            target = CombineInFolder(kochbuchBilderThumbPfad, bild.Dateiname)
            DeletePicture(kochbuchBilderPfad, bild.Dateiname)
        Else
            target = CombineInFolder(kochbuchBilderPfad, bild.Dateiname)
            DeletePicture(kochbuchBilderThumbPfad, bild.Dateiname)
        End If

        Directory.CreateDirectory(Path.GetDirectoryName(target))
        Using out = New FileStream(target, FileMode.Create, FileAccess.Write)
            Using [in].imageStream
                HttpHelper.CopyStream([in].imageStream, out)
            End Using
        End Using
        ' A hash is computed only for a full image and only when none is known, so thumbnails
        ' never set it.
        If bild.Hash Is Nothing AndAlso Not [in].thumbnail Then
            bild.Hash = KochbuchManager.GetFileHash(target)
        End If
        bild.IsThumb = [in].thumbnail
        bild.LastChanged = File.GetLastWriteTime(target).ToUniversalTime
        e.Result = True
    End Sub

    ''' <summary>
    ''' Both paths are resolved in full, and the name must stay under the folder, or an IOException
    ''' is thrown. For example, "..\x.jpg" leaves the folder and fails. The trailing separator stops
    ''' a sibling like "pics2" matching "pics". An empty folder means the current directory. The
    ''' unresolved Path.Combine result is returned.
    ''' </summary>
    Private Shared Function CombineInFolder(ByVal folder As String, ByVal filename As String) As String
        Dim baseDir As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, filename))
        Dim prefix As String = If(baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()), baseDir, baseDir & Path.DirectorySeparatorChar)
        If Not fullPath.StartsWith(prefix, StringComparison.Ordinal) Then
            Throw New IOException(String.Format("Invalid picture file name: ""{0}""", filename))
        End If
        Return Path.Combine(folder, filename)
    End Function

    ''' <summary>
    ''' The file is moved, not deleted, into a "deleted" subfolder, with the current tick count
    ''' appended to its name so that repeated removals do not collide.
    ''' </summary>
    Private Sub DeletePicture(ByVal folder As String, ByVal filename As String)

        Dim source = CombineInFolder(folder, filename)
        If File.Exists(source) Then

            Dim p = Path.Combine(folder, "deleted")
            Directory.CreateDirectory(p)
            File.Move(source, CombineInFolder(p, filename) & DateTime.Now.Ticks)
            Trace.TraceInformation("Deleted picture: ""{0}""", filename)
        End If
    End Sub

    ''' <summary>
    ''' Errors and cancellation neither update the database nor raise DownloadedPicture.
    ''' </summary>
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If CheckError(e.Error) Then
            Trace.TraceError("Error downloading picture ""{0}"": ""{1}""", bild.Dateiname, e.Error.Message)
            MyBase.Completed(sender, e)
            Return
        End If
        If IsCancelled OrElse e.Cancelled Then
            Trace.TraceInformation("Downloading picture: ""{0}"" cancelled", bild.Dateiname)
            MyBase.Completed(sender, e)
            Return
        End If
        Dim success As Boolean = CBool(e.Result)
        Dim state As BildServerState
        If success Then
            Trace.TraceInformation("Picture ""{0}"" downloaded", bild.Dateiname)
            ' A download with an empty size finishes the picture as Normal. A sized download
            ' leaves it Needed. A failure marks it Failed, so StartJob will retry it.
            If size.IsEmpty Then
                state = BildServerState.Normal
            Else
                state = BildServerState.Needed
            End If
        Else
            state = BildServerState.Failed
        End If
        ' The record is read again by name and updated with the downloaded hash, time and
        ' thumbnail flag. If it no longer exists, the job's own copy is added.
        Dim gb = server.db.GetBild(bild.Dateiname)
        If gb IsNot Nothing Then
            gb.NeedDownload = state
            gb.Hash = bild.Hash
            gb.LastChanged = bild.LastChanged
            gb.IsThumb = bild.IsThumb
            server.db.UpdateBild(gb)
        Else
            bild.NeedDownload = state
            server.db.AddBild(bild)
        End If
        server.RaiseDownloadedPicture(bild.Dateiname, success)
        MyBase.Completed(sender, e)
    End Sub

    ''' <summary>
    ''' Equal when both have no picture name, or both have the same name, and the sizes match. A
    ''' named and an unnamed job are never equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        End If
        Dim other As DownloadPictureJob = CType(obj, DownloadPictureJob)
        Dim nothingbild As Boolean = bildname Is Nothing OrElse other.bildname Is Nothing
        Return ((bildname Is Nothing AndAlso other.bildname Is Nothing) OrElse (Not nothingbild AndAlso bildname = other.bildname)) AndAlso size = other.size
    End Function

End Class
