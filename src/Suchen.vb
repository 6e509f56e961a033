' Filters the book's recipes by search settings and ranks them by hits of the search terms, either
' synchronously or on a BackgroundWorker. Results are reported through SucheCompleted together
' with a regex pattern built from the search text. The text is split into escaped terms, which are
' joined into one alternation pattern and also used one by one for scoring. Before a new search
' starts, a running one is cancelled and waited for while view events are pumped. The pattern
' lives in a field that each search overwrites.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Public Class Suchen
	Private ReadOnly kochbuch As KochbuchData

	Private ReadOnly suchenWorker As New BackgroundWorker()
	Private ReadOnly view As IView
	Private suchPattern As String
	Private currentSuchEinstellungen As SuchEinstellungen = Nothing


	Public Event SucheCompleted As SucheCompletedEventHandler

	Public Sub New(kochbuch As KochbuchData, view As IView)
		Me.kochbuch = kochbuch
		Me.view = view
		' Cancellation must be enabled for StopWorker's CancelAsync to be allowed.
		suchenWorker.WorkerSupportsCancellation = True
		AddHandler Me.suchenWorker.DoWork, AddressOf SuchenDo
		AddHandler Me.suchenWorker.RunWorkerCompleted, AddressOf SuchenCompleted
	End Sub

	Private Sub StopWorker()
		If Me.suchenWorker.IsBusy Then
			Me.suchenWorker.CancelAsync()
			' Pumping view events while waiting lets completion posted back to the calling thread
			' run, so IsBusy can turn False.
			Do While Me.suchenWorker.IsBusy
				view.DoEvents()
				System.Threading.Thread.Sleep(1)
			Loop
		End If
	End Sub

	Public Sub Suchen(suchEinstellungen As SuchEinstellungen)
		StopWorker()
		' The synchronous search raises the event directly on the caller's thread.
		RaiseEvent SucheCompleted(SuchenIntern(suchEinstellungen), suchPattern)
	End Sub

	Public Sub SuchenAsync(suchEinstellungen As SuchEinstellungen)
		currentSuchEinstellungen = suchEinstellungen
		StopWorker()
		' The view events pumped in StopWorker can re-enter this method with newer settings, so
		' only the latest call starts the worker once the old one has ended.
		If ReferenceEquals(currentSuchEinstellungen, suchEinstellungen) Then
			suchenWorker.RunWorkerAsync(suchEinstellungen)
		End If
	End Sub

