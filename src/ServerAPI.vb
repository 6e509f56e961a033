' Client for the recipe sync server's HTTP API: login and registration, fetching changed, deleted
' and old recipes, pushing the local cookbook, checking, uploading and downloading pictures, and
' logout. Every request goes through one CookieContainer, so cookies set by a login reply are sent
' with all later calls. State-changing POSTs copy the CSRF cookie into a csrf form field through
' AddCsrf. GetResponse turns a 403 into LoginRequiredException and a 304 or 404 into Nothing. JSON
' replies are parsed into dictionaries by ToDictionary, which also closes the body, while methods
' returning a Stream leave closing it to the caller.
Imports System.Collections.Specialized
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports fastJSON

Public Class ServerAPI
    Private ReadOnly sServer As String
    Private ReadOnly sServerUI As String
    Private ReadOnly cookiePrefix As String
    ''' <summary>
    ''' Holds the session; it is not ReadOnly because Logout replaces it with an empty container.
    ''' </summary>
    Private cookieContainer As New CookieContainer()

    ''' <summary>
    ''' sServer is used as a plain prefix for every endpoint path, so it must be an absolute URL
    ''' ending in a slash.
    ''' </summary>
    Public Sub New(Server As String, ServerUI As String, cookiePrefix As String)
        sServer = Server
        sServerUI = ServerUI
        Me.cookiePrefix = cookiePrefix

        ' Both settings are process-wide and apply to every HttpWebRequest in the program, not
        ' only to this instance. With Expect100Continue off, POST bodies are sent at once instead
        ' of waiting for a 100 Continue reply.
        ServicePointManager.Expect100Continue = False
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertficate
    End Sub

    Public ReadOnly Property ServerUI As String
        Get
            Return sServerUI
        End Get
    End Property

    Public ReadOnly Property Host As String
        Get
            ' Parsed from sServer on every access; a relative or malformed server string throws
            ' UriFormatException.
            Return New Uri(sServer).Host
        End Get
    End Property

    ''' <summary>
    ''' Posts the token alone, while LoginToken posts email and token to a different endpoint. Both
    ''' return the JSON reply unchanged, and any cookies the reply sets stay in cookieContainer for
    ''' later calls.
    ''' </summary>
    Public Function LoginTokenLegacy(token As String) As Dictionary(Of String, Object)
        Dim loginRequest As New NameValueCollection
        loginRequest.Add("token", token)
        Dim request As HttpWebRequest = HttpHelper.BuildPostRequest(sServer & "users/loginToken.json", cookieContainer, loginRequest)
        Dim response As WebResponse = GetResponse(request)
        Return ToDictionary(response.GetResponseStream, Encoding.UTF8)
    End Function

    Public Function LoginToken(email As String, token As String) As Dictionary(Of String, Object)
        Dim loginRequest As New NameValueCollection
        loginRequest.Add("email", email)
        loginRequest.Add("token", token)
        Dim request As HttpWebRequest = HttpHelper.BuildPostRequest(sServer & "user/login", cookieContainer, loginRequest)
        Dim response As WebResponse = GetResponse(request)
        Return ToDictionary(response.GetResponseStream, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Returns the token of a new registration. A failure with errorCode 1, 2 or 3 throws with the
    ''' matching German message, any other code throws a bare Exception, and a failure without
    ''' errorCode returns Nothing.
    ''' </summary>
    Public Function Register(email As String, agb As Boolean) As String
        Dim registerRequest As New NameValueCollection
        registerRequest.Add("email", email)
        If agb Then registerRequest.Add("agb", "1")
        Dim request As HttpWebRequest = HttpHelper.BuildPostRequest(sServer & "users/register.json", cookieContainer, registerRequest)
        Dim response As WebResponse = GetResponse(request)

        Dim result As Dictionary(Of String, Object) = ToDictionary(response.GetResponseStream, Encoding.UTF8)
        ' The value is late-bound to Boolean, and a reply without this key throws
        ' KeyNotFoundException.
        If result("registered") Then

            Return CStr(result("token"))
        ElseIf result.ContainsKey("errorCode") Then
            Select Case CInt(result("errorCode"))
                Case 1
                    Throw New Exception("Ungültige E-Mail Adresse")
                Case 2
                    Throw New Exception("E-Mail wurde bereits registriert")
                Case 3
                    Throw New Exception("AGB wurden nicht akzeptiert")
                Case Else
                    Throw New Exception()
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the raw body of syncs/changed/&lt;AbVersion&gt;, or Nothing when GetResponse maps a
    ''' 304 or 404; the caller must close the stream.
    ''' </summary>
    Public Function HoleRezeptListe(AbVersion As Long) As Stream
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "syncs/changed/" & AbVersion, cookieContainer)
        Dim response As WebResponse = GetResponse(request)
        If response Is Nothing Then Return Nothing
        Return response.GetResponseStream
    End Function

    ''' <summary>
    ''' page and count go into the path: page 2 with count 50 requests syncs/deleted/2/50.
    ''' </summary>
    Public Function DownloadDeletedRecipes(page As Integer, count As Integer) As Stream
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "syncs/deleted/" & page & "/" & count, cookieContainer)
        Dim response As WebResponse = GetResponse(request)
        ' Nothing on 304 or 404, as in HoleRezeptListe.
        If response Is Nothing Then Return Nothing
        Return response.GetResponseStream
    End Function

    ''' <summary>
    ''' Fetches one recipe at a given version: uid 12 at version 3 requests syncs/getRecipe/12/3.
    ''' Returns Nothing on 304 or 404.
    ''' </summary>
    Public Function HoleAltesRezept(uid As Long, version As Long) As Stream
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "syncs/getRecipe/" & uid & "/" & version, cookieContainer)
        Dim response As WebResponse = GetResponse(request)
        If response Is Nothing Then Return Nothing
        Return response.GetResponseStream
    End Function


    ''' <summary>
    ''' Serializes the cookbook with SpeichernServer into memory, decodes the bytes as UTF-8 and
    ''' sends the text together with kbserver.SyncVersion.
    ''' </summary>
    Public Function Push(kbserver As KochbuchServerData) As Dictionary(Of String, Object)
        Using mem As New MemoryStream()
            kbserver.SpeichernServer(mem)
            Return Push(Encoding.UTF8.GetString(mem.ToArray()), kbserver.SyncVersion)
        End Using
    End Function

    ''' <summary>
    ''' Posts the XML as contentLegacyXML together with the version and the CSRF token. If the POST
    ''' throws a WebException, it waits 200 ms and returns the reply of syncs/update/refetch.json
    ''' instead. GetResponse rethrows a WebException for network errors and for statuses other than
    ''' 304, 403 and 404, while LoginRequiredException is no WebException and propagates.
    ''' </summary>
    Private Function Push(postData As String, version As Long) As Dictionary(Of String, Object)
        Dim postRequest As New NameValueCollection From {
            {"version", version.ToString},
            {"contentLegacyXML", postData}
        }
        ' Without a CSRF cookie in the container nothing is added here.
        AddCsrf(postRequest)
        Dim request As HttpWebRequest = HttpHelper.BuildPostRequest(sServer & "user?api_version=1.0&action=push", cookieContainer, True, Nothing, postRequest)
        Dim response As WebResponse
        Try
            response = GetResponse(request)
        Catch ex As WebException
            Threading.Thread.Sleep(200)
            request = HttpHelper.BuildGetRequest(sServer & "syncs/update/refetch.json", cookieContainer)
            response = GetResponse(request)
        End Try
        Return ToDictionary(response.GetResponseStream, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Only the file-name part of picture is sent, escaped for the URL path; hash is appended
    ''' unchanged before .json.
    ''' </summary>
    Public Function PictureExists(picture As String, hash As String) As Dictionary(Of String, Object)
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "pictures/exists/" & Uri.EscapeDataString(Path.GetFileName(picture)) & "/" & hash & ".json", cookieContainer)
        Dim response As WebResponse = GetResponse(request)
        Return ToDictionary(response.GetResponseStream, Encoding.UTF8)
    End Function


    ''' <summary>
    ''' Returns True when the server already holds the picture at an adequate size or accepts the
    ''' upload. A reply whose exists flag is false ends the call with False before any upload.
    ''' </summary>
    Public Function uploadPicture(bild As String, hash As String, isThumb As Boolean, imageSize As Size) As Boolean
        Dim result = PictureExists(bild, hash)
        If Not CBool(result("exists")) Then
            Return False
        End If
        ' The upload is skipped only when the server's hash matches and its size is at least
        ' ThumbnailImageCreator.GetNumberOfPixels(imageSize); a matching hash with a smaller size
        ' uploads again.
        If CStr(result("hash")) = hash Then
            Dim size = CLng(result("size"))
            If size >= ThumbnailImageCreator.GetNumberOfPixels(imageSize) Then
                Trace.TraceInformation("The picture already exists on the server with the same hash")
                Return True
            End If
        End If
        Dim data As New NameValueCollection()
        data.Add("hash", hash)
        ' isThumb is sent only when it is True, and the csrf field is added last.
        If isThumb Then data.Add("isThumb", "true")
        AddCsrf(data)
        Dim response As WebResponse
        Try
            Dim request As HttpWebRequest = HttpHelper.uploadFile(cookieContainer, sServer & "pictures/upload.json", bild, "file", "image", data)
            response = GetResponse(request)
        Catch ex As WebException When ex.Response IsNot Nothing AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
            response = ex.Response
        End Try
        ' GetResponse answers a 404 with Nothing: the picture was not uploaded.
        If response Is Nothing Then Return False
        result = ToDictionary(response.GetResponseStream, Encoding.UTF8)
        Return CBool(result("result"))
    End Function

    ''' <summary>
    ''' An empty größe (0 by 0) asks for the original; any other size asks for a thumbnail of that
    ''' size.
    ''' </summary>
    Public Function DownloadPicture(bild As String, größe As Size) As DownloadPictureResult
        Dim thumb As Boolean
        Dim thumbName As String
        If größe.IsEmpty Then
            'full image
            thumbName = "original"
            thumb = False
        Else
            thumbName = "thumb"
            thumb = True
        End If
        ' Example: 200x150 for photo.jpg requests pictures/download/thumb/200x150/photo.jpg, and
        ' an original request still carries 0x0 in the path.
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "pictures/download/" & thumbName & "/" & größe.Width & "x" & größe.Height & "/" & Uri.EscapeDataString(bild), cookieContainer)
        Dim response As HttpWebResponse = GetResponse(request)
        If response Is Nothing Then Return Nothing
        ' A 203 reply marks the result as a thumbnail even when the original was requested, so the
        ' returned flag follows the server's answer rather than the request.
        If response.StatusCode = HttpStatusCode.NonAuthoritativeInformation Then
            thumb = True
        End If
        ' The caller owns the response stream and must close it.
        Return New DownloadPictureResult(response.GetResponseStream, thumb)
    End Function

    ''' <summary>
    ''' Reads the id field of the JSON reply; a missing key throws KeyNotFoundException.
    ''' </summary>
    Public Function GetAutoLoginId() As String
        Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "users/generateAutoLoginId.json", cookieContainer)
        Dim response As WebResponse = GetResponse(request)
        Dim result As Dictionary(Of String, Object) = ToDictionary(response.GetResponseStream, Encoding.UTF8)
        Return CStr(result("id"))
    End Function


    ''' <summary>
    ''' Any exception gives False, including HTTP error statuses, because HttpWebRequest.GetResponse
    ''' throws a WebException for them; an error reply from a reachable server therefore also yields
    ''' False.
    ''' </summary>
    Public Function PingServer() As Boolean
        Try
            Dim request As HttpWebRequest = HttpHelper.BuildGetRequest(sServer & "users/loginToken", cookieContainer)
            request.GetResponse()
            ' Abort drops the connection without reading the body.
            request.Abort()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Central status mapping for the methods above. A 403 becomes LoginRequiredException, and 304
    ''' and 404 become Nothing. Any other failure is rethrown, including one with no response at
    ''' all, such as a connection error.
    ''' </summary>
    Private Function GetResponse(request As HttpWebRequest) As HttpWebResponse
        Try
            Return CType(request.GetResponse, HttpWebResponse)
        Catch ex As WebException
            If ex.Response Is Nothing Then Throw ex
            If CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then Throw New LoginRequiredException
            If CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotModified Then Return Nothing
            If CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound Then Return Nothing 'No new changes
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Accepts a certificate that passed the platform check. Otherwise it accepts only when the
    ''' sole problem is a chain error, every status on every chain element is UntrustedRoot, and the
    ''' last chain element carries the fixed thumbprint below.
    ''' </summary>
    Private Function ValidateServerCertficate(sender As Object, cert As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = SslPolicyErrors.None Then Return True
        ' Any other error flag, alone or combined with chain errors, is logged and rejected, and
        ' so is an empty chain.
        If sslPolicyErrors <> SslPolicyErrors.RemoteCertificateChainErrors OrElse chain.ChainElements.Count = 0 Then
            Trace.TraceError("ssl error:" & sslPolicyErrors.ToString)
            Return False
        End If
        ' Elements with no status entries pass, but a single status other than UntrustedRoot
        ' rejects the whole chain.
        For Each element As X509ChainElement In chain.ChainElements
            For k As Integer = 0 To element.ChainElementStatus.Length - 1
                If element.ChainElementStatus(k).Status <> X509ChainStatusFlags.UntrustedRoot Then
                    Return False
                End If
            Next
        Next
        ' The last element is the chain's root, and its Thumbprint is compared as an exact string.
        If chain.ChainElements(chain.ChainElements.Count - 1).Certificate.Thumbprint <> "521C6E2CF461ED337A4F7222F7C998489B30F3FD" Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Tries a server logout with the CSRF token and only logs a failure. The cookie container is
    ''' replaced in every case, so later requests carry no session cookies even if the server call
    ''' failed.
    ''' </summary>
    Public Sub Logout()
        Dim dummyRequest As New NameValueCollection()
        AddCsrf(dummyRequest)
        Try
            Dim request As HttpWebRequest = HttpHelper.BuildPostRequest(sServer & "users/logout.json", cookieContainer, dummyRequest)
            ' The response is closed at once to give the connection back.
            request.GetResponse.Close()
        Catch ex As Exception
            Trace.TraceWarning("Failed to logout, just erasing cookies... :" & ex.Message)
        End Try
        cookieContainer = New CookieContainer
    End Sub

    ''' <summary>
    ''' Looks up cookiePrefix &amp; "CSRF" among the cookies for sServer, so prefix app_ reads
    ''' app_CSRF. Without that cookie the query is left unchanged.
    ''' </summary>
    Public Sub AddCsrf(query As NameValueCollection)
        Dim CSRF As Cookie = cookieContainer.GetCookies(New Uri(sServer)).Item(cookiePrefix & "CSRF")
        If CSRF IsNot Nothing Then
            query.Add("csrf", CSRF.Value)
        End If
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException unless the top level of the JSON parses to a
    ''' Dictionary(Of String, Object), i.e. a JSON object.
    ''' </summary>
    Public Shared Function ToDictionary(json As String) As Dictionary(Of String, Object)
        Return DirectCast(fastJSON.JSON.Parse(json), Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Reads the whole body as text in the given encoding before parsing it.
    ''' </summary>
    Public Shared Function ToDictionary(stream As Stream, encoding As Encoding) As Dictionary(Of String, Object)
        ' Closing the stream gives the connection back, or later requests wait for one.
        Using reader As New StreamReader(stream, encoding)
            Return ToDictionary(reader.ReadToEnd)
        End Using
    End Function

End Class
