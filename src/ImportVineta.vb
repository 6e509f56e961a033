' Reads a recipe XML file with a forward-only XmlTextReader and adds one Rezept to the
' KochbuchData for each non-empty Rezept or Cocktail element, each tagged with an import category
' created up front. ImportVinetaRezepte walks the elements and hands list containers to
' GetStringFromXmlList, which leaves the reader on the container's end tag. VinetaDtdResolver
' answers DTD requests from an embedded resource so entities can be expanded. Text fields go
' through the optional Sonderzeichen step and RemoveFormatting before each recipe is stored.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions

Public Class ImportVineta
    Implements ImportFileHandler

    Private ReadOnly datei As String
    Private ReadOnly kategorienImportieren As Boolean
    Private ReadOnly ersetzeSonderzeichen As Boolean

    Public Sub New(ByVal datei As String, ByVal kategorienImportieren As Boolean, ersetzeSonderzeichen As Boolean)
        Me.datei = datei
        Me.kategorienImportieren = kategorienImportieren
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub

    ''' <summary>
    ''' Opens the file read-only while letting other processes keep it open for writing; any
    ''' failure, whether from opening or parsing, surfaces as ImportException carrying the original
    ''' message.
    ''' </summary>
    Public Sub ImportFile(ByVal cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            Using Stream As New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ImportVinetaRezepte(Stream, cookbook)
            End Using
        Catch ex As Exception
            Throw New ImportException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applied to ingredients and preparation text only; the notes skip this step.
    ''' </summary>
    Public Function Sonderzeichen(ByVal text As String)
        If ersetzeSonderzeichen Then
            Return SonderZeichenErsetzen.Sonderzeichen(text)
        Else
            Return text
        End If
    End Function

    Private Sub ImportVinetaRezepte(ByVal stream As Stream, ByVal cookbook As KochbuchData)
        ' Added before parsing starts, so a file without recipes still adds this category.
        Dim kategorieID = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")

        Dim reader As New XmlTextReader(stream)
        ' ExpandEntities makes the reader replace entity references with the text declared in the
        ' DTD that the resolver supplies.
        reader.XmlResolver = New VinetaDtdResolver()
        reader.EntityHandling = EntityHandling.ExpandEntities

        ' Reaching end of file before the Rezepte or Cocktails end tag is treated as a broken
        ' file.
        Do
            If Not reader.Read() Then
                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
            End If
            If reader.NodeType = XmlNodeType.Element AndAlso Not reader.IsEmptyElement Then
                Select Case reader.Name
                    Case "Information"
                    Case "Tip"
                    Case "Rezept", "Cocktail"
                        Dim zutaten As New StringBuilder
                        Dim anleitung As New StringBuilder
                        Dim anmerkung As New StringBuilder

                        Dim rezept As New Rezept
                        rezept.Kategorien.Add(kategorieID)

                        If reader.GetAttribute("alkoholhaltig") = "ja" Then
                            anmerkung.Append("alkoholhaltig")
                        End If

                        Dim wertung As Integer
                        ' Clamped to 0..5, e.g. 7 becomes 5 and -2 becomes 0; a missing or
                        ' non-numeric attribute leaves Bewertung unset, and a parseable Wertung
                        ' element read later overrides it.
                        If Integer.TryParse(reader.GetAttribute("Wertung"), wertung) Then
                            If wertung > 5 Then wertung = 5 Else If wertung < 0 Then wertung = 0
                            rezept.Bewertung = wertung
                        End If

                        ' Set when ReadElementString has already moved the reader to the next node.
                        Dim gelesen As Boolean = False
                        ' The end test runs before each Read: after ReadElementString the reader
                        ' may already sit on the closing tag, and reading again would skip it and
                        ' run on into the next recipe.
                        Do Until reader.NodeType = XmlNodeType.EndElement AndAlso (reader.Name = "Rezept" OrElse reader.Name = "Cocktail")
                            If Not gelesen AndAlso Not reader.Read() Then
                                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
                            End If
                            gelesen = False
                            If reader.NodeType = XmlNodeType.Element AndAlso Not reader.IsEmptyElement Then
                                Select Case reader.Name
                                    Case "Name"
                                        rezept.Name = RemoveFormatting(reader.ReadElementString("Name"))
                                        gelesen = True
                                    Case "Rubrik"
                                        If kategorienImportieren Then rezept.Kategorien.Add(cookbook.AddNewCategory(RemoveFormatting(reader.ReadElementString("Rubrik").Trim), ""))
                                        ' Without the import no ReadElementString happens, so the
                                        ' next Read steps into the Rubrik text, which matches no
                                        ' case.
                                        gelesen = kategorienImportieren
                                    Case "Wertung"
                                        If Integer.TryParse(reader.ReadElementString("Wertung"), wertung) Then
                                            If wertung > 5 Then wertung = 5 Else If wertung < 0 Then wertung = 0
                                            rezept.Bewertung = wertung
                                        End If
                                        gelesen = True
                                    Case "Geschmack"
                                        Dim gt = RemoveFormatting(reader.ReadElementString("Geschmack").Trim)
                                        gelesen = True
                                        If gt.Length > 0 Then
                                            If anmerkung.Length > 0 Then anmerkung.Append("; ")
                                            anmerkung.Append(gt)
                                        End If
                                    ' GetStringFromXmlList stops on the container's end tag, so
                                    ' gelesen stays False and the next Read moves past it.
                                    Case "Zutaten"
                                        zutaten.Append(GetStringFromXmlList(reader, "Zutat"))
                                    Case "Zubehoere"
                                        zutaten.Append(Environment.NewLine & "Zubehör:" & Environment.NewLine).Append(GetStringFromXmlList(reader, "Zubehoer"))
                                    Case "Dekorationen"
                                        zutaten.Append(Environment.NewLine & "Dekoration:" & Environment.NewLine).Append(GetStringFromXmlList(reader, "Dekoration"))
                                    Case "Anleitung"
                                        anleitung.Append(GetStringFromXmlList(reader, "A"))
                                    Case "Bemerkung"
                                        ' List items end in newlines; turning those into spaces
                                        ' makes one note part, e.g. items 'a' and 'b' give 'a b'.
                                        Dim schritt = GetStringFromXmlList(reader, "A").Replace(Environment.NewLine, " ").Trim
                                        If schritt.Length > 0 Then
                                            If anmerkung.Length > 0 Then anmerkung.Append("; ")
                                            anmerkung.Append(schritt)
                                        End If
                                End Select
                            End If
                        Loop

                        rezept.Zutaten = RemoveFormatting(Sonderzeichen(zutaten.ToString))
                        rezept.Zubereitung = RemoveFormatting(Sonderzeichen(anleitung.ToString))
                        rezept.Anmerkung = RemoveFormatting(anmerkung.ToString)

                        cookbook.AddNewRecipe(rezept)
                End Select
            End If
        Loop Until reader.NodeType = XmlNodeType.EndElement And (reader.Name = "Rezepte" OrElse reader.Name = "Cocktails")
    End Sub

    ''' <summary>
    ''' Collects the text of every subElementName element inside the current container,
    ''' right-trimmed, one line each: Zutat items '1 Ei ' and 'Salz' give '1 Ei', newline, 'Salz',
    ''' newline. An empty sub element adds a blank line. The reader ends on the container's end tag.
    ''' </summary>
    Private Function GetStringFromXmlList(ByVal xml As XmlTextReader, ByVal subElementName As String) As String
        Dim sb As New StringBuilder

        If xml.IsEmptyElement Then
            Return sb.ToString
        End If

        Dim tagname = xml.Name
        If Not xml.Read Then
            Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
        End If

        Do Until xml.NodeType = XmlNodeType.EndElement AndAlso xml.Name = tagname
            If xml.NodeType = XmlNodeType.Element AndAlso xml.Name = subElementName Then
                ' ReadElementString throws if the sub element contains child elements, and
                ' that aborts the whole import. It leaves the reader on the next node, so only
                ' other nodes are read past.
                sb.AppendLine(xml.ReadElementString.TrimEnd())
            ElseIf Not xml.Read Then
                Throw New Exception("Reading recipe file failed: reached end of file unexpectedly")
            End If
        Loop

        Return sb.ToString
    End Function

    Private Function RemoveFormatting(ByVal text As String) As String
        ' Removes everything from a '<' to the next '>', e.g. 'a <b>x</b>' becomes 'a x'; the
        ' reader has already consumed real tags, so this only affects escaped or CDATA text. An
        ' unmatched '<' is kept.
        Return Regex.Replace(text, "<[^>]*>", String.Empty)
    End Function
End Class

''' <summary>
''' GetEntity ignores the requested URI, role and type and always returns the embedded DTD text, so
''' no external resource is opened.
''' </summary>
Public Class VinetaDtdResolver
    Inherits System.Xml.XmlResolver
    Public Sub New()

    End Sub

    Public Overrides WriteOnly Property Credentials As System.Net.ICredentials
        Set(value As System.Net.ICredentials)

        End Set
    End Property

    Public Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
        ' create a new stream
        Dim dtdStream As New System.IO.MemoryStream(My.Resources.Vineta_dtd.Length)

        ' write our XML to the stream
        Dim dtdStreamWriter As New System.IO.StreamWriter(dtdStream)
        dtdStreamWriter.Write(My.Resources.Vineta_dtd)
        ' Flush pushes the buffered bytes into the MemoryStream; the writer is left undisposed
        ' because disposing it would close the stream being returned.
        dtdStreamWriter.Flush()

        ' set stream position to zero and return the resource.    
        dtdStream.Seek(0, System.IO.SeekOrigin.Begin)
        Return dtdStream
    End Function
End Class