#Region "Unterroutinen"

	Private Function TeileSuchString(SuchString As String) As List(Of String)
		Dim Strings As New List(Of String)()

		If Not [String].IsNullOrEmpty(SuchString) Then
			Dim SuchStringBuilder As New StringBuilder()
			Dim InGänsefüßchen As Boolean

			' Quotes toggle phrase mode and end the current term; spaces separate terms only
			' outside quotes. For example, Apfel "grüner Tee" yields two terms, the second keeping
			' its space, and an unclosed quote runs to the end.
			For i As Integer = 0 To SuchString.Length - 1
				If SuchString.Chars(i) = """"c Then
					InGänsefüßchen = Not InGänsefüßchen
					If SuchStringBuilder.Length > 0 Then
						' Escaping makes regex characters in the search text match literally.
						Strings.Add(Regex.Escape(SuchStringBuilder.ToString()))
						SuchStringBuilder.Length = 0
					End If
				ElseIf Not InGänsefüßchen AndAlso SuchString.Chars(i) = " "c Then
					If SuchStringBuilder.Length > 0 Then
						Strings.Add(Regex.Escape(SuchStringBuilder.ToString()))
						SuchStringBuilder.Length = 0
					End If
				Else
					SuchStringBuilder.Append(SuchString.Chars(i))
				End If
			Next
			If SuchStringBuilder.Length > 0 Then
				Strings.Add(Regex.Escape(SuchStringBuilder.ToString()))
			End If
		End If
		Return Strings
	End Function

	Private Function CreatePattern(suchStrings As List(Of String)) As String
		If suchStrings.Count = 0 Then
			Return String.Empty
		End If

		Dim SuchStringBuilder As New StringBuilder()
		For Each suchString As String In suchStrings
			SuchStringBuilder.Append(suchString).Append("|"c)
		Next
		' Drops the trailing bar, so terms a and b give the pattern a|b.
		SuchStringBuilder.Remove(SuchStringBuilder.Length - 1, 1)
		Return SuchStringBuilder.ToString()
	End Function
#End Region

	Private Sub SuchenDo(sender As Object, e As DoWorkEventArgs)
		e.Result = SuchenIntern(DirectCast(e.Argument, SuchEinstellungen), suchenWorker)
	End Sub

	Private Sub SuchenCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
		' A cancelled run, or one that returned Nothing, raises no event.
		If Not e.Cancelled AndAlso e.Result IsNot Nothing Then
			RaiseEvent SucheCompleted(DirectCast(e.Result, List(Of SuchErgebnis)), suchPattern)
		End If
	End Sub

	Private Function SuchenIntern(suchenInfo As SuchEinstellungen, Optional worker As BackgroundWorker = Nothing) As List(Of SuchErgebnis)
		Dim Muster As List(Of String) = TeileSuchString(suchenInfo.SuchString)
		suchPattern = CreatePattern(Muster)
		Dim neueRezepte As New List(Of SuchErgebnis)()

		For Each rez As Rezept In kochbuch.Rezepte.Values
			' Cancellation is checked once per recipe, and Nothing is returned instead of a
			' partial list.
			If worker IsNot Nothing AndAlso worker.CancellationPending Then
				Return Nothing
			End If

			' A recipe must carry every selected category, not just one of them.
			If suchenInfo.KategorieKeys.Count > 0 Then
				Dim nextRezept = False
				For Each katKey As Integer In suchenInfo.KategorieKeys
					If Not rez.Kategorien.Contains(katKey) Then
						nextRezept = True
						Exit For
					End If
				Next
				If nextRezept Then
					Continue For
				End If
			End If

			' A zero minimum rating or a zero maximum difficulty disables that filter; with a
			' maximum set, recipes of difficulty 0 are excluded.
			If suchenInfo.MinBewertung = 0 OrElse rez.Bewertung >= suchenInfo.MinBewertung Then
				If suchenInfo.MaxSchwierigkeit = 0 OrElse (rez.Schwierigkeitsgrad > 0 AndAlso rez.Schwierigkeitsgrad <= suchenInfo.MaxSchwierigkeit) Then
					If suchenInfo.PersonenZahlVon = -1 OrElse PersonenZahlEnthält(rez.Personenzahl, suchenInfo.PersonenZahlVon, suchenInfo.PersonenZahlBis) Then
						If suchenInfo.Quelle.Length = 0 OrElse rez.Quelle.IndexOf(suchenInfo.Quelle, StringComparison.CurrentCultureIgnoreCase) > -1 Then

							' A time read as -1 fails any set maximum, so such a recipe is dropped
							' whenever a time limit is active.
							Dim VorbereitungZeit As Integer = ModelHelper.ZeitAuslesen(rez.Zubereitungszeit, -1, "")
							Dim KochZeit As Integer = ModelHelper.ZeitAuslesen(rez.Kochzeit, -1, "")

							If suchenInfo.MaxDauerVorbereitung = -1 OrElse (VorbereitungZeit > -1 AndAlso VorbereitungZeit <= suchenInfo.MaxDauerVorbereitung) Then
								If suchenInfo.MaxDauerKochzeit = -1 OrElse (KochZeit > -1 AndAlso KochZeit <= suchenInfo.MaxDauerKochzeit) Then
									' Alle Bedingungen erfüllt, jetzt Suchbegriff prüfen
									Dim relevanz As Integer = 0
									If Muster.Count > 0 Then
										Dim Textfelder As String = rez.Zutaten & Environment.NewLine & rez.Zubereitung & Environment.NewLine & rez.Quelle & Environment.NewLine & rez.Anmerkung

										' Each term scores 30 plus one per extra hit in the name,
										' and 20 plus one per extra hit in the other text fields.
										' For example, 2 name hits and 3 text hits give 31 + 22 =
										' 53.
										For Each s As String In Muster
											Dim Treffer As Integer = Regex.Matches(rez.Name, s, RegexOptions.IgnoreCase).Count
											If Treffer > 0 Then
												relevanz += 30 + (Treffer - 1)
											End If

											Treffer = Regex.Matches(Textfelder, s, RegexOptions.IgnoreCase).Count
											If Treffer > 0 Then
												relevanz += 20 + (Treffer - 1)
											End If
										Next
									End If

									' Without terms, every recipe passing the filters is returned
									' with relevance 0; with terms, only those with at least one
									' hit.
									If relevanz > 0 OrElse Muster.Count = 0 Then
										neueRezepte.Add(New SuchErgebnis(rez, relevanz))
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Next

		Return neueRezepte
	End Function

	Private Shared Function PersonenZahlEnthält(RezeptPersonenzahl As String, suchPersonenzahlVon As Integer, suchPersonenzahlbis As Integer) As Boolean
		Dim rezeptVon As Integer
		Dim rezeptBis As Integer
		If PersonenVonBis(RezeptPersonenzahl, rezeptVon, rezeptBis) Then
			' True when the wanted minimum lies inside the recipe range, or when the recipe starts
			' at or above it without exceeding the wanted maximum. For example, recipe 4-6 with
			' search 2 to 5 matches, while search 7 to 8 does not.
			Return (rezeptVon <= suchPersonenzahlVon AndAlso rezeptBis >= suchPersonenzahlVon) OrElse (suchPersonenzahlVon <= rezeptVon AndAlso Not (suchPersonenzahlbis < rezeptVon))
		Else
			Return False
		End If
	End Function

	Private Shared Function PersonenVonBis(PersonenText As String, ByRef Von As Integer, ByRef Bis As Integer) As Boolean
		Dim treffer As Match
		Dim strichPos As Integer = PersonenText.IndexOf("-"c)
		Von = -1
		Bis = -1
		' The first digit run on each side of the dash is taken. For example, 2-4 Personen gives 2
		' and 4, while -6 gives 6 and 6 because a missing side copies the other.
		If strichPos > -1 Then
			treffer = Regex.Match(PersonenText.Substring(strichPos + 1), "[0-9]+")
			If treffer.Success Then
				Bis = CInt(treffer.Value)
			End If
			treffer = Regex.Match(PersonenText.Substring(0, strichPos), "[0-9]+")
			If treffer.Success Then
				Von = CInt(treffer.Value)
			End If
			If Von = -1 AndAlso Bis = -1 Then
				Return False
			Else
				If Von = -1 Then
					Von = Bis
				End If
				If Bis = -1 Then
					Bis = Von
				End If
				Return True
			End If
		Else
			' Without a dash, the first number sets both ends, so ca. 3 gives 3 and 3; text
			' without digits returns False with both ends -1.
			treffer = Regex.Match(PersonenText, "[0-9]+")
			If treffer.Success Then
				Bis = CInt(treffer.Value)
				Von = Bis
				Return True
			Else
				Return False
			End If
		End If
	End Function


#Region "Klassen"

	Public Class SuchEinstellungen
		Public KategorieKeys As New List(Of Int32)()
		Public Quelle As String = [String].Empty
		Public SuchString As String = [String].Empty

		Public WriteOnly Property Personenzahl() As String
			Set(value As String)
				' Text without digits resets both ends to -1, which switches the servings filter
				' off.
				PersonenVonBis(value, PersonenZahlVon, PersonenZahlBis)
			End Set
		End Property
		Public PersonenZahlVon As Integer = -1
		Public PersonenZahlBis As Integer = -1

		''' <summary>
		''' A value of -1 means no time limit.
		''' </summary>
		Public MaxDauerVorbereitung As Integer = -1
		Public MaxDauerKochzeit As Integer = -1

		Public MinBewertung As Integer = 0
		Public MaxSchwierigkeit As Integer = 0
	End Class

	Public Delegate Sub SucheCompletedEventHandler(suchErgebnisse As List(Of SuchErgebnis), suchPattern As String)

	''' <summary>
	''' Rezept-Ergebnis, um zu sortieren
	''' </summary>
	Public Class SuchErgebnis
		Implements IComparable(Of SuchErgebnis)
		Public Rezept As Rezept
		Public Relevanz As Integer

		Public Sub New(Rezept As Rezept, Relevanz As Integer)
			Me.Rezept = Rezept
			Me.Relevanz = Relevanz
		End Sub

		Public Overrides Function ToString() As String
			Return Rezept.Name
		End Function

		Public Function CompareTo(ergebnis As SuchErgebnis) As Integer Implements IComparable(Of SuchErgebnis).CompareTo
			' The arguments are swapped so that sorting puts higher relevance first, so 53 sorts
			' before 20.
			Return ergebnis.Relevanz.CompareTo(Relevanz)
		End Function
	End Class
#End Region

End Class
