' Writes a cookbook as gzip-compressed XML (recipes under categories, plus sync settings and
' deletion lists) and its menus as a separate uncompressed XML stream. The instance Speichern
' works on the object returned by kochbuch.Clone. It first serializes both documents into memory
' buffers, either inline or on a shared BackgroundWorker. Only after both succeed does it copy the
' buffers into the target streams, truncating and rewinding them, and report to a callback. The
' shared Speichern and MenüSpeichern do the actual XML writing; with isExport set, the shared
' Speichern leaves out sync data, uids and modification stamps. Because the worker field is
' shared, a save requested while another asynchronous save is pending does nothing, and its
' callback is never called.
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.IO

Public Class SpeicherKochbuch
    Private ReadOnly kochbuchDateiStream As Stream
    Private ReadOnly menüDateiStream As Stream
    Private ReadOnly kochbuch As KochbuchData
    ''' <summary>
    ''' Shared across all instances. While it is set, every Speichern call returns at once; it is
    ''' cleared when a save finishes or is cancelled.
    ''' </summary>
    Private Shared speicherWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' With no menu stream, the menus are still serialized in memory but not written anywhere.
    ''' </summary>
    Sub New(kochbuchDateiStream As Stream, kochbuch As KochbuchData)
        Me.New(kochbuchDateiStream, Nothing, kochbuch)
    End Sub
    Sub New(kochbuchDateiStream As Stream, menüDateiStream As Stream, kochbuch As KochbuchData)
        Me.kochbuch = kochbuch
        Me.kochbuchDateiStream = kochbuchDateiStream
        Me.menüDateiStream = menüDateiStream
    End Sub

    ''' <summary>
    ''' Both documents are serialized before either target stream is touched, so a failure while
    ''' serializing leaves the target streams unchanged. In the synchronous case that exception
    ''' reaches the caller instead of the callback.
    ''' </summary>
    Public Sub Speichern(callback As Action(Of SaveKochbuchException), asyncronous As Boolean)
        If speicherWorker Is Nothing Then
            Dim NewKochbuch As KochbuchData = kochbuch.Clone
            Dim SpeicherStream As New MemoryStream
            Dim menüStream As New MemoryStream

            Dim kochbuchSerialisieren As Action = Sub()
                                                      ' Leaving the Using block flushes the gzip trailer
                                                      ' and also closes SpeicherStream; ToArray still
                                                      ' works on a closed MemoryStream, which
                                                      ' streamsSchreiben relies on.
                                                      Using gzip As New System.IO.Compression.GZipStream(SpeicherStream, IO.Compression.CompressionMode.Compress)
                                                          ' Nothing for the recipe filter writes every recipe,
                                                          ' and isExport False keeps the sync data.
                                                          SpeicherKochbuch.Speichern(Nothing, NewKochbuch, False, gzip)
                                                      End Using
                                                  End Sub

            Dim menüSerialisieren As Action = Sub()
                                                  SpeicherKochbuch.MenüSpeichern(menüStream, NewKochbuch.Menüs)
                                              End Sub

            ' Each target is written from its current position, which earlier saves leave at 0.
            ' SetLength then cuts off leftovers: a target that held 10,000 bytes and receives
            ' 8,000 is shortened to 8,000.
            Dim streamsSchreiben As Func(Of SaveKochbuchException) = Function() As SaveKochbuchException
                                                                         Dim fehler As Exception = Nothing
                                                                         If Not kochbuchDateiStream Is Nothing AndAlso kochbuchDateiStream.CanWrite Then
                                                                             Try
                                                                                 Dim buf() As Byte = SpeicherStream.ToArray
                                                                                 kochbuchDateiStream.Write(buf, 0, buf.Length)
                                                                                 kochbuchDateiStream.SetLength(kochbuchDateiStream.Position)
                                                                                 kochbuchDateiStream.Flush()
                                                                                 kochbuchDateiStream.Seek(0, IO.SeekOrigin.Begin)
                                                                             Catch ex As Exception
                                                                                 ' A stream that failed is closed, so CanWrite is
                                                                                 ' False afterwards and later saves skip it.
                                                                                 kochbuchDateiStream.Close()
                                                                                 fehler = ex
                                                                             End Try
                                                                         End If

                                                                         ' The menu target is written even if the cookbook
                                                                         ' write failed; if both fail, only the menu error is
                                                                         ' reported.
                                                                         If Not menüDateiStream Is Nothing AndAlso menüDateiStream.CanWrite Then
                                                                             Dim buf() As Byte = menüStream.ToArray
                                                                             Try
                                                                                 menüDateiStream.Write(buf, 0, buf.Length)
                                                                                 menüDateiStream.SetLength(menüDateiStream.Position)
                                                                                 menüDateiStream.Flush()
                                                                                 menüDateiStream.Seek(0, IO.SeekOrigin.Begin)
                                                                             Catch ex As Exception
                                                                                 menüDateiStream.Close()
                                                                                 fehler = ex
                                                                             End Try
                                                                         End If

                                                                         If Not fehler Is Nothing Then
                                                                             ' The wrapper gets no message of its own; the cause
                                                                             ' is kept as the inner exception.
                                                                             Return New SaveKochbuchException(Nothing, fehler)
                                                                         End If
                                                                         Return Nothing
                                                                     End Function

            If (asyncronous) Then
                ' Assigned before RunWorkerAsync, so any further Speichern call is ignored until
                ' the completion handler clears it.
                speicherWorker = New System.ComponentModel.BackgroundWorker
                speicherWorker.WorkerSupportsCancellation = True

                AddHandler speicherWorker.DoWork, Sub(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
                                                      ' The worker is passed as its own argument so this
                                                      ' lambda can read CancellationPending.
                                                      Dim worker As System.ComponentModel.BackgroundWorker = e.Argument

                                                      kochbuchSerialisieren()

                                                      ' Cancellation is only checked between the two
                                                      ' serialization steps; a cancelled run writes
                                                      ' nothing to the target streams.
                                                      If worker.CancellationPending Then
                                                          e.Cancel = True
                                                          Return
                                                      End If

                                                      menüSerialisieren()

                                                      If worker.CancellationPending Then
                                                          e.Cancel = True
                                                      End If
                                                  End Sub
                AddHandler speicherWorker.RunWorkerCompleted, Sub(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
                                                                  Try
                                                                      If e.Cancelled Then
                                                                          Return
                                                                      ElseIf Not e.Error Is Nothing Then
                                                                          If Not callback Is Nothing Then
                                                                              ' The shared writers wrap their failures in
                                                                              ' SaveKochbuchException, the type this cast expects.
                                                                              callback(DirectCast(e.Error, SaveKochbuchException))
                                                                          End If
                                                                          Return
                                                                      End If

                                                                      ' The target streams are written here in the
                                                                      ' completion handler, not in DoWork.
                                                                      Dim speicherFehler As SaveKochbuchException = streamsSchreiben()

                                                                      If Not callback Is Nothing Then
                                                                          callback(speicherFehler)
                                                                      End If
                                                                  Finally
                                                                      ' Runs on every outcome, including cancellation, so
                                                                      ' buffers are released and the next save can start.
                                                                      SpeicherStream.Close()
                                                                      menüStream.Close()
                                                                      speicherWorker = Nothing
                                                                  End Try
                                                              End Sub

                speicherWorker.RunWorkerAsync(speicherWorker)
            Else
                ' The same steps run inline on the caller's thread.
                Try
                    kochbuchSerialisieren()
                    menüSerialisieren()
                    Dim speicherFehler As SaveKochbuchException = streamsSchreiben()
                    If Not callback Is Nothing Then
                        callback(speicherFehler)
                    End If
                Finally
                    SpeicherStream.Close()
                    menüStream.Close()
                    speicherWorker = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only requests cancellation; it takes effect at the next check in DoWork or not at all if
    ''' serialization has already finished.
    ''' </summary>
    Public Sub CancelSpeicherAsync()
        If Not speicherWorker Is Nothing Then
            speicherWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Each recipe is nested under the category key returned by GetFirstCategoryKey; its other keys
    ''' go into the Kategorien attribute. Recipes without categories are collected for a separate
    ''' Rezepte element. A Nothing filter includes every recipe.
    ''' </summary>
    Friend Shared Sub Speichern(ByRef ExportRezepte As ICollection(Of Rezept), kochbuch As KochbuchData, isExport As Boolean, SpeicherStream As Stream)
        Dim ExportKategorieRezepte As New Dictionary(Of Integer, List(Of Rezept))
        Dim KeineKategorieRezepte As New List(Of Rezept)

        'Kategorieobjekte zum rezept erstellen
        For Each rezept As Rezept In kochbuch.Rezepte.Values
            If ExportRezepte Is Nothing OrElse ExportRezepte.Contains(rezept) Then
                If rezept.Kategorien.Count = 0 Then
                    KeineKategorieRezepte.Add(rezept)
                Else
                    Dim RezepteListe As List(Of Rezept) = Nothing
                    Dim erstekey As Integer = rezept.GetFirstCategoryKey()

                    If Not ExportKategorieRezepte.TryGetValue(erstekey, RezepteListe) Then
                        RezepteListe = New List(Of Rezept)
                        ExportKategorieRezepte.Add(erstekey, RezepteListe)
                    End If

                    RezepteListe.Add(rezept)

                    ' In an export, a category is written only if it has an entry in this map, so
                    ' empty lists are added for the recipe's other categories to keep them in the
                    ' output.
                    If isExport Then
                        'Bei einem Export auch leere Kategorien mit rein schreiben
                        For Each CategorieKey As Integer In rezept.Kategorien
                            If Not ExportKategorieRezepte.ContainsKey(CategorieKey) Then
                                ExportKategorieRezepte.Add(CategorieKey, New List(Of Rezept))
                            End If
                        Next
                    End If
                End If
            End If
        Next

        Try
            ' Shared with writeXMLRezept and reset per recipe to build the Kategorien attribute.
            Dim builder As New StringBuilder

            Dim XMLSettings As New XmlWriterSettings()
            XMLSettings.Encoding = Encoding.UTF8
            XMLSettings.OmitXmlDeclaration = True
            ' Characters that are invalid in XML are written as they are instead of raising an
            ' error.
            XMLSettings.CheckCharacters = False
            ' With default settings, Close below flushes the writer but leaves SpeicherStream
            ' open; the caller's Using closes the gzip stream.
            Dim Xml As XmlWriter = XmlWriter.Create(SpeicherStream, XMLSettings)
            Xml.WriteStartDocument()

            Xml.WriteStartElement("Speicherungen")
            Xml.WriteStartElement("Version")
            Xml.WriteString("5")
            Xml.WriteFullEndElement()

            Xml.WriteStartElement("Kategorien")

            ' These attributes must come before the first child element, because XmlWriter accepts
            ' attributes only directly after WriteStartElement.
            If Not isExport Then
                If kochbuch.Sync.IsSet Then
                    Xml.WriteAttributeString("Token", kochbuch.Sync.Token)

                    If Not String.IsNullOrEmpty(kochbuch.Sync.Email) Then
                        Xml.WriteAttributeString("Email", kochbuch.Sync.Email)
                    End If

                    Xml.WriteAttributeString("SyncVersion", kochbuch.Sync.Version)
                    Xml.WriteAttributeString("OnlyThumbs", kochbuch.Sync.OnlyThumbs)
                    Xml.WriteAttributeString("MaximumImagePixels", kochbuch.Sync.MaximumImagePixels)
                End If

                Xml.WriteAttributeString("LetzerRezeptKey", kochbuch.letzterKey)
            End If


            'Kategorien
            For Each kategorie As Kategorie In kochbuch.Kategorien
                Dim KategorieRezepte As List(Of Rezept) = Nothing
                Dim isKategorie = ExportKategorieRezepte.TryGetValue(kategorie.Key, KategorieRezepte)
                ' A normal save writes every category, including empty ones; an export writes only
                ' categories that appear in the map.
                If isExport AndAlso Not isKategorie Then Continue For

                Xml.WriteStartElement("Kategorie")

                Xml.WriteAttributeString("Name", kategorie.Name)
                Xml.WriteAttributeString("Beschreibung", kategorie.Beschreibung)
                Xml.WriteAttributeString("Key", kategorie.Key)
                If Not isExport Then
                    Xml.WriteAttributeString("Uid", kategorie.Uid)
                    Xml.WriteAttributeString("Modified", kategorie.Modified)
                End If

                If isKategorie Then
                    For Each rezept As Rezept In KategorieRezepte
                        writeXMLRezept(Xml, rezept, kategorie.Key, isExport, builder)
                    Next
                End If

                Xml.WriteFullEndElement()
            Next
            ' The Rezepte, GelöschteRezepte and GelöschteKategorien elements follow as siblings of
            ' Kategorien inside Speicherungen.
            Xml.WriteFullEndElement() 'Ende der Kategorieaufzählung
            If KeineKategorieRezepte.Count > 0 Then
                Xml.WriteStartElement("Rezepte")
                'Die Rezepte, welchen keiner Kategorie zugeordnet sind reinsetzen
                For Each Rezept As Rezept In KeineKategorieRezepte
                    ' Nothing arrives as 0 in the Integer parameter; these recipes have no
                    ' categories, so it is never compared.
                    writeXMLRezept(Xml, Rezept, Nothing, isExport, builder)
                Next
                Xml.WriteEndElement()
            End If

            If Not isExport Then
                ' The deletion lists hold only uids and are written only when non-empty and not
                ' exporting.
                If kochbuch.Sync.GelöschteRezepte.Count > 0 Then
                    Xml.WriteStartElement("GelöschteRezepte")
                    For Each rezept As Long In kochbuch.Sync.GelöschteRezepte
                        Xml.WriteStartElement("Rezept")
                        Xml.WriteAttributeString("Uid", rezept)
                        Xml.WriteEndElement()
                    Next
                    Xml.WriteEndElement()
                End If

                If kochbuch.Sync.GelöschteKategorien.Count > 0 Then
                    Xml.WriteStartElement("GelöschteKategorien")
                    For Each kategorie As Long In kochbuch.Sync.GelöschteKategorien
                        Xml.WriteStartElement("Kategorie")
                        Xml.WriteAttributeString("Uid", kategorie)
                        Xml.WriteEndElement()
                    Next
                    Xml.WriteEndElement()
                End If
            End If

            Xml.WriteFullEndElement()

            Xml.WriteEndDocument()
            Xml.Close()
        Catch ex As Exception
            ' Any writer or stream failure is rethrown as SaveKochbuchException with a translated
            ' message and the original as inner exception.
            Throw New SaveKochbuchException(KochbuchManager.Übersetzen.Translate("FehlerSpeichern", ex.Message), ex)
        End Try
    End Sub

    Private Shared Sub writeXMLRezept(Xml As XmlWriter, Rezept As Rezept, AktuelleKategorieKey As Integer, isExport As Boolean, builder As StringBuilder)
        Xml.WriteStartElement("Rezept")

        Xml.WriteAttributeString("Name", Rezept.Name)
        ' The first picture goes into Bild and the rest, joined with "/", into Bilder:
        ' ["a.jpg","b.jpg","c.jpg"] gives Bild "a.jpg" and Bilder "b.jpg/c.jpg". With one picture
        ' there is no Bilder attribute, and with none Bild is empty.
        If Rezept.Bilder.Count > 0 Then
            Xml.WriteAttributeString("Bild", Rezept.Bilder(0))
            If Rezept.Bilder.Count > 1 Then Xml.WriteAttributeString("Bilder", String.Join("/", Rezept.Bilder.ToArray, 1, Rezept.Bilder.Count - 1))
        Else
            Xml.WriteAttributeString("Bild", String.Empty)
        End If

        Xml.WriteAttributeString("Key", Rezept.Key)
        Xml.WriteAttributeString("Bewertung", Rezept.Bewertung)
        Xml.WriteAttributeString("Schwierigkeit", Rezept.Schwierigkeitsgrad)
        Xml.WriteAttributeString("Quelle", Rezept.Quelle)
        Xml.WriteAttributeString("Anmerkung", Rezept.Anmerkung)

        ' Takes the first run of digits in the free-text count: "4-6 Personen" gives 4, and text
        ' without digits gives 0. The original text is kept in PersonenAnzahlString.
        Dim match As String = (New Regex("[0-9]+").Match(Rezept.Personenzahl)).Value
        If match.Length = 0 Then match = "0"
        Xml.WriteAttributeString("PersonenAnzahl", CInt(match))
        Xml.WriteAttributeString("PersonenAnzahlString", Rezept.Personenzahl)

        ' The backslash is integer division, so a ZeitAuslesen result of 150 is written as 2.
        Xml.WriteAttributeString("Dauer", ModelHelper.ZeitAuslesen(Rezept.Zubereitungszeit) \ 60)
        Xml.WriteAttributeString("Kochzeit", ModelHelper.ZeitAuslesen(Rezept.Kochzeit) \ 60)
        Xml.WriteAttributeString("DauerString", Rezept.Zubereitungszeit)
        Xml.WriteAttributeString("KochzeitString", Rezept.Kochzeit)

        Dim KategorienString As String = String.Empty
        ' Lists the other category keys, joined by "|", without the one the recipe is nested
        ' under: keys 3, 7 and 9 under category 3 give "7|9". With a single category the attribute
        ' is empty.
        If Rezept.Kategorien.Count > 1 Then
            builder.Length = 0
            For Each Kategorie As Integer In Rezept.Kategorien
                If Kategorie <> AktuelleKategorieKey Then
                    builder.Append(Kategorie).Append("|")
                End If
            Next
            If builder.Length > 0 Then
                ' Removes the trailing separator left by the loop.
                builder.Remove(builder.Length - 1, 1)
            End If
            KategorienString = builder.ToString
        End If

        Xml.WriteAttributeString("Kategorien", KategorienString)

        ' Uid and Modified are kept only in full saves, so exported recipes carry no sync
        ' identity.
        If Not isExport Then
            Xml.WriteAttributeString("Uid", Rezept.Uid)
            Xml.WriteAttributeString("Modified", Rezept.Modified)
        End If

        'Rezept-Details reinschreiben
        Xml.WriteElementString("Zutaten", Rezept.Zutaten)
        Xml.WriteElementString("Zubereitung", Rezept.Zubereitung)
        Xml.WriteFullEndElement()
    End Sub

    ''' <summary>
    ''' Root Menü holds Version 3 and a Menüs list. Each menu point is written as a Kategorie text
    ''' element followed by its Rezept elements as siblings, and each Rezept also repeats the group
    ''' name in Gruppe.
    ''' </summary>
    Friend Shared Sub MenüSpeichern(SpeicherStream As Stream, menüs As List(Of Menü))
        Try
            Dim XMLSettings As New XmlWriterSettings()
            XMLSettings.Encoding = Encoding.UTF8
            XMLSettings.OmitXmlDeclaration = True
            ' CheckCharacters keeps its default here, so invalid characters in names raise an
            ' error and end up as SaveKochbuchException.
            Dim Xml As XmlWriter = XmlWriter.Create(SpeicherStream, XMLSettings)
            Xml.WriteStartDocument()

            Xml.WriteStartElement("Menü")
            Xml.WriteElementString("Version", "3")

            Xml.WriteStartElement("Menüs")

            For Each menü As Menü In menüs
                Xml.WriteStartElement("Menü")
                Xml.WriteAttributeString("Name", menü.Name)
                Xml.WriteAttributeString("Beschreibung", menü.Beschreibung)

                For Each menüPunkt As Menüpunkt In menü.Menüpunkte
                    Xml.WriteElementString("Kategorie", menüPunkt.Name)

                    For Each rezept As MenüRezept In menüPunkt.Rezepte
                        Xml.WriteStartElement("Rezept")

                        Xml.WriteAttributeString("Name", rezept.Name)
                        Xml.WriteAttributeString("Gruppe", menüPunkt.Name)
                        Xml.WriteAttributeString("Key", rezept.Key)

                        Xml.WriteFullEndElement()
                    Next
                Next
                Xml.WriteFullEndElement()
            Next
            Xml.WriteFullEndElement()

            Xml.WriteFullEndElement()

            Xml.WriteEndDocument()
            ' The stream stays open after Close; the instance save reads it afterwards with
            ' ToArray.
            Xml.Close()
        Catch ex As Exception
            Throw New SaveKochbuchException(KochbuchManager.Übersetzen.Translate("FehlerSpeichern", ex.Message), ex)
        End Try
    End Sub
End Class
