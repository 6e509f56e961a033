' Stand-in for the recipe sync server: answers what the library's ServerAPI asks, on
' HttpListener bound to 127.0.0.1, keeping accounts, recipes, categories and pictures in memory.
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public Class Server
    Implements IDisposable

    Private Class Konto
        Public Email, Token As String
        Public Version As Long
        Public ReadOnly Kategorien As New Dictionary(Of Long, Eintrag)
        Public ReadOnly Rezepte As New Dictionary(Of Long, Eintrag)
        Public ReadOnly Bilder As New Dictionary(Of String, Bild)
        Public Reihenfolge As New List(Of Long)
        Public LetztesPushErgebnis As String = "{}"
    End Class

    ''' <summary>A category or recipe with every state it had, each under the version it got then.</summary>
    Private Class Eintrag
        Public ReadOnly Stände As New List(Of KeyValuePair(Of Long, XElement))
        Public GeändertIn As Long
        Public Gelöscht As Boolean

        Public ReadOnly Property Aktuell As XElement
            Get
                Return Stände.Last().Value
            End Get
        End Property
    End Class

    Private Class Bild
        Public Daten As Byte()
        Public Hash As String
        Public IstVorschau As Boolean
        Public Pixel As Long
        Public GeändertIn As Long
    End Class

    Private Class Sitzung
        Public Konto As Konto
        Public Csrf As String
    End Class

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly konten As New List(Of Konto)
    Private ReadOnly sitzungen As New Dictionary(Of String, Sitzung)
    Private nächsteUid As Long = 1000
    Private thread As Thread

    ''' <summary>The pixel limit reported at login.</summary>
    Public Property MaxImagePixels As Long = 1000000
    ''' <summary>The ids handed out by users/generateAutoLoginId.json.</summary>
    Public ReadOnly AutoLoginIds As New List(Of String)
    Public ReadOnly Adresse As String

    Public Sub New(port As Integer)
        Adresse = "http://127.0.0.1:" & port & "/"
        listener.Prefixes.Add(Adresse)
    End Sub

    Public Sub Start()
        listener.Start()
        thread = New Thread(AddressOf Bedienen) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Bedienen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                SyncLock konten
                    Beantworten(context)
                End SyncLock
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Try
                    Senden(context, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message))
                Catch
                End Try
            End Try
        End While
    End Sub

    Private Sub Beantworten(context As HttpListenerContext)
        Dim request = context.Request
        Dim teile = request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(t) Uri.UnescapeDataString(t)).ToArray()
        Dim pfad = String.Join("/", teile)
        Dim body = Lesen(request)
        Dim felder = Formular(request, body)

        ' without a session
        Select Case pfad
            Case "users/register.json"
                Dim email = felder("email")
                Dim fehler = If(email Is Nothing OrElse Not email.Contains("@"), 1, If(konten.Any(Function(x) x.Email = email), 2, If(felder("agb") Is Nothing, 3, 0)))
                If fehler > 0 Then
                    Json(context, New Dictionary(Of String, Object) From {{"registered", False}, {"errorCode", fehler}})
                Else
                    Dim konto As New Konto With {.Email = email, .Token = Guid.NewGuid().ToString("N")}
                    konten.Add(konto)
                    Json(context, New Dictionary(Of String, Object) From {{"registered", True}, {"token", konto.Token}})
                End If
                Return
            Case "users/loginToken.json"
                Dim konto = konten.FirstOrDefault(Function(x) x.Token = felder("token"))
                Json(context, If(konto Is Nothing, New Dictionary(Of String, Object) From {{"error", "invalid_token"}}, New Dictionary(Of String, Object) From {{"email", konto.Email}}))
                Return
            Case "user/login"
                Dim konto = konten.FirstOrDefault(Function(x) x.Token = felder("token") AndAlso x.Email = felder("email"))
                If konto Is Nothing Then
                    Json(context, New Dictionary(Of String, Object) From {{"loggedIn", False}})
                Else
                    Dim id = Guid.NewGuid().ToString("N"), csrf = Guid.NewGuid().ToString("N")
                    sitzungen(id) = New Sitzung With {.Konto = konto, .Csrf = csrf}
                    context.Response.Headers.Add("Set-Cookie", "kb_session=" & id & "; Path=/")
                    context.Response.Headers.Add("Set-Cookie", "kb_CSRF=" & csrf & "; Path=/")
                    Json(context, New Dictionary(Of String, Object) From {{"loggedIn", True}, {"email", konto.Email}, {"maxImagePixels", MaxImagePixels}})
                End If
                Return
            Case "users/loginToken"
                Json(context, New Dictionary(Of String, Object))
                Return
        End Select

        ' everything else needs a session; what changes data also needs its csrf value
        Dim sitzung As Sitzung = Nothing
        Dim cookie = request.Cookies("kb_session")
        If cookie Is Nothing OrElse Not sitzungen.TryGetValue(cookie.Value, sitzung) OrElse
           ((pfad = "user" OrElse pfad = "pictures/upload.json" OrElse pfad = "users/logout.json") AndAlso felder("csrf") <> sitzung.Csrf) Then
            Senden(context, 403, "text/plain", Encoding.UTF8.GetBytes("login required"))
            Return
        End If
        Dim k = sitzung.Konto

        If pfad = "users/logout.json" Then
            sitzungen.Remove(cookie.Value)
            Json(context, New Dictionary(Of String, Object))
        ElseIf pfad = "user" AndAlso request.QueryString("action") = "push" Then
            Push(context, k, felder)
        ElseIf pfad = "syncs/update/refetch.json" Then
            Senden(context, 200, "application/json", Encoding.UTF8.GetBytes(k.LetztesPushErgebnis))
        ElseIf teile.Length = 3 AndAlso teile(0) = "syncs" AndAlso teile(1) = "changed" Then
            Dim ab = CLng(teile(2))
            If k.Version <= ab Then
                Senden(context, 304, Nothing, Nothing)
            Else
                Xml(context, Änderungen(k, ab))
            End If
        ElseIf teile.Length = 4 AndAlso teile(0) = "syncs" AndAlso teile(1) = "getRecipe" Then
            Dim version = CLng(teile(3))
            Dim eintrag As Eintrag = Nothing
            Dim stand As XElement = Nothing
            If k.Rezepte.TryGetValue(CLng(teile(2)), eintrag) Then
                stand = eintrag.Stände.Where(Function(s) s.Key <= version).Select(Function(s) s.Value).LastOrDefault()
            End If
            Xml(context, Kochbuch(k.Version, New List(Of Long), {}, If(stand Is Nothing, {}, {stand}), {}))
        ElseIf teile.Length = 4 AndAlso teile(0) = "syncs" AndAlso teile(1) = "deleted" Then
            Dim anzahl = CInt(teile(3))
            Dim gelöscht = k.Rezepte.Values.Where(Function(e) e.Gelöscht).OrderByDescending(Function(e) e.GeändertIn)
            Dim seite = gelöscht.Where(Function(e) e.Stände.Count > 0).Skip(Math.Max(0, CInt(teile(2)) - 1) * anzahl).Take(anzahl).Select(Function(e) e.Aktuell)
            Xml(context, Kochbuch(k.Version, New List(Of Long), {}, seite, {}))
        ElseIf teile.Length = 4 AndAlso teile(0) = "pictures" AndAlso teile(1) = "exists" Then
            Dim name = teile(2)
            Dim bild As Bild = Nothing
            k.Bilder.TryGetValue(name, bild)
            Dim benutzt = k.Rezepte.Values.Any(Function(e) Not e.Gelöscht AndAlso e.Aktuell.Attribute("bilder").Value.Split("/"c).Contains(name))
            Json(context, New Dictionary(Of String, Object) From {{"exists", benutzt}, {"hash", If(bild Is Nothing, "", bild.Hash)}, {"size", If(bild Is Nothing, 0L, bild.Pixel)}})
        ElseIf pfad = "pictures/upload.json" Then
            Dim datei = felder.Dateien("file")
            Dim pixel As Long
            Using b = Image.FromStream(New MemoryStream(datei))
                pixel = CLng(b.Width) * b.Height
            End Using
            ' an upload is a change: the version moves on
            k.Version += 1
            k.Bilder(felder("file")) = New Bild With {.Daten = datei, .Hash = felder("hash"), .IstVorschau = felder("isThumb") = "true", .Pixel = pixel, .GeändertIn = k.Version}
            Json(context, New Dictionary(Of String, Object) From {{"result", True}})
        ElseIf teile.Length = 5 AndAlso teile(0) = "pictures" AndAlso teile(1) = "download" Then
            Dim bild As Bild = Nothing
            If Not k.Bilder.TryGetValue(teile(4), bild) Then
                Senden(context, 404, "text/plain", Encoding.UTF8.GetBytes("unknown picture"))
            ElseIf teile(2) = "thumb" Then
                Dim größe = teile(3).Split("x"c).Select(Function(z) CInt(z)).ToArray()
                Senden(context, 200, "image/jpeg", Verkleinert(bild.Daten, größe(0), größe(1)))
            Else
                ' 203 tells that only a thumbnail is held for the original
                Senden(context, If(bild.IstVorschau, 203, 200), "image/jpeg", bild.Daten)
            End If
        ElseIf pfad = "users/generateAutoLoginId.json" Then
            Dim id = Guid.NewGuid().ToString("N")
            AutoLoginIds.Add(id)
            Json(context, New Dictionary(Of String, Object) From {{"id", id}})
        Else
            Senden(context, 404, "text/plain", Encoding.UTF8.GetBytes("not found"))
        End If
    End Sub

    ''' <summary>
    ''' Takes the change set that SpeichernServer writes: new categories and recipes (key="…") get
    ''' uids, "k&lt;key&gt;" references are resolved to them, and the account's version moves on.
    ''' </summary>
    Private Sub Push(context As HttpListenerContext, k As Konto, felder As Felder)
        If CLng(felder("version")) <> k.Version Then
            Json(context, New Dictionary(Of String, Object) From {{"error", "newer_version_available"}})
            Return
        End If
        Dim neu = XElement.Parse(felder("contentLegacyXML").TrimStart(ChrW(&HFEFF)))
        Dim version = k.Version + 1
        Dim neueKategorien As New Dictionary(Of String, Object)
        Dim neueRezepte As New Dictionary(Of String, Object)
        Dim auflösen As Func(Of String, String) =
            Function(liste) String.Concat(liste.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(e) If(e.StartsWith("k"), neueKategorien(e.Substring(1)).ToString(), e) & "|"))

        Übernehmen(neu.Element("kategorien").Elements("kategorie"), k.Kategorien, neueKategorien, version, auflösen)
        Dim reihenfolge = neu.Element("kategorien").Attribute("reihenfolge").Value
        If reihenfolge.Length > 0 Then k.Reihenfolge = auflösen(reihenfolge).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(u) CLng(u)).ToList()
        Übernehmen(neu.Element("rezepte").Elements("rezept"), k.Rezepte, neueRezepte, version, auflösen)

        k.Version = version
        k.LetztesPushErgebnis = New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"newRecipeIDs", neueRezepte}, {"newCategoryIDs", neueKategorien}, {"version", version}})
        Senden(context, 200, "application/json", Encoding.UTF8.GetBytes(k.LetztesPushErgebnis))
    End Sub

    Private Sub Übernehmen(elemente As IEnumerable(Of XElement), einträge As Dictionary(Of Long, Eintrag), neueUids As Dictionary(Of String, Object), version As Long, auflösen As Func(Of String, String))
        For Each element In elemente
            Dim uid As Long
            If element.Attribute("key") IsNot Nothing Then
                uid = nächsteUid
                nächsteUid += 1
                neueUids(element.Attribute("key").Value) = uid
                element.Attribute("key").Remove()
                element.SetAttributeValue("uid", uid)
            Else
                uid = CLng(element.Attribute("uid").Value)
            End If
            Dim eintrag As Eintrag = Nothing
            If Not einträge.TryGetValue(uid, eintrag) Then
                eintrag = New Eintrag()
                einträge(uid) = eintrag
            End If
            eintrag.GeändertIn = version
            If element.Attribute("deleted") IsNot Nothing Then
                eintrag.Gelöscht = True
            Else
                eintrag.Gelöscht = False
                If element.Attribute("kategorien") IsNot Nothing Then element.SetAttributeValue("kategorien", auflösen(element.Attribute("kategorien").Value))
                eintrag.Stände.Add(New KeyValuePair(Of Long, XElement)(version, element))
            End If
        Next
    End Sub

    ''' <summary>What changed after version ab, in the XML that RezepteServerÖffnen reads.</summary>
    Private Function Änderungen(k As Konto, ab As Long) As XElement
        Dim geändert = Function(einträge As Dictionary(Of Long, Eintrag), name As String) _
            einträge.Where(Function(e) e.Value.GeändertIn > ab).Select(Function(e) If(e.Value.Gelöscht, New XElement(name, New XAttribute("uid", e.Key), New XAttribute("deleted", "1")), e.Value.Aktuell))
        Dim bilder = k.Bilder.Where(Function(b) b.Value.GeändertIn > ab).Select(Function(b) New XElement("bild", New XAttribute("name", b.Key), New XAttribute("hash", b.Value.Hash)))
        Return Kochbuch(k.Version, k.Reihenfolge, geändert(k.Kategorien, "kategorie"), geändert(k.Rezepte, "rezept"), bilder)
    End Function

    Private Shared Function Kochbuch(version As Long, reihenfolge As List(Of Long), kategorien As IEnumerable(Of XElement), rezepte As IEnumerable(Of XElement), bilder As IEnumerable(Of XElement)) As XElement
        Return New XElement("kochbuch", New XAttribute("version", version),
                            New XElement("kategorien", New XAttribute("reihenfolge", String.Concat(reihenfolge.Select(Function(u) u & "|"))), kategorien),
                            New XElement("rezepte", rezepte),
                            New XElement("bilder", bilder))
    End Function

    Private Shared Function Verkleinert(daten As Byte(), breite As Integer, höhe As Integer) As Byte()
        Using original = Image.FromStream(New MemoryStream(daten))
            Dim faktor = Math.Min(1.0, Math.Min(breite / original.Width, höhe / original.Height))
            Using klein As New Bitmap(original, Math.Max(1, CInt(original.Width * faktor)), Math.Max(1, CInt(original.Height * faktor)))
                Dim ms As New MemoryStream()
                klein.Save(ms, Imaging.ImageFormat.Jpeg)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>The body, inflated when the request says it is deflate-compressed.</summary>
    Private Shared Function Lesen(request As HttpListenerRequest) As Byte()
        Dim roh As New MemoryStream()
        request.InputStream.CopyTo(roh)
        Dim body = roh.ToArray()
        If request.Headers("Content-Encoding") = "deflate" Then
            ' zlib: two header bytes before the deflate data
            Using inflate As New DeflateStream(New MemoryStream(body, 2, body.Length - 2), CompressionMode.Decompress)
                Dim entpackt As New MemoryStream()
                inflate.CopyTo(entpackt)
                body = entpackt.ToArray()
            End Using
        End If
        Return body
    End Function

    ''' <summary>
    ''' The fields of a urlencoded or multipart form. A file field gives its file name, and its
    ''' content goes into Dateien.
    ''' </summary>
    Private Shared Function Formular(request As HttpListenerRequest, body As Byte()) As Felder
        Dim felder As New Felder()
        If request.ContentType Is Nothing Then Return felder
        If Not request.ContentType.StartsWith("multipart/form-data") Then
            For Each paar In Encoding.UTF8.GetString(body).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim teile = paar.Split({"="c}, 2)
                felder(Uri.UnescapeDataString(teile(0))) = Uri.UnescapeDataString(If(teile.Length > 1, teile(1), ""))
            Next
            Return felder
        End If
        Dim boundary = request.ContentType.Split(";"c).Select(Function(t) t.Trim()).First(Function(t) t.StartsWith("boundary=")).Substring(9)
        Dim trenner = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary)
        Dim pos = Suchen(body, trenner, 0)
        While pos > -1
            Dim start = pos + trenner.Length
            If start + 2 > body.Length OrElse body(start) = AscW("-"c) Then Exit While
            start += 2
            Dim kopfEnde = Suchen(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            Dim kopf = Encoding.UTF8.GetString(body, start, kopfEnde - start)
            Dim ende = Suchen(body, trenner, kopfEnde + 4)
            Dim name = RegularExpressions.Regex.Match(kopf, "name=""([^""]*)""").Groups(1).Value
            Dim dateiname = RegularExpressions.Regex.Match(kopf, "filename=""([^""]*)""")
            If dateiname.Success Then
                felder(name) = dateiname.Groups(1).Value
                felder.Dateien(name) = body.Skip(kopfEnde + 4).Take(ende - kopfEnde - 4).ToArray()
            Else
                felder(name) = Encoding.UTF8.GetString(body, kopfEnde + 4, ende - kopfEnde - 4)
            End If
            pos = ende
        End While
        Return felder
    End Function

    Private Shared Function Suchen(daten As Byte(), muster As Byte(), ab As Integer) As Integer
        For i = ab To daten.Length - muster.Length
            Dim j = 0
            While j < muster.Length AndAlso daten(i + j) = muster(j)
                j += 1
            End While
            If j = muster.Length Then Return i
        Next
        Return -1
    End Function

    Private Shared Sub Json(context As HttpListenerContext, werte As Dictionary(Of String, Object))
        Senden(context, 200, "application/json", Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(werte)))
    End Sub

    Private Shared Sub Xml(context As HttpListenerContext, dokument As XElement)
        Senden(context, 200, "text/xml", Encoding.UTF8.GetBytes(dokument.ToString(SaveOptions.DisableFormatting)))
    End Sub

    Private Shared Sub Senden(context As HttpListenerContext, status As Integer, contentType As String, daten As Byte())
        context.Response.StatusCode = status
        If contentType IsNot Nothing Then context.Response.ContentType = contentType
        If daten IsNot Nothing Then
            context.Response.ContentLength64 = daten.Length
            context.Response.OutputStream.Write(daten, 0, daten.Length)
        End If
        context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

''' <summary>Form fields; a field that the form lacks reads as Nothing.</summary>
Public Class Felder
    Inherits Dictionary(Of String, String)

    ''' <summary>The content of the file fields.</summary>
    Public ReadOnly Dateien As New Dictionary(Of String, Byte())

    Default Public Shadows Property Item(name As String) As String
        Get
            Dim wert As String = Nothing
            TryGetValue(name, wert)
            Return wert
        End Get
        Set(value As String)
            MyBase.Item(name) = value
        End Set
    End Property
End Class
