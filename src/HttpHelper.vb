' Builds HttpWebRequest objects for GET, URL-encoded POST and multipart/form-data POST, all taking
' their cookie container, timeout, decompression and user agent from BuildRequest. POST bodies are
' written into the request stream as soon as they are built, by AddPostData, so the caller only
' has to read the response. Multipart bodies are first assembled in a MemoryStream by
' BuildMultiPartFormData, optionally through a deflate stream, and then handed to AddPostData as
' one byte array. uploadFile wraps a single file on disk into that multipart path.
Imports System.Net
Imports System.IO
Imports System.Text
Imports ValdaVio.UpdateLib

Class HttpHelper


    ''' <summary>
    ''' URL-encoded overload: creates the POST request, turns the collection into key=value pairs,
    ''' encodes them as UTF-8 and writes them at once, with no Content-Encoding header.
    ''' </summary>
    Public Shared Function BuildPostRequest(ByVal url As String, ByVal cookieContainer As CookieContainer, ByVal query As Specialized.NameValueCollection) As HttpWebRequest
        Return AddPostData(BuildPostRequest(url, cookieContainer), "application/x-www-form-urlencoded", Nothing, Encoding.UTF8.GetBytes(buildQueryString(query)))
    End Function

    ''' <summary>
    ''' Cookies set by responses land in the caller's container, so passing the same container keeps
    ''' a session. Gzip responses are decompressed, the timeout is 60 seconds, and the user agent
    ''' reads product/major.minor.build (platform), with ", Mono" added on Mono, e.g. "Name/1.2.3
    ''' (Win32NT)".
    ''' </summary>
    Private Shared Function BuildRequest(ByVal url As String, ByVal cookieContainer As CookieContainer) As HttpWebRequest
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.CookieContainer = cookieContainer
        request.AutomaticDecompression = DecompressionMethods.GZip
        request.Timeout = 60000
        request.UserAgent = My.Application.Info.ProductName & "/" & My.Application.Info.Version.ToString(3) & " (" & Environment.OSVersion.Platform.ToString() & If(Update.IsRunningOnMono(), ", Mono", "") & ")"
        Return request
    End Function

    Public Shared Function BuildPostRequest(ByVal url As String, ByVal cookieContainer As CookieContainer) As HttpWebRequest
        Dim request As HttpWebRequest = BuildRequest(url, cookieContainer)
        request.Method = "POST"
        Return request
    End Function

    ''' <summary>
    ''' A Nothing body returns the request unchanged, with no length or type set. Otherwise the
    ''' length and type are set before the body is written, because headers can no longer be changed
    ''' once the request stream has been obtained. A Nothing contentEncoding leaves out the
    ''' Content-Encoding header.
    ''' </summary>
    Public Shared Function AddPostData(ByVal request As HttpWebRequest, ByVal contentType As String, ByVal contentEncoding As String, ByVal postData() As Byte) As HttpWebRequest
        If postData Is Nothing Then
            Return request
        End If

        request.ContentLength = postData.Length
        request.ContentType = contentType
        If contentEncoding IsNot Nothing Then
            request.Headers.Set(HttpRequestHeader.ContentEncoding, contentEncoding)
        End If
        request.GetRequestStream().Write(postData, 0, postData.Length)
        request.GetRequestStream().Close()
        Return request
    End Function

    Public Shared Function BuildGetRequest(ByVal url As String, ByVal cookieContainer As CookieContainer) As HttpWebRequest
        Dim request As HttpWebRequest = BuildRequest(url, cookieContainer)
        request.Method = "GET"
        Return request
    End Function

    ''' <summary>
    ''' Keys and values are escaped with Uri.EscapeDataString and joined with "&amp;", e.g. {a: "x
    ''' y", b: "1"} gives "a=x%20y&amp;b=1". An empty collection gives "". A key holding several
    ''' values yields them comma-joined in one escaped value.
    ''' </summary>
    Private Shared Function buildQueryString(ByVal nvp As Specialized.NameValueCollection) As String
        Dim sb As New Text.StringBuilder()
        For Each key As String In nvp.AllKeys
            If sb.Length > 0 Then
                sb.Append("&")
            End If
            sb.Append(Uri.EscapeDataString(key)).Append("=").Append(Uri.EscapeDataString(nvp(key)))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The whole multipart body, file bytes included, is copied into memory and sent inside
    ''' BuildPostRequest, so the file can be closed when the Using block ends. Only one file part is
    ''' sent, without compression.
    ''' </summary>
    Public Shared Function uploadFile(container As CookieContainer, uri As String, filePath As String, fileParameterName As String, contentType As String, otherParameters As Specialized.NameValueCollection) As HttpWebRequest
        Using fileStream As New System.IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim fileParameters = New Dictionary(Of String, MimeFile)()
            fileParameters(fileParameterName) = New MimeFile(System.IO.Path.GetFileName(filePath), fileStream, contentType)

            Return BuildPostRequest(uri, container, False, fileParameters, otherParameters)
        End Using
    End Function

    ''' <summary>
    ''' One file part of a multipart body: the filename for its header, a stream that is read from
    ''' its current position to the end, and its Content-Type.
    ''' </summary>
    Public Class MimeFile
        Public Name As String
        Public Stream As Stream
        Public ContentType As String
        Public Sub New(ByVal name As String, ByVal stream As Stream, ByVal contentType As String)
            Me.Name = name
            Me.Stream = stream
            Me.ContentType = contentType
        End Sub
    End Class

    ''' <summary>
    ''' The boundary is "---------------------------" plus the current tick count in hex. The body
    ''' is built in memory first so that ContentLength is known, which write buffering off requires.
    ''' With compress set, the deflate stream must be disposed before ToArray so that its last block
    ''' reaches postStream, and the body is marked "deflate".
    ''' </summary>
    Public Shared Function BuildPostRequest(ByVal uri As String, ByVal container As CookieContainer, ByVal compress As Boolean, ByVal files As Dictionary(Of String, MimeFile), ByVal otherParameters As Specialized.NameValueCollection) As HttpWebRequest
        Dim req As HttpWebRequest = BuildPostRequest(uri, container)

        Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x")
        Dim contentType = "multipart/form-data; boundary=" + boundary + ";charset=utf-8"
        req.AllowWriteStreamBuffering = False
        Dim postStream As New MemoryStream(4096)
        Dim postDataEncoding As String
        If compress Then
            Using compressPostStream As New ICSharpCode.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream(postStream)
                BuildMultiPartFormData(compressPostStream, boundary, files, otherParameters)
            End Using
            postDataEncoding = "deflate"
        Else
            BuildMultiPartFormData(postStream, boundary, files, otherParameters)
            postDataEncoding = Nothing
        End If
        AddPostData(req, contentType, postDataEncoding, postStream.ToArray())
        Return req
    End Function

    ''' <summary>
    ''' Backslashes are doubled first, so the backslashes added for quotes and line breaks are not
    ''' doubled again. For example, a"b becomes a\"b.
    ''' </summary>
    Private Shared Function EscapeQuotes(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr & "", "\" & vbCr & "").Replace(vbLf & "", "\" & vbLf & "")
    End Function

    ''' <summary>
    ''' Parts are written with plain parameters first and then files. Each part is preceded by
    ''' CRLF--boundary CRLF, and the body ends with CRLF--boundary--. Boundaries are ASCII and part
    ''' headers UTF-8. Parameter names and file names are escaped, but parameter values are written
    ''' as they are.
    ''' </summary>
    Private Shared Sub BuildMultiPartFormData(ByVal out As Stream, ByVal boundary As String, ByVal files As Dictionary(Of String, MimeFile), ByVal otherParameters As Specialized.NameValueCollection)
        Dim boundaryBuf() As Byte = Encoding.ASCII.GetBytes(vbCrLf & "--" + boundary + vbCrLf)
        Dim endBoundaryBuf() As Byte = Encoding.ASCII.GetBytes(vbCrLf & "--" + boundary + "--")
        If (otherParameters IsNot Nothing) Then
            Dim otherFormsTemplate As String = "Content-Disposition: form-data; name=""{0}""" & vbCrLf & vbCrLf & "{1}"
            For Each key As String In otherParameters
                out.Write(boundaryBuf, 0, boundaryBuf.Length)
                Dim newFormInfo As String = String.Format(otherFormsTemplate, EscapeQuotes(key), otherParameters(key))
                Dim formBuf() As Byte = Encoding.UTF8.GetBytes(newFormInfo)
                out.Write(formBuf, 0, formBuf.Length)
            Next
        End If
        If files IsNot Nothing Then
            Dim fileTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & vbCrLf & "Content-Type: {2}" & vbCrLf & vbCrLf
            For Each file As KeyValuePair(Of String, MimeFile) In files
                out.Write(boundaryBuf, 0, boundaryBuf.Length)
                Dim newFormHeaderInfo As String = String.Format(fileTemplate, EscapeQuotes(file.Key), EscapeQuotes(file.Value.Name), file.Value.ContentType)
                Dim ff() As Byte = Encoding.UTF8.GetBytes(newFormHeaderInfo)
                out.Write(ff, 0, ff.Length)
                CopyStream(file.Value.Stream, out)
            Next
        End If

        out.Write(endBoundaryBuf, 0, endBoundaryBuf.Length)
    End Sub

    ''' <summary>
    ''' Copies until Read returns 0. Neither stream is rewound or closed. The buffer is declared
    ''' with upper bound 32768, so it holds 32769 bytes.
    ''' </summary>
    Public Shared Sub CopyStream(ByVal input As Stream, ByVal output As Stream)
        Dim buffer(32768) As Byte
        Dim bytesRead As Integer = input.Read(buffer, 0, buffer.Length)
        While bytesRead > 0
            output.Write(buffer, 0, bytesRead)
            bytesRead = input.Read(buffer, 0, buffer.Length)
        End While
    End Sub


End Class
