Imports System.IO
Imports System.Text

Public Class ImportRIP
	Implements ImportFileHandler
	
	''' <summary>
	''' Speichert die RezeptDatei
	''' </summary>
	Private ReadOnly datei As String
	''' <summary>
	''' True, wenn Kategorien importiert werden sollen
	''' </summary>
	Private ReadOnly kategorienImportieren As Boolean
	''' <summary>
	''' Entscheidet, ob die Sonderzeichen bei den Zutaten und der Zubereitung ersetzt werden sollen
	''' </summary>
	''' <value>True, wenn Sonderzeichen ersetzt werden sollen, ansonsten false</value>
	Private ReadOnly ersetzeSonderzeichen As Boolean

	''' <summary>
	''' Erstellt ein neues Objekt und initialisiert dieses
	''' </summary>
	''' <param name="datei">Die Datei, die Importiert werden soll</param>
	''' <param name="kategorienImportieren">True, wenn die Kategorien importiert werden sollen</param>
	''' <param name="ersetzeSonderzeichen">True, wenn Sonderzeichen ersetzt werden sollen</param>
	Public Sub New(ByVal datei As String, ByVal kategorienImportieren As Boolean, ByVal ersetzeSonderzeichen As Boolean)
		Me.datei = datei
		Me.kategorienImportieren = kategorienImportieren
		Me.ersetzeSonderzeichen = ersetzeSonderzeichen
	End Sub

	Public Sub ImportFile(ByVal cookbook As KochbuchData) Implements ImportFileHandler.ImportFile
        Try
            'FileStream zum Öffnen der Datei
			Dim fs As New FileStream(datei, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' Without a byte order mark, the text is read in the system ANSI code page.
            Dim sr As New StreamReader(fs, System.Text.Encoding.Default, True)
            Dim RIPRezept As String = sr.ReadToEnd
            sr.Close()
			ImportRIPRezept(RIPRezept, cookbook)
        Catch ex As Exception
            ' Read and import failures are both rethrown as ImportException.
            Throw New ImportException(ex.Message, ex)
        End Try

    End Sub
	''' <summary>
	''' Ersetzt die Sonderzeichen im Text, wenn dies gewünscht ist.
	''' </summary>
	''' <param name="Text">Der Text, in dem die Sonderzeichen ersetzt werden sollen</param>
	''' <returns>Der Text mit ersetzten Sonderzeichen oder der unveränderte Text</returns>
	Public Function Sonderzeichen(ByVal text As String)
		If Me.ersetzeSonderzeichen Then
			Return SonderZeichenErsetzen.Sonderzeichen(text)
		Else
			Return Text
		End If
	End Function

    Private Sub ImportRIPRezept(ByVal Text As String, ByVal cookbook As KochbuchData)
        ' vbCrLf comes first so a CR LF pair splits once, instead of leaving an empty entry that
        ' would shift the line indexes used below.
        Dim lines As String() = Text.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        ' Files with fewer than four lines are skipped silently, and no category is added.
        If lines.Length >= 4 Then
            Dim importiertCategory As Integer = cookbook.AddNewCategory(KochbuchManager.Übersetzen.Translate("ImportKategorie"), "")
			
			Dim rezept As New Rezept

			rezept.Kategorien.Add(importiertCategory)

            ' Index 0 holds the name, 2 the category and 3 the note. Index 1 is not read.
            rezept.Name = lines(0)
			If (kategorienImportieren) Then
				rezept.Kategorien.Add(cookbook.AddNewCategory(lines(2).Trim, ""))
			End If
			rezept.Anmerkung = lines(3)
            ' Each marker must match a whole line exactly. Ingredients lie between the markers,
            ' and the preparation runs from the second marker to the end of the file.
            Dim indexStart As Integer = Array.IndexOf(lines, "{*****}")
            Dim indexEnde As Integer = Array.IndexOf(lines, "{**********}")
            ' Without the second marker the ingredients run to the end and there is no preparation.
            If indexEnde = -1 Then indexEnde = lines.Length

            Dim z As New StringBuilder
            For i As Integer = indexStart + 1 To indexEnde - 1
                ' Trailing blanks are dropped, and every line, the last included, ends with a line
                ' break.
                z.AppendLine(lines(i).TrimEnd)
			Next
			rezept.Zutaten = Sonderzeichen(z.ToString())

            Dim zb As New StringBuilder
            For i As Integer = indexEnde + 1 To lines.Length - 1
                zb.AppendLine(lines(i).TrimEnd)
			Next
			rezept.Zubereitung = Sonderzeichen(zb.ToString())
			
            cookbook.AddNewRecipe(rezept)
        End If

    End Sub

End Class
