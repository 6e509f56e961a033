' Loads a cookbook from two streams, a recipe XML stream that may be gzip-compressed and a menu
' XML stream, into a new KochbuchData. Öffnen probes the recipe stream for gzip, rewinds, and
' streams the XML through RezepteÖffnen, which hands each recipe element to RezeptÖffnen. It then
' calls MenüÖffnen, which loads the menu file with XmlDocument into kochbuch.Menüs. Both streams
' are sought back to position 0 after reading, so they must be seekable. A failure in either part
' surfaces as OpenKochbuchException, which carries the partly filled cookbook.
Imports System.IO
Imports System.Xml

Public Class OeffneKochbuch

    ''' <summary>
    ''' Recipe source; when it is Nothing, unreadable or empty, no recipes are read and only the
    ''' menus are loaded.
    ''' </summary>
    Private ReadOnly KochbuchDateiStream As Stream
    ''' <summary>
    ''' Menu source; when it is Nothing, kochbuch.Menüs is cleared and stays empty.
    ''' </summary>
    Private ReadOnly MenüDateiStream As Stream

    Sub New(ByVal KochbuchDateiStream As Stream, ByVal MenüDateiStream As Stream)
        Me.KochbuchDateiStream = KochbuchDateiStream
        Me.MenüDateiStream = MenüDateiStream
    End Sub

    ''' <summary>
    ''' Gespeichert is set True only after recipe parsing finishes without error. A recipe error
    ''' leaves the method before MenüÖffnen runs, so menus are then not loaded.
    ''' </summary>
    Function Öffnen() As KochbuchData
        Dim kochbuch As New KochbuchData()

        If Not KochbuchDateiStream Is Nothing AndAlso KochbuchDateiStream.CanRead _
             AndAlso KochbuchDateiStream.Length > 0 Then

            Try
                Dim gzip As Stream
                Try
                    ' Reading one byte makes GZipStream check the gzip header, so a plain XML
                    ' stream throws here and drops into the Catch branch.
                    gzip = New Compression.GZipStream(KochbuchDateiStream, Compression.CompressionMode.Decompress)
                    gzip.ReadByte() 'Force exception
                    ' The probe already consumed bytes from the underlying stream, so it is
                    ' rewound and a fresh GZipStream is built to decompress from the header.
                    KochbuchDateiStream.Seek(0, SeekOrigin.Begin)
                    gzip = New Compression.GZipStream(KochbuchDateiStream, Compression.CompressionMode.Decompress)
                Catch
                    'fallback on uncompressed stream
                    KochbuchDateiStream.Seek(0, SeekOrigin.Begin)
                    ' Uncompressed files are parsed directly from the original stream, starting
                    ' again at position 0.
                    gzip = KochbuchDateiStream
                End Try

                RezepteÖffnen(gzip, kochbuch)
                kochbuch.Gespeichert = True
            Catch ex As Exception
                ' Any parse error, including a missing end tag or a bad number, is wrapped
                ' together with whatever was read so far.
                Throw New OpenKochbuchException(kochbuch, KochbuchManager.Übersetzen.Translate("FehlerÖffnen", ex.Message), ex)
            Finally
                ' Runs on success and failure alike, leaving the stream at its start for any later
                ' use.
                KochbuchDateiStream.Seek(0, SeekOrigin.Begin)
            End Try
        End If

        Try
            ' MenüÖffnen wraps all of its own errors in OpenMenuException, so this catch is enough
            ' to attach the recipe data to a menu failure.
            MenüÖffnen(kochbuch)
        Catch ex As OpenMenuException
            Throw New OpenKochbuchException(kochbuch, ex.Message, ex)
        End Try

        Return kochbuch
    End Function

#Region "Dateioperationen Rezepte"
    ''' <summary>
    ''' Reads node by node until the end tag Speicherungen; running out of input anywhere throws.
    ''' Version starts at 0 and gates which attributes are read, so the Version element has to come
    ''' before the sections. categoriesByName records the names of keyed categories already added,
    ''' so a repeated name goes through AddCategory instead of a direct list add.
    ''' </summary>
    Private Sub RezepteÖffnen(ByVal Stream As Stream, kochbuch As KochbuchData)

        Dim Version As Integer
        Dim reader = New XmlTextReader(Stream)
        reader.WhitespaceHandling = WhitespaceHandling.None
        ' With no resolver, external DTDs or entities referenced by the file are not fetched.
        reader.XmlResolver = Nothing
        Dim categoriesByName As New Dictionary(Of String, Integer)

        Do
            If Not reader.Read Then
                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
            End If

            If reader.NodeType = XmlNodeType.Element Then
                Dim name As String = reader.Name
                Select Case name
                    Case "Version"
                        If Not reader.Read Then
                            Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                        End If
                        ' The text node's value is converted implicitly to Integer; non-numeric
                        ' text throws and is reported by Öffnen.
                        Version = reader.Value
                    ' The inner loop ends only at an end tag named Kategorien, so a Kochbuch
                    ' element is also read on through to that tag.
                    Case "Kategorien", "Kochbuch"
                        kochbuch.letzterKey = reader.GetAttribute("LetzerRezeptKey")
                        If Version >= 5 Then
                            kochbuch.Sync.Version = reader.GetAttribute("SyncVersion")
                            kochbuch.Sync.Token = reader.GetAttribute("Token")

                            Dim bool As String = reader.GetAttribute("OnlyThumbs")
                            ' Missing or empty attributes leave the existing Sync values
                            ' unchanged.
                            If Not String.IsNullOrEmpty(bool) Then kochbuch.Sync.OnlyThumbs = CBool(bool)

                            bool = reader.GetAttribute("MaximumImagePixels")
                            If Not String.IsNullOrEmpty(bool) Then kochbuch.Sync.MaximumImagePixels = CLng(bool)

                            Dim email As String = reader.GetAttribute("Email")
                            kochbuch.Sync.Email = email
                        End If

                        Do
                            If Not reader.Read Then
                                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            End If

                            If reader.NodeType = XmlNodeType.Element And reader.Name = "Kategorie" Then

                                Dim kategorie As New Kategorie()
                                kategorie.Name = reader.GetAttribute("Name")

                                kategorie.Beschreibung = reader.GetAttribute("Beschreibung")

                                ' Files before version 4 store no category key; key 0 later sends
                                ' the category to AddNewCategory, which assigns one.
                                If Version >= 4 Then
                                    kategorie.Key = CInt(reader.GetAttribute("Key"))
                                Else
                                    kategorie.Key = 0
                                End If

                                If Version >= 5 Then
                                    kategorie.Uid = CLng(reader.GetAttribute("Uid"))
                                    Dim bool As String = reader.GetAttribute("Modified")
                                    If Not String.IsNullOrEmpty(bool) Then kategorie.Modified = CBool(bool)
                                End If

                                ' Example: two keyed categories both named "Suppen" are handled
                                ' differently; the first is added to Kategorien and to the
                                ' dictionary, the second goes through AddCategory.
                                If kategorie.Key > 0 Then
                                    If categoriesByName.ContainsKey(kategorie.Name) Then
                                        kochbuch.AddCategory(kategorie)
                                    Else
                                        kochbuch.Kategorien.Add(kategorie)
                                        categoriesByName.Add(kategorie.Name, kategorie.Key)
                                    End If
                                Else
                                    ' The assigned key is written back so that recipes nested in
                                    ' this category are linked to it.
                                    kategorie.Key = kochbuch.AddNewCategory(kategorie.Name, kategorie.Uid, kategorie.Beschreibung)
                                End If

                                'Rezepte holen
                                ' A self-closing category has no recipes and no end tag.
                                If Not reader.IsEmptyElement Then
                                    Do
                                        If Not reader.Read Then
                                            Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                                        End If

                                        If reader.NodeType = XmlNodeType.Element And reader.Name = "Rezept" Then
                                            ' Passing the category key makes the recipe list this
                                            ' category first among its categories.
                                            Dim neu As Rezept = RezeptÖffnen(Version, reader, kategorie.Key)
                                            ' A positive stored key is kept; key 0, as in files
                                            ' before version 2, gets a new key from the cookbook
                                            ' while keeping the recipe's Uid.
                                            If neu.Key > 0 Then
                                                kochbuch.AddRecipe(neu)
                                            Else
                                                kochbuch.AddNewRecipeKeepUid(neu)
                                            End If
                                        End If

                                    Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "Kategorie"
                                End If
                            End If
                        Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "Kategorien"
                    ' Recipes in this section belong to no enclosing category, so RezeptÖffnen
                    ' receives no category key.
                    Case "Rezepte"
                        Do
                            If Not reader.Read Then
                                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            End If

                            If reader.NodeType = XmlNodeType.Element And reader.Name = "Rezept" Then
                                Dim neu As Rezept = RezeptÖffnen(Version, reader)
                                If neu.Key > 0 Then
                                    kochbuch.AddRecipe(neu)
                                Else
                                    kochbuch.AddNewRecipeKeepUid(neu)
                                End If
                            End If

                        Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "Rezepte"
                    ' Only the Uid of each deleted entry is kept, for sync bookkeeping.
                    Case "GelöschteRezepte"
                        Do
                            If Not reader.Read Then
                                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            End If

                            If reader.NodeType = XmlNodeType.Element And reader.Name = "Rezept" Then
                                kochbuch.Sync.GelöschteRezepte.Add(CLng(reader.GetAttribute("Uid")))
                            End If

                        Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "GelöschteRezepte"
                    Case "GelöschteKategorien"
                        Do
                            If Not reader.Read Then
                                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            End If

                            If reader.NodeType = XmlNodeType.Element And reader.Name = "Kategorie" Then
                                kochbuch.Sync.GelöschteKategorien.Add(CLng(reader.GetAttribute("Uid")))
                            End If

                        Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "GelöschteKategorien"
                End Select
            End If

        Loop Until reader.NodeType = XmlNodeType.EndElement And reader.Name = "Speicherungen"
    End Sub

    ''' <summary>
    ''' Reads the attributes of the current Rezept element, gated by file version. It then returns
    ''' to the element and reads the Zutaten and Zubereitung child elements in that fixed order,
    ''' leaving the reader just past Zubereitung for the caller's loop.
    ''' </summary>
    Private Function RezeptÖffnen(ByVal version As Integer, ByVal xml As XmlTextReader, Optional ByVal aktuelleKategorie As Integer = 0) As Rezept
        Dim neu As New Rezept()

        If version >= 2 Then
            neu.Key = CInt(xml.GetAttribute("Key"))
        End If

        neu.Name = xml.GetAttribute("Name")

        ' Extra images in Bilder are read only when the main Bild attribute is non-blank. Segments
        ' are split on "/" with empty ones dropped, so "a.jpg//b.jpg" adds two entries.
        If xml.GetAttribute("Bild").Trim.Length > 0 Then
            neu.Bilder.Add(xml.GetAttribute("Bild"))
            ' MoveToAttribute puts the reader on the attribute node; GetAttribute still works from
            ' there, and MoveToContent at the end goes back to the element.
            If xml.MoveToAttribute("Bilder") Then
                neu.Bilder.AddRange(xml.GetAttribute("Bilder").Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries))
            End If
        End If

        If aktuelleKategorie > 0 Then neu.Kategorien.Add(aktuelleKategorie)

        If version >= 3 Then
            neu.Bewertung = CByte(xml.GetAttribute("Bewertung"))
            neu.Schwierigkeitsgrad = CByte(xml.GetAttribute("Schwierigkeit"))
            neu.Quelle = xml.GetAttribute("Quelle")
            neu.Anmerkung = xml.GetAttribute("Anmerkung")

            ' The free-text form is preferred over the older numeric attribute.
            If xml.MoveToAttribute("PersonenAnzahlString") Then
                neu.Personenzahl = xml.GetAttribute("PersonenAnzahlString")
            ElseIf xml.MoveToAttribute("PersonenAnzahl") Then
                neu.Personenzahl = xml.GetAttribute("PersonenAnzahl")
            End If
            ' A count of "0" is stored as empty, meaning no serving count.
            If neu.Personenzahl = "0" Then neu.Personenzahl = String.Empty

            If xml.MoveToAttribute("DauerString") Then
                neu.Zubereitungszeit = xml.GetAttribute("DauerString")
            ElseIf xml.MoveToAttribute("Dauer") Then
                Dim Dauer As Integer
                ' If parsing fails, Dauer stays 0, and that 0 is still formatted by ZeitToString.
                Integer.TryParse(xml.GetAttribute("Dauer"), Dauer)
                neu.Zubereitungszeit = ModelHelper.ZeitToString(Dauer)
            End If
        End If

        If version >= 4 Then
            If xml.MoveToAttribute("KochzeitString") Then
                neu.Kochzeit = xml.GetAttribute("KochzeitString")
            ElseIf xml.MoveToAttribute("Kochzeit") Then
                Dim Kochzeit As Integer
                Integer.TryParse(xml.GetAttribute("Kochzeit"), Kochzeit)
                neu.Kochzeit = ModelHelper.ZeitToString(Kochzeit)
            End If

            ' Example: "3|7" adds keys 3 and 7 after any enclosing category key; a non-numeric
            ' part makes CInt throw.
            If xml.GetAttribute("Kategorien").Length > 0 Then
                Dim strings() As String = xml.GetAttribute("Kategorien").Split("|"c)

                For Each value In strings
                    neu.Kategorien.Add(CInt(value))
                Next
            End If
        End If

        If version >= 5 Then
            neu.uUid = CLng(xml.GetAttribute("Uid"))
            Dim bool As String = xml.GetAttribute("Modified")
            If Not String.IsNullOrEmpty(bool) Then neu.Modified = CBool(bool)
        End If

        ' MoveToContent returns from an attribute to the Rezept element. Since whitespace is
        ' skipped, one Read steps to its first child, which must be Zutaten.
        xml.MoveToContent()
        If xml.Name <> "Zutaten" Then
            If Not xml.Read() Then _
            Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
        End If

        ' ReadElementString returns the text and moves past the end tag, so the next call reads
        ' the element that directly follows.
        neu.Zutaten = xml.ReadElementString()
        neu.Zubereitung = xml.ReadElementString()
        Return neu
    End Function
