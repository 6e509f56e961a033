' Holds one cookbook as exchanged with the sync server and converts it between objects and the
' server's XML. RezepteServerÖffnen walks a <kochbuch> document one section at a time (kategorien,
' rezepte, bilder) and fills fresh lists. Entries marked deleted="1" go into the uid-only deletion
' lists. SpeichernServer writes the same shape back, passing each recipe to writeXMLRezeptServer,
' so that ServerAPI.Push can send it. Lists inside attributes are packed as delimited strings, '|'
' for category keys and '/' for picture names, and reader and writer must agree on these
' separators and on the zutaten-then-zubereitung child order.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class KochbuchServerData
    ''' <summary>
    ''' Live recipes read from or written to the server; deleted recipes are kept only by uid in
    ''' GelöschteRezepte.
    ''' </summary>
    Public Rezepte As List(Of RezeptUid)
    Public Kategorien As List(Of Kategorie)


    ''' <summary>
    ''' Uids of categories and recipes that the XML marks with deleted="1"; SpeichernServer writes
    ''' them back as bare elements carrying only uid and deleted.
    ''' </summary>
    Public GelöschteKategorien As List(Of Long)
    Public GelöschteRezepte As List(Of Long)

    ''' <summary>
    ''' Filled only by RezepteServerÖffnen; SpeichernServer always writes an empty bilder section.
    ''' </summary>
    Public Bilder As List(Of Bild)

    ''' <summary>
    ''' Category keys in display order, parsed from and written to the reihenfolge attribute of
    ''' &lt;kategorien&gt;.
    ''' </summary>
    Public KategorienReihenfolge As List(Of Long)
    ''' <summary>
    ''' Taken from the version attribute of &lt;kochbuch&gt;, written back there, and sent by
    ''' ServerAPI.Push as its version form field.
    ''' </summary>
    Public SyncVersion As Long

    ''' <summary>
    ''' Parses the server XML from Stream and replaces every list field. The outer Do loop reads one
    ''' node per pass and dispatches on the element name, and each section handler runs its own
    ''' inner loop up to the section's end. When an inner loop stops on a node that belongs to the
    ''' next section, it sets bReadFirst, so the outer loop handles that node without reading past
    ''' it. A premature end of input throws.
    ''' </summary>
    Public Sub RezepteServerÖffnen(Stream As Stream)
        ' Each call starts from empty lists, so nothing from a previous parse survives.
        Rezepte = New List(Of RezeptUid)
        Kategorien = New Kategorien
        GelöschteKategorien = New List(Of Long)
        GelöschteRezepte = New List(Of Long)
        Bilder = New List(Of Bild)
        KategorienReihenfolge = New List(Of Long)

        Dim XMLReader As XmlTextReader = New XmlTextReader(Stream)
        ' With whitespace dropped, each Read lands on an element, an end element or text, which
        ' the name checks below depend on.
        XMLReader.WhitespaceHandling = WhitespaceHandling.None
        Dim neueKategorie As Kategorie
        Dim neuesRezept As RezeptUid
        'Schleife über alle Kategorien und Rezepte:
        Dim bReadFirst As Boolean = False
        Do

            ' bReadFirst True means an inner loop already reached the current node and it still
            ' needs handling, so this pass skips the Read and clears the flag.
            If Not bReadFirst Then
                If XMLReader.Read = False Then Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
            Else
                bReadFirst = False
            End If

            If XMLReader.NodeType = XmlNodeType.Element Then
                Select Case XMLReader.Name
                    Case "kochbuch"
                        ' CLng throws on a non-numeric version.
                        SyncVersion = CLng(XMLReader.GetAttribute("version"))
                    Case "kategorien"
                        ' Example: reihenfolge="3|7|" yields 3 and 7; RemoveEmptyEntries drops the
                        ' empty piece after the trailing separator.
                        For Each element In XMLReader.GetAttribute("reihenfolge").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            KategorienReihenfolge.Add(CLng(element))
                        Next
                        ' Do Until tests before each pass, so on entry the reader is still on
                        ' <kategorien> and the first Read moves into its children.
                        Do Until XMLReader.NodeType = XmlNodeType.EndElement And XMLReader.Name = "kategorien"
                            If Not XMLReader.Read Then Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            ' A self-closing <kategorien .../> produces no end element, so reading
                            ' on can land directly on <rezepte>, and that node is handed back to
                            ' the outer loop. Other non-kategorie nodes are skipped, and the
                            ' closing tag ends the loop through its condition.
                            If Not (XMLReader.NodeType = XmlNodeType.Element And XMLReader.Name = "kategorie") Then
                                If XMLReader.Name = "rezepte" Then
                                    bReadFirst = True
                                    Exit Do
                                Else
                                    Continue Do
                                End If
                            End If

                            ' Deleted categories keep only their uid; their other attributes are
                            ' ignored.
                            If XMLReader.GetAttribute("deleted") = "1" Then
                                GelöschteKategorien.Add(CLng(XMLReader.GetAttribute("uid")))
                            Else
                                neueKategorie = New Kategorie
                                neueKategorie.Name = XMLReader.GetAttribute("name")
                                neueKategorie.Beschreibung = XMLReader.GetAttribute("beschreibung")
                                neueKategorie.Uid = CLng(XMLReader.GetAttribute("uid"))
                                Kategorien.Add(neueKategorie)
                            End If
                        Loop
                    Case "rezepte"
                        ' Same pattern as the category loop: the reader starts on <rezepte> and
                        ' each pass reads one node.
                        Do Until (XMLReader.NodeType = XmlNodeType.EndElement And XMLReader.Name = "rezepte")

                            If XMLReader.Read = False Then Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            If Not (XMLReader.NodeType = XmlNodeType.Element And XMLReader.Name = "rezept") Then
                                ' An empty <rezepte/> has no end element, so the next node may
                                ' already be <bilder> or the closing </kochbuch>; both are handed
                                ' back to the outer loop through bReadFirst.
                                If XMLReader.Name = "bilder" OrElse XMLReader.Name = "kochbuch" Then
                                    bReadFirst = True
                                    Exit Do
                                Else
                                    Continue Do
                                End If
                            End If

                            If XMLReader.GetAttribute("deleted") = "1" Then
                                GelöschteRezepte.Add(CLng(XMLReader.GetAttribute("uid")))
                            Else
                                neuesRezept = New RezeptUid()
                                neuesRezept.Name = XMLReader.GetAttribute("name")
                                ' GetAttribute returns Nothing for a missing attribute, so Split
                                ' needs bilder to be present. Example: "a.jpg/b.jpg/" adds a.jpg
                                ' and b.jpg, and the trailing empty piece is dropped.
                                neuesRezept.Bilder.AddRange(XMLReader.GetAttribute("bilder").Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries))
                                neuesRezept.uUid = CLng(XMLReader.GetAttribute("uid"))
                                ' CByte accepts 0 to 255 and throws an OverflowException outside
                                ' that range.
                                neuesRezept.Bewertung = CByte(XMLReader.GetAttribute("bewertung"))
                                neuesRezept.Schwierigkeitsgrad = CByte(XMLReader.GetAttribute("schwierigkeitsgrad"))
                                neuesRezept.Quelle = XMLReader.GetAttribute("quelle")
                                neuesRezept.Anmerkung = XMLReader.GetAttribute("anmerkung")
                                neuesRezept.Personenzahl = XMLReader.GetAttribute("personenzahl")
                                neuesRezept.Zubereitungszeit = XMLReader.GetAttribute("zubereitungszeit")
                                neuesRezept.Kochzeit = XMLReader.GetAttribute("kochzeit")

                                ' Split keeps empty pieces here, so the Length check does the
                                ' filtering: "3|5|" splits into 3, 5 and an empty string, and only
                                ' 3 and 5 are added. Kategorien is the duplicate-ignoring list, so
                                ' "3|3|" adds 3 once.
                                For Each element In XMLReader.GetAttribute("kategorien").Split("|"c)
                                    If element.Length > 0 Then
                                        neuesRezept.Kategorien.Add(CLng(element))
                                    End If
                                Next
                                ' The reader still sits on <rezept> after GetAttribute, so one
                                ' Read moves it to <zutaten>; the check skips that Read if the
                                ' reader is already there.
                                XMLReader.MoveToContent()
                                If XMLReader.Name <> "zutaten" Then
                                    If Not XMLReader.Read Then Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                                End If
                                ' ReadElementString returns the text of a text-only element and
                                ' moves past its end tag, so the second call reads <zubereitung>;
                                ' the two elements must appear in this order. Each LF becomes
                                ' vbNewLine, e.g. "a" & vbLf & "b" becomes "a" & vbCrLf & "b".
                                neuesRezept.Zutaten = XMLReader.ReadElementString().Replace(vbLf, vbNewLine)
                                neuesRezept.Zubereitung = XMLReader.ReadElementString().Replace(vbLf, vbNewLine)

                                Rezepte.Add(neuesRezept)
                            End If
                        Loop
                    Case "bilder"
                        ' For XML from SpeichernServer, whose <bilder /> is empty, the first Read
                        ' here reaches </kochbuch>. That node is handed back so the outer Loop
                        ' Until can end the parse.
                        Do Until (XMLReader.NodeType = XmlNodeType.EndElement And XMLReader.Name = "bilder")
                            If XMLReader.Read = False Then Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            If Not (XMLReader.NodeType = XmlNodeType.Element And XMLReader.Name = "bild") Then
                                If XMLReader.Name = "kochbuch" Then
                                    bReadFirst = True
                                    Exit Do
                                Else
                                    Continue Do
                                End If
                            End If
                            ' Pictures from the server start with a zero UTC LastChanged,
                            ' NeedUpload Normal and NeedDownload Needed; only the name and hash
                            ' come from the XML.
                            Dim neuesBild As New Bild(XMLReader.GetAttribute("name"), XMLReader.GetAttribute("hash"), New Date(0, DateTimeKind.Utc), BildServerState.Normal, BildServerState.Needed)
                            Bilder.Add(neuesBild)
                        Loop
                End Select
            End If
        Loop Until (XMLReader.NodeType = XmlNodeType.EndElement And XMLReader.Name = "kochbuch")
        ' Closing the server's stream gives the connection back, or later requests wait for one.
        XMLReader.Close()
    End Sub


    ''' <summary>
    ''' Writes the layout that RezepteServerÖffnen reads: version on &lt;kochbuch&gt;, then
    ''' kategorien, rezepte and an empty bilder section. In each section, live entries come before
    ''' deleted ones.
    ''' </summary>
    Public Sub SpeichernServer(SpeicherStream As Stream)
        'speichert das Kochbuch als XML in den Stream "SpeicherStream"
        Dim settings As New XmlWriterSettings()
        settings.Encoding = Encoding.UTF8
        ' No XML declaration is emitted, even though WriteStartDocument is called below.
        settings.OmitXmlDeclaration = True
        ' With CheckCharacters off, characters that are invalid in XML pass through from recipe
        ' text instead of raising an exception.
        settings.CheckCharacters = False
        ' The writer is closed at the end, but SpeicherStream is left to the caller; Push reads it
        ' back with ToArray.
        Dim XMLwriter As XmlWriter = XmlWriter.Create(SpeicherStream, settings)
        XMLwriter.WriteStartDocument()
        XMLwriter.WriteStartElement("kochbuch")
        XMLwriter.WriteAttributeString("version", CStr(SyncVersion))
        XMLwriter.WriteStartElement("kategorien")
        Dim tempSb As New System.Text.StringBuilder
        ' An order list that is Nothing writes reihenfolge="".
        If KategorienReihenfolge IsNot Nothing Then
            For Each tempKey In KategorienReihenfolge
                ' Negative keys are written as k plus their absolute value, with a separator after
                ' every entry: the order 3, -4 becomes "3|k4|".
                If tempKey >= 0 Then
                    tempSb.Append(tempKey)
                Else
                    tempSb.Append("k").Append(-1 * tempKey)
                End If
                tempSb.Append("|")
            Next
        End If
        XMLwriter.WriteAttributeString("reihenfolge", tempSb.ToString())
        Dim aktKategorie As Kategorie
        For Each aktKategorie In Kategorien
            XMLwriter.WriteStartElement("kategorie")
            XMLwriter.WriteAttributeString("name", aktKategorie.Name)
            XMLwriter.WriteAttributeString("beschreibung", aktKategorie.Beschreibung)
            ' A category with a server uid is written by uid; one with Uid 0 is written with its
            ' Key instead.
            If aktKategorie.Uid <> 0 Then
                XMLwriter.WriteAttributeString("uid", CStr(aktKategorie.Uid))
            Else
                XMLwriter.WriteAttributeString("key", CStr(aktKategorie.Key))
            End If
            XMLwriter.WriteEndElement()
        Next
        ' Deleted categories go into the same <kategorien> element, marked deleted="1", which is
        ' how RezepteServerÖffnen tells them apart.
        For Each ukey As Long In GelöschteKategorien
            XMLwriter.WriteStartElement("kategorie")
            XMLwriter.WriteAttributeString("uid", CStr(ukey))
            XMLwriter.WriteAttributeString("deleted", "1")
            XMLwriter.WriteEndElement()
        Next
        XMLwriter.WriteEndElement()
        XMLwriter.WriteStartElement("rezepte")
        Dim aktRezept As RezeptUid
        For Each aktRezept In Rezepte
            writeXMLRezeptServer(XMLwriter, aktRezept)
        Next
        For Each ukey As Long In GelöschteRezepte
            XMLwriter.WriteStartElement("rezept")
            XMLwriter.WriteAttributeString("uid", CStr(ukey))
            XMLwriter.WriteAttributeString("deleted", "1")
            XMLwriter.WriteEndElement()
        Next
        XMLwriter.WriteEndElement()
        ' The bilder section is always empty on write.
        XMLwriter.WriteStartElement("bilder")
        XMLwriter.WriteEndElement()
        XMLwriter.WriteEndElement()

        XMLwriter.WriteEndDocument()
        XMLwriter.Close()
    End Sub

    ''' <summary>
    ''' Writes one &lt;rezept&gt; element: scalar fields become attributes, and zutaten and
    ''' zubereitung become child elements in the order RezepteServerÖffnen expects.
    ''' </summary>
    Public Sub writeXMLRezeptServer(ByVal xml As XmlWriter, ByVal rezept As RezeptUid)
        xml.WriteStartElement("rezept")
        xml.WriteAttributeString("name", rezept.Name)
        Dim BilderSb As New StringBuilder
        ' Each picture name is followed by '/', e.g. a.jpg and b.jpg give "a.jpg/b.jpg/"; the
        ' reader drops the trailing empty piece.
        For i = 0 To rezept.Bilder.Count - 1
            BilderSb.Append(rezept.Bilder(i)).Append("/")
        Next
        xml.WriteAttributeString("bilder", BilderSb.ToString())
        ' Same rule as for categories: uid when it is nonzero, otherwise key.
        If rezept.Uid <> 0 Then
            xml.WriteAttributeString("uid", CStr(rezept.Uid))
        Else
            xml.WriteAttributeString("key", CStr(rezept.Key))
        End If
        xml.WriteAttributeString("bewertung", CStr(rezept.Bewertung))
        xml.WriteAttributeString("schwierigkeitsgrad", CStr(rezept.Schwierigkeitsgrad))
        xml.WriteAttributeString("quelle", rezept.Quelle)
        xml.WriteAttributeString("anmerkung", rezept.Anmerkung)
        xml.WriteAttributeString("personenzahl", rezept.Personenzahl)
        xml.WriteAttributeString("zubereitungszeit", rezept.Zubereitungszeit)
        xml.WriteAttributeString("kochzeit", rezept.Kochzeit)
        Dim kategorienSb As New StringBuilder
        For i = 0 To rezept.Kategorien.Count - 1
            ' Category keys use the reihenfolge encoding: -2 and 5 give "k2|5|".
            If rezept.Kategorien(i) >= 0 Then
                kategorienSb.Append(rezept.Kategorien(i)).Append("|")
            Else
                kategorienSb.Append("k").Append(-1 * rezept.Kategorien(i)).Append("|")
            End If
        Next
        xml.WriteAttributeString("kategorien", kategorienSb.ToString())
        ' Child order matters, because the reader takes zutaten first and then zubereitung with
        ' two consecutive ReadElementString calls.
        xml.WriteElementString("zutaten", rezept.Zutaten)
        xml.WriteElementString("zubereitung", rezept.Zubereitung)
        xml.WriteEndElement()
    End Sub
End Class

''' <summary>
''' Recipe as exchanged with the server; it replaces the inherited Kategorien with a list that
''' ignores duplicates.
''' </summary>
Public Class RezeptUid
    Inherits Rezept
    ''' <summary>
    ''' Shadows hides rather than overrides: code that holds a RezeptUid as a Rezept still sees the
    ''' base class's Kategorien.
    ''' </summary>
    Public Shadows Kategorien As New RezeptUidKategorien
End Class

Public NotInheritable Class RezeptUidKategorien
    Inherits List(Of Long)
    ''' <summary>
    ''' Adds Key only if it is not yet present, found by a linear IndexOf, so adding 3 twice leaves
    ''' one 3. As an Overloads member it is bypassed when the object is used as a List(Of Long), and
    ''' AddRange bypasses it too.
    ''' </summary>
    Public Overloads Sub Add(Key As Long)
        If Me.IndexOf(Key) = -1 Then
            MyBase.Add(Key)
        End If
    End Sub
