''' <summary>
''' Holds what every export needs: the book, an optional recipe selection and the picture folders.
''' It also offers the size check and email sending that derived exporters share. A derived class
''' writes the output and stores its path in ExportDatei; until then GetExportSize, IsEmailSizeOk
''' and SendEmail throw an ArgumentException. A Nothing selection stands for the whole book.
''' </summary>
Public MustInherit Class Export
	Protected ExportDatei As String

	Protected AuswahlRezepte As ICollection(Of Rezept)
	Protected kochbuch As KochbuchData
	Protected kochbuchBilderPfad As String
	Protected kochbuchBilderThumbPfad As String

	Public Sub New(kochbuch As KochbuchData, AuswahlRezepte As ICollection(Of Rezept), kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String)
		Me.kochbuch = kochbuch
		Me.AuswahlRezepte = AuswahlRezepte
		Me.kochbuchBilderPfad = kochbuchBilderPfad
		Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad
	End Sub


	''' <summary>
	''' Gibt die Anzahl der Bytes zurück, die alle Bilder in Anspruch nehmen.
	''' </summary>
	Public Function GetPictureSize(onlyFirstPicture As Boolean) As Long
		Dim Rezepte As ICollection(Of Rezept) = AuswahlRezepte
		If Rezepte Is Nothing Then
			Rezepte = kochbuch.Rezepte.Values
		End If

		For Each rezept As Rezept In Rezepte
			For Each f As String In rezept.Bilder
				If System.IO.File.Exists(kochbuchBilderPfad & f) Then
					Try
						' The sum builds up in the function's implicit return value; a file that
						' exists but cannot be read adds nothing.
						GetPictureSize += (New System.IO.FileInfo(kochbuchBilderPfad & f)).Length
					Catch

					End Try
				End If
				' Stops after the first listed picture even if that file was missing, so such a
				' recipe adds 0 bytes.
				If onlyFirstPicture Then
					Exit For
				End If
			Next
		Next
	End Function

	Public Function GetExportSize() As Long
		If ExportDatei Is Nothing Then Throw New ArgumentException("No file exported yet!")
		Return (New System.IO.FileInfo(ExportDatei)).Length
	End Function

	Public Function IsEmailSizeOk() As Boolean
		' The limit is 5,242,880 bytes, and a file of exactly that size already counts as too
		' large.
		Return GetExportSize() < 5 * 1024 * 1024 ' 5 MB
	End Function


	Public Sub SendEmail(body As String)
		If ExportDatei Is Nothing Then Throw New ArgumentException("No file exported yet!")

		Dim Subject As String
		' A single selected recipe puts its name into the subject; otherwise the subject gets a
		' recipe count, taken from the whole book when there is no selection.
		If AuswahlRezepte IsNot Nothing AndAlso AuswahlRezepte.Count = 1 Then
			Using rezeptEnumerator As IEnumerator(Of Rezept) = AuswahlRezepte.GetEnumerator()
				rezeptEnumerator.MoveNext()
				Subject = KochbuchManager.Übersetzen.Translate("EmailSubject1", rezeptEnumerator.Current.Name)
			End Using
		Else
			If AuswahlRezepte IsNot Nothing Then
				Subject = KochbuchManager.Übersetzen.Translate("EmailSubject", AuswahlRezepte.Count.ToString())
			Else
				Subject = KochbuchManager.Übersetzen.Translate("EmailSubject", kochbuch.Rezepte.Count.ToString())
			End If
		End If

		SendFileTo.SendFileToEmail.SendFile(Subject, body, ExportDatei)
	End Sub
End Class