#End Region

#Region "Dateioperationen Menüs"
    ''' <summary>
    ''' Clears the existing menus, then loads the whole menu document. The root's first child holds
    ''' the version and its second child holds the menus. Each menu child is either a Kategorie
    ''' element, which becomes an empty menu point, or a recipe entry placed into a menu point named
    ''' by its Gruppe attribute.
    ''' </summary>
    Private Sub MenüÖffnen(kochbuch As KochbuchData)
        Dim listMenüs As List(Of Menü) = kochbuch.Menüs
        listMenüs.Clear()

        ' A Nothing stream intentionally leaves the just-cleared list empty.
        If MenüDateiStream Is Nothing Then
        ElseIf MenüDateiStream.Length > 0 Then
            Dim xDocument As XmlDocument
            Dim xNode As XmlNode

            Dim lVersion As Integer
            Dim dMenüeigenschaften As Menü

            Try
                xDocument = New XmlDocument()
                xDocument.XmlResolver = Nothing
                xDocument.Load(MenüDateiStream)
                xNode = xDocument.FirstChild
                lVersion = CInt(xNode.ChildNodes(0).InnerText)

                'Menüs
                Dim xMenüs As XmlNode = xNode.ChildNodes(1)

                ' Sized to the menu count so adding does not grow the list repeatedly.
                listMenüs.Capacity = xMenüs.ChildNodes.Count

                For i As Integer = 0 To xMenüs.ChildNodes.Count - 1
                    Dim xMenü As XmlNode = xMenüs.ChildNodes(i)
                    Dim name = xMenü.Attributes("Name").InnerText
                    Dim beschreibung As String
                    If lVersion >= 2 Then
                        ' The Beschreibung attribute exists only from version 2 on; older menus
                        ' get an empty description.
                        beschreibung = xMenüs.ChildNodes(i).Attributes("Beschreibung").InnerText
                    Else
                        beschreibung = String.Empty
                    End If
                    dMenüeigenschaften = New Menü(name, beschreibung)
                    listMenüs.Add(dMenüeigenschaften)

                    'Menüintern
                    For j As Integer = 0 To xMenü.ChildNodes.Count - 1
                        Dim xElement As XmlNode = xMenü.ChildNodes(j)
                        If xElement.Name = "Kategorie" Then
                            dMenüeigenschaften.Menüpunkte.Add(New Menüpunkt(xElement.InnerText))
                        Else
                            Dim rezeptName As String = xElement.Attributes("Name").InnerText
                            Dim rezeptKey As Integer = CInt(xElement.Attributes("Key").InnerText)
                            Dim gruppe As String = xElement.Attributes("Gruppe").InnerText
                            Dim menüRezept As New MenüRezept(rezeptName, rezeptKey)
                            Dim amenüpunkt As Menüpunkt
                            ' Recipes sharing a Gruppe are collected in one menu point. Example:
                            ' two entries with Gruppe "Dessert" reuse the point created by the
                            ' first.
                            amenüpunkt = dMenüeigenschaften.FindMenüPunktByName(gruppe)
                            If amenüpunkt Is Nothing Then
                                amenüpunkt = New Menüpunkt(gruppe)
                                dMenüeigenschaften.Menüpunkte.Add(amenüpunkt)
                            End If
                            amenüpunkt.Rezepte.Add(menüRezept)
                        End If
                        xElement = Nothing
                    Next
                    xMenü = Nothing
                Next
            Catch ex As Exception
                ' Every error here, such as a missing attribute or a non-numeric Key, is wrapped
                ' with a translated message.
                Throw New OpenMenuException(KochbuchManager.Übersetzen.Translate("FehlerÖffnen", ex.Message), ex)
            Finally
                ' The menu stream is rewound whether or not loading succeeded.
                MenüDateiStream.Seek(0, SeekOrigin.Begin)
            End Try
        End If
    End Sub
#End Region
End Class

Public Class OpenKochbuchException
    Inherits Exception

    ''' <summary>
    ''' Holds the cookbook as far as it was filled before the error, so callers can still show what
    ''' was loaded.
    ''' </summary>
    Public Property PartialData As KochbuchData

    Public Sub New(ByVal partialData As KochbuchData, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        Me.PartialData = partialData
    End Sub

End Class

Public Class OpenMenuException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

Public Class SaveKochbuchException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