End Class

''' <summary>
''' Picture record whose identity is its file name: equality and hash code use only Dateiname.
''' </summary>
Public Class Bild
    Implements  ICloneable, IEquatable(Of Bild)
    Public Dateiname As String
    Public Hash As String
    ''' <summary>
    ''' Defaults to tick 0 in UTC when no date is given.
    ''' </summary>
    Public LastChanged As Date
    Public NeedUpload As BildServerState
    Public NeedDownload As BildServerState
    Public IsThumb As Boolean

    Public Sub New(Dateiname As String)
        Me.Dateiname = Dateiname
        LastChanged = New Date(0, DateTimeKind.Utc)
    End Sub

    Public Sub New(Dateiname As String, Hash As String, LastChanged As Date, NeedUpload As BildServerState, NeedDownload As BildServerState)
        Me.Dateiname = Dateiname
        Me.Hash = Hash
        Me.LastChanged = LastChanged
        Me.NeedUpload = NeedUpload
        Me.NeedDownload = NeedDownload
    End Sub

    ''' <summary>
    ''' The comparison is ordinal, so names that differ only in case are different pictures, and
    ''' hash, dates and states are not compared. An other that is Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Public Overloads Function Equals(other As Bild) As Boolean Implements IEquatable(Of Bild).Equals
        Return String.Compare(Dateiname, other.Dateiname, StringComparison.Ordinal) = 0
    End Function



    ''' <summary>
    ''' Copies the five constructor values; IsThumb is not copied and stays False on the clone.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New Bild(Me.Dateiname, Me.Hash, Me.LastChanged, Me.NeedUpload, Me.NeedDownload)
    End Function

    ''' <summary>
    ''' Matches Equals by hashing only Dateiname; a Dateiname of Nothing throws here.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Dateiname.GetHashCode()
    End Function

End Class
