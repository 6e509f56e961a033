''' <summary>
''' Accumulates the outcome of imports: imported versus total counts for recipes, menus and
''' pictures, plus new recipe keys, file names, temp folders to delete and error text. Results of
''' nested or per-file imports are folded in with add, and the name lists are capped for display.
''' </summary>
Public Class ImportResult
    Public RezepteCount As Integer
    Public MenüsCount As Integer
    Public BilderCount As Integer

    Public RezepteCountGesamt As Integer
    Public MenüsCountGesamt As Integer
    Public BilderCountGesamt As Integer

    Public ReadOnly ImportRezeptKeys As New List(Of Integer)
    Public ReadOnly ExtractedZipPathsToDelete As New List(Of String)
    Public ReadOnly DateiNamen As New List(Of String)
    ''' <summary>
    ''' Fehlermeldungen THREADSAVE mit String.Concat + Environment.Newline 
    ''' </summary>
    ''' <remarks></remarks>
    Public Fehler As String

    ''' <summary>
    ''' Holds only the names that made it into the builder, so add re-applies the length cap when
    ''' merging.
    ''' </summary>
    Private ReadOnly RezeptNamenListe As New List(Of String)
    Private ReadOnly RezeptNamenBuilder As New Text.StringBuilder


    Public Sub add(ByVal importResult As ImportResult)
        If importResult IsNot Nothing Then
            Me.RezepteCount += importResult.RezepteCount
            Me.RezepteCountGesamt += importResult.RezepteCountGesamt
            Me.MenüsCount += importResult.MenüsCount
            Me.MenüsCountGesamt += importResult.MenüsCountGesamt
            Me.BilderCount += importResult.BilderCount
            Me.BilderCountGesamt += importResult.BilderCountGesamt
            Me.ImportRezeptKeys.AddRange(importResult.ImportRezeptKeys)
            For Each Rezept In importResult.RezeptNamenListe
                Me.AppendRezept(Rezept)
            Next
            Me.DateiNamen.AddRange(importResult.DateiNamen)
            Me.ExtractedZipPathsToDelete.AddRange(importResult.ExtractedZipPathsToDelete)
            Me.Fehler += importResult.Fehler
        End If
    End Sub
    Public Sub AppendRezept(ByVal rezept As String)
        ' Names are appended while the text is under 1000 characters. The name that crosses the
        ' limit is still added in full and followed by ", ...", after which further names are
        ' dropped. E.g. at 990 characters, ", " and a 20-character name give 1012, then ", ..." is
        ' added.
        If RezeptNamenBuilder.Length < 1000 Then
            If RezeptNamenBuilder.Length <> 0 Then
                RezeptNamenBuilder.Append(", ")
            End If
            RezeptNamenListe.Add(rezept)
            RezeptNamenBuilder.Append(rezept)
            If RezeptNamenBuilder.Length >= 1000 Then
                RezeptNamenBuilder.Append(", ...")
            End If
        End If
    End Sub

    Public ReadOnly Property RezeptNamen As String
        Get
            Return RezeptNamenBuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Applies the same 1000-character cap as RezeptNamen, but computed on each call; returns an
    ''' empty string when no file names were recorded.
    ''' </summary>
    Public Function getDateiName() As String
        If DateiNamen.Count = 0 Then Return String.Empty
        Dim sb = New Text.StringBuilder
        For Each s In DateiNamen
            If sb.Length <> 0 Then sb.Append(", ")
            sb.Append(s)
            If sb.Length >= 1000 Then
                sb.Append(", ...")
                Exit For
            End If
        Next
        Return sb.ToString
    End Function
End Class
