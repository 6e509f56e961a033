' Reads a recipe text file and turns each block that starts with a title line into a recipe in the
' given cookbook. ImportFile reads the whole file into one string, and ImportRBKRezepte splits it
' into lines and scans them. For each title line it finds the next title line, which bounds the
' search for the category, author, ingredient and instruction tags. Ingredient and instruction
' text pass through Sonderzeichen, so replacement happens only when the constructor flag is set.
Imports System.IO, System.Text

''' <summary>
''' Each line that starts with "[RECIPE_TITLE]_" (in any case) begins a recipe. All other tags are
''' looked up from that line up to the next recipe's title line.
''' </summary>
Public Class ImportRBK
    Implements ImportFileHandler
    ''' <summary>
    ''' Path that ImportFile opens. It is opened for reading and shared read-write, so a file
    ''' another program holds open can still be read.
    ''' </summary>
    Private ReadOnly datei As String
    Private ReadOnly kategorienImportieren As Boolean
    Private ReadOnly ersetzeSonderzeichen As Boolean
    Public Sub New(datei As String, kategorienImportieren As Boolean, ersetzeSonderzeichen As Boolean)
        Me.datei = datei
        Me.kategorienImportieren = kategorienImportieren
        Me.ersetzeSonderzeichen = ersetzeSonderzeichen
    End Sub
	''' <summary>
	''' Only ingredient and instruction text goes through this. Names, authors and categories are
	''' stored as read.
	''' </summary>
	Public Function Sonderzeichen(text As String)
		If ersetzeSonderzeichen Then
			Return SonderZeichenErsetzen.Sonderzeichen(text)
		Else
			Return text
		End If
	End Function

    Public Sub ImportFile(cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            Dim FileStream As New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' The reader falls back to the system default encoding and switches only when a byte
            ' order mark is found. Closing the reader also closes the stream.
            Dim sr As New StreamReader(FileStream, System.Text.Encoding.Default, True)
            Dim Text As String = sr.ReadToEnd()
            sr.Close()
            ImportRBKRezepte(Text, cookbook)
        Catch err As Exception
			' Any failure, from opening the file to adding recipes, reaches the caller as an
			' ImportException that keeps the original message.
			Throw New ImportException(err.Message, err)
        End Try
    End Sub

    Private Sub ImportRBKRezepte(Text As String, cookbook As KochbuchData)
        ' vbCrLf is listed first so a Windows line break yields one split and not an extra empty
        ' line.
        Dim Zeilen As String() = Text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        ' One import category is created per file, even when the file holds no recipes, and every
        ' recipe gets it.
        Dim kategorieID = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")
        For i = 0 To Zeilen.Length - 1
            If Zeilen(i).StartsWith("[RECIPE_TITLE]_", StringComparison.OrdinalIgnoreCase) Then
                Dim Rezept = New Rezept()
                Rezept.Kategorien.Add(kategorieID)
                ' 15 is the length of "[RECIPE_TITLE]_". A line holding only the prefix leaves the
                ' name unset.
                If Zeilen(i).Length > 15 Then Rezept.Name = Zeilen(i).Substring(15)
                ' The tags are looked up only up to the next recipe's title line.
                Dim posNextTitle = Array.FindIndex(Zeilen, i + 1, Function(z) z.StartsWith("[RECIPE_TITLE]_", StringComparison.OrdinalIgnoreCase))
                If posNextTitle = -1 Then posNextTitle = Zeilen.Length
                'Get category
                If kategorienImportieren Then
                    ' Matches only a whole line equal to the tag, case-sensitive. The category
                    ' name is the line after it.
                    Dim posCategory = Array.IndexOf(Zeilen, "[RECIPE_CATEGORY]", i, posNextTitle - i)
                    if posCategory>-1 AndAlso posCategory + 1 < Zeilen.Length Then
                        Rezept.Kategorien.Add(cookbook.AddNewCategory(Zeilen(posCategory + 1), ""))
                    End If
                End If
                ' Get author
                Dim posAuthor = Array.IndexOf(Zeilen, "[RECIPE_AUTHOR]", i, posNextTitle - i)
                If posAuthor > -1 AndAlso posAuthor + 1 < Zeilen.Length Then
                    Rezept.Anmerkung = Zeilen(posAuthor + 1)
                End If

                ' The end marker is found first, then the nearest begin marker before it. If there
                ' is no end marker, the block runs to the recipe's last line.
                Dim posEndIngredients = Array.IndexOf(Zeilen, "[END INGREDIENTS]", i, posNextTitle - i)
                If posEndIngredients = -1 Then posEndIngredients = posNextTitle
                Dim posBeginIngredients = Array.LastIndexOf(Zeilen, "[BEGIN INGREDIENTS]", posEndIngredients - 1, posEndIngredients - i)
                If posBeginIngredients > -1 Then
                    Dim Zutaten = New StringBuilder()
                    For j = posBeginIngredients + 1 To posEndIngredients - 1
                        Zutaten.AppendLine(Zeilen(j).TrimEnd())
                    Next
					Rezept.Zutaten = Sonderzeichen(Zutaten.ToString())
                End If

                ' Zubereitung
                Dim posEndInstructions = i + 1
                Dim posEndNode As Integer = -1
                While posEndInstructions < posNextTitle
                    ' Unlike the other tags, the end of the instructions is matched by
                    ' case-insensitive prefix. The begin tag must still match the whole line
                    ' exactly.
                    If Zeilen(posEndInstructions).StartsWith("[END INSTRUCTIONS]_", StringComparison.OrdinalIgnoreCase) Then
                        posEndNode = posEndInstructions
                        Exit While
                    End If
                    posEndInstructions += 1
                End While
                If posEndNode = -1 Then posEndNode = posNextTitle
                    

                Dim posBeginInstructions = Array.LastIndexOf(Zeilen, "[BEGIN INSTRUCTIONS]", posEndNode - 1, posEndNode - i)
                If posBeginInstructions > -1 Then
                    Dim Zubereitung = New StringBuilder()
                    For j = posBeginInstructions + 1 To posEndNode - 1
                        Zubereitung.AppendLine(Zeilen(j).TrimEnd())
                    Next
					Rezept.Zubereitung = Sonderzeichen(Zubereitung.ToString())
                End If
                ' The recipe is added even when none of its sections were found.
                cookbook.AddNewRecipe(Rezept)
            End If
        Next
    End Sub

End Class
