' Imports RecipeML XML files, and files whose root element is DESSERT, into a cookbook as recipes
' and menus. ImportFile opens the file and hands the stream to ImportRecipeMLRezepte, which walks
' the root's children. For each recipe it calls ImportRecipe, which fills header fields through
' ImportHead and builds ingredient, equipment, note and direction text. Every text value is
' flattened by ReadInnerTextSpaceSeperated. IsValidFile performs the same root check on its own
' and can be called before importing.
Imports System.IO, System.Text, System.Xml

Public Class ImportRecipeML
    Implements ImportFileHandler
    Private ReadOnly datei As String
    Private ReadOnly kategorienImportieren As Boolean
    Private ReadOnly ersetzeSonderzeichen As Boolean
    Public Sub New(datei As String, kategorienImportieren As Boolean, ersetzeSonderzeichen As Boolean)
        Me.datei = datei
        Me.kategorienImportieren = kategorienImportieren
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub

    ''' <summary>
    ''' The Using block closes the stream even when the import throws. Errors are rethrown as
    ''' ImportException with the original message.
    ''' </summary>
    Public Sub ImportFile(cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            Using fileStream = New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ImportRecipeMLRezepte(fileStream, cookbook)
            End Using
        Catch err As Exception
			Throw New ImportException(err.Message, err)
        End Try
    End Sub

	Public Function Sonderzeichen(text As String)
		If ersetzeSonderzeichen Then
			Return SonderZeichenErsetzen.Sonderzeichen(text)
        Else
            Return text
        End If
	End Function

    ''' <summary>
    ''' Returns True only when the file parses as XML and has a root named recipeml or DESSERT. Any
    ''' I/O or parse error yields False, not an exception.
    ''' </summary>
    Public Function IsValidFile() As Boolean
        Try
            Using fileStream = New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim xml As New XmlDocument()
                ' With no resolver, external DTDs and entities are not fetched while loading.
                xml.XmlResolver = Nothing
                xml.Load(fileStream)
                If xml.SelectSingleNode("recipeml") Is Nothing AndAlso xml.SelectSingleNode("DESSERT") Is Nothing Then
                    Return False
                End If
            End Using
        Catch
            Return False
        End Try
        Return True
    End Function

    Private Sub ImportRecipeMLRezepte(stream As Stream, cookbook As KochbuchData)
        ' The import category is created before parsing. A file that fails to parse still leaves
        ' this category behind.
        Dim kategorieID = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")

        Dim dokument As New XmlDocument()
        dokument.XmlResolver = Nothing
        Try
            dokument.Load(stream)
        Catch
            ' A parse failure ends the import silently. Unlike a failure in ImportFile, it does
            ' not raise ImportException.
            Return
        End Try

        ' This XPath match on the root name is case-sensitive, while the child names below are
        ' compared after lowercasing.
        Dim recipeML As XmlNode = dokument.SelectSingleNode("recipeml")
        'Verbesserung: Erkennen Dessert Rezepte
        If recipeML Is Nothing Then
            recipeML = dokument.SelectSingleNode("DESSERT")
            If recipeML Is Nothing Then Return
        End If
        For Each rNode As xmlNode In recipeML.ChildNodes
            
            Select Case rNode.Name.ToLower()
                Case "recipe"
                    Dim rezept As Rezept = ImportRecipe(rNode, cookbook)
                    ' The import category is added after any categories read from the header, so
                    ' it comes last in the list.
                    rezept.Kategorien.Add(kategorieID)
                    cookbook.AddNewRecipe(rezept)
                Case "menu"
                    Dim menü = New Menü("", "")
                    For Each mNode As xmlNode In rNode.ChildNodes
                        Select Case mNode.Name.ToLower()
                            Case "head"
                                Dim title = mNode.SelectSingleNode("title")
                                ' A head without a title skips to the next child of the menu,
                                ' leaving the menu name empty.
                                If title Is Nothing Then Continue For
                                menü.Name = ReadInnerTextSpaceSeperated(title)
                            Case "description"
                                menü.Beschreibung &= ReadInnerTextSpaceSeperated(mNode)
                            Case "recipe"
                                Dim rezept As Rezept = ImportRecipe(mNode, cookbook)
                                rezept.Kategorien.Add(kategorieID)
                                ' The menu stores only the recipe's name and the key returned by
                                ' AddNewRecipe. All of them go under the "menu" entry.
                                menü.AddRezeptToMenüPunkt(New MenüRezept(rezept.Name, cookbook.AddNewRecipe(rezept).Key), "menu")
                        End Select
                    Next
                    ' The menu is added only after all of its children are processed, including
                    ' its embedded recipes, which are already in the cookbook.
                    cookbook.Menüs.Add(menü)
            End Select
        Next
    End Sub

    Private Function ImportRecipe(node As XmlNode, cookbook As KochbuchData) As Rezept
        Dim rezept As New Rezept()
        ' Header fields are read first from the recipe node's direct children and then from its
        ' head element. A title in head overwrites an earlier one, and each subtitle is appended
        ' again.
        ImportHead(node, rezept, cookbook)
        Dim headNode = node.SelectSingleNode("head")
        If headNode IsNot Nothing Then ImportHead(headNode, rezept, cookbook)

        ' Alle Zutaten sammeln
        Dim zutaten = New StringBuilder()
        Dim zutatenNode = node.SelectSingleNode("ingredients")
        If zutatenNode IsNot Nothing Then
            For Each z As XmlNode In zutatenNode.ChildNodes
                Select Case z.Name.ToLower()
                    Case "note"
                        zutaten.AppendLine(ReadInnerTextSpaceSeperated(z))
                    Case "ing"
                        zutaten.Append(ReadInnerTextSpaceSeperated(z))
                        ' Only an attribute value of exactly "yes", case-sensitive, marks the
                        ' entry as optional.
                        If z.Attributes("optional") IsNot Nothing AndAlso z.Attributes("optional").Value = "yes" Then
                            zutaten.Append(" (optional)")
                        End If
                        zutaten.AppendLine()
                    Case "ing-div"
                        For Each zItem As XmlNode In z.ChildNodes
                            Select Case zItem.Name.ToLower()
                                Case "title"
                                    Dim title = ReadInnerTextSpaceSeperated(zItem)
                                    If String.IsNullOrEmpty(title) Then Continue For
                                    ' A section title is preceded by an empty line and followed by
                                    ' a colon. Empty titles are skipped.
                                    zutaten.AppendLine().Append(title).AppendLine(":")
                                Case "description"
                                    zutaten.Append("(").Append(ReadInnerTextSpaceSeperated(zItem)).AppendLine(")")
                                Case "note"
                                    zutaten.AppendLine(ReadInnerTextSpaceSeperated(zItem))
                                Case "ing"
                                    zutaten.Append(ReadInnerTextSpaceSeperated(zItem))
                                    If zItem.Attributes("optional") IsNot Nothing AndAlso zItem.Attributes("optional").Value = "yes" Then
                                        zutaten.Append(" (optional)")
                                    End If
                                    zutaten.Append(Environment.NewLine)
                            End Select
                        Next
                End Select
            Next
        End If
        'Anmerkung
        Dim anmerkung As New StringBuilder()
        For Each desc As XmlNode In node.SelectNodes("description")
            ' Each description has line breaks turned into spaces before NurEinLeer is applied.
            ' Several descriptions are joined with no separator.
            anmerkung.Append(ModelHelper.NurEinLeer(ReadInnerTextSpaceSeperated(desc).Replace(vbCr, " ").Replace(vbLf, " ")))
        Next
        rezept.Anmerkung = anmerkung.ToString()

        'Equipment
        Dim equipmentNode = node.SelectSingleNode("equipment")
        ' Equipment is written into the same builder as the ingredients, so tools appear after
        ' them in Zutaten.
        If equipmentNode IsNot Nothing Then
            For Each e As XmlNode In equipmentNode.ChildNodes
                Select Case e.Name.ToLower()
                    Case "note"
                        zutaten.AppendLine(ReadInnerTextSpaceSeperated(e))
                    Case "tool"
                        zutaten.Append(ReadInnerTextSpaceSeperated(e))
                        If e.Attributes("optional") IsNot Nothing AndAlso e.Attributes("optional").Value = "yes" Then
                            zutaten.Append(" (optional)")
                        End If
                        zutaten.Append(Environment.NewLine)
                    Case "equip-div"
                        For Each zItem As XmlNode In e.ChildNodes
                            Select Case zItem.Name.ToLower()
                                Case "title"
                                    Dim title = ReadInnerTextSpaceSeperated(zItem)
                                    If String.IsNullOrEmpty(title) Then Continue For
                                    zutaten.AppendLine().Append(title).AppendLine(":")
                                Case "description"
                                    zutaten.Append("(").Append(ReadInnerTextSpaceSeperated(zItem)).AppendLine(")")
                                Case "note"
                                    zutaten.AppendLine(ReadInnerTextSpaceSeperated(zItem))
                                Case "tool"
                                    zutaten.Append(ReadInnerTextSpaceSeperated(zItem))
                                    If zItem.Attributes("optional") IsNot Nothing AndAlso zItem.Attributes("optional").Value = "yes" Then
                                        zutaten.Append(" (optional)")
                                    End If
                                    zutaten.Append(Environment.NewLine)
                            End Select
                        Next
                End Select
            Next
        End If
		' Zutaten is always set, to an empty string if nothing was found. Zubereitung is set only
		' when a directions element exists.
		rezept.Zutaten = Sonderzeichen(zutaten.ToString())

        ' Zubereitung
        Dim directionsNode = node.SelectSingleNode("directions")
        If directionsNode IsNot Nothing Then
            Dim directions = New StringBuilder()
            For Each d As XmlNode In directionsNode.ChildNodes
                Select Case d.Name.ToLower()
                    Case "note"
                        directions.AppendLine(ReadInnerTextSpaceSeperated(d))
                    Case "step"
                        directions.AppendLine(ReadInnerTextSpaceSeperated(d))
                    Case "dir-div"
                        For Each zItem As XmlNode In d.ChildNodes
                            Select Case zItem.Name.ToLower()
                                Case "title"
                                    Dim title = ReadInnerTextSpaceSeperated(zItem)
                                    If String.IsNullOrEmpty(title) Then Continue For
                                    directions.AppendLine().Append(title).AppendLine(":")
                                Case "note"
                                    directions.AppendLine(ReadInnerTextSpaceSeperated(zItem))
                                Case "description"
                                    directions.Append("(").Append(ReadInnerTextSpaceSeperated(zItem)).AppendLine(")")
                                Case "step"
                                    directions.AppendLine(ReadInnerTextSpaceSeperated(zItem))
                            End Select
                        Next
                End Select
            Next
			rezept.Zubereitung = Sonderzeichen(directions.ToString())
        End If
        Return rezept
    End Function

    Private Sub ImportHead(node As XmlNode, recipe As Rezept, cookbook As KochbuchData)
        For Each x As XmlNode In node.ChildNodes
            Select Case x.Name.ToLower()
                Case "title"
                    recipe.Name = ReadInnerTextSpaceSeperated(x)
                Case "subtitle"
                    recipe.Name &= " - " & ReadInnerTextSpaceSeperated(x)
                Case "source"
                    recipe.Quelle = ReadInnerTextSpaceSeperated(x)
                Case "categories"
                    If kategorienImportieren Then
                        For Each xK As XmlNode In x.SelectNodes("cat")
                            recipe.Kategorien.Add(cookbook.AddNewCategory(ReadInnerTextSpaceSeperated(xK), ""))
                        Next
                    End If
                Case "preptime"
                    Dim attribute = x.Attributes("type")
                    ' A type of "preparation", in any case, fills the preparation time. A missing
                    ' or different type fills the cooking time.
                    If attribute IsNot Nothing AndAlso attribute.Value.ToLower() = "preparation" Then
                        recipe.Zubereitungszeit = ReadInnerTextSpaceSeperated(x)
                    Else
                        recipe.Kochzeit = ReadInnerTextSpaceSeperated(x)
                    End If
                Case "yield"
                    ' The yield is stored as raw text.
                    recipe.Personenzahl = ReadInnerTextSpaceSeperated(x)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Recursively joins text, putting a tab before item children and a space before all others.
    ''' Example: an ing holding amt with qty "2" and unit "cups", followed by item "flour", gives "2
    ''' cups", a tab, then "flour".
    ''' </summary>
    Private Function ReadInnerTextSpaceSeperated(node As XmlNode) As String
        ' Element nodes have no Value, so only text nodes contribute their own text.
        Dim text As String = If(node.Value IsNot Nothing, node.Value.Trim(" "c), String.Empty)
        For Each n As XmlNode In node.ChildNodes
            ' Compared case-sensitively, unlike the lowercased element names elsewhere.
            If n.Name = "item" Then
                text &= vbTab & ReadInnerTextSpaceSeperated(n)
            Else
                text &= " " & ReadInnerTextSpaceSeperated(n)
            End If
        Next
        ' Only spaces are trimmed. Tabs and line breaks at the ends are kept.
        Return text.Trim(" "c)
    End Function
End Class
