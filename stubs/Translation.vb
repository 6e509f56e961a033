' Stand-in for ValdaVio.TranslationLib (the maker's translation library): texts from a plain
' UTF-8 language file of "key=value" lines.
Imports System.IO

Namespace ValdaVio.TranslationLib
    Public Class Translation
        Private ReadOnly texte As New Dictionary(Of String, String)

        Public Sub New(languageFile As String)
            For Each line In File.ReadAllLines(languageFile, Text.Encoding.UTF8)
                Dim pos = line.IndexOf("="c)
                If pos > 0 Then texte(line.Substring(0, pos)) = line.Substring(pos + 1)
            Next
        End Sub

        ''' <summary>
        ''' The stored text with {0}, {1}… filled from args; a key the file lacks comes back as is.
        ''' </summary>
        Public Function Translate(key As String, ParamArray args() As String) As String
            Dim text As String = Nothing
            If Not texte.TryGetValue(key, text) Then Return key
            Return String.Format(text, args)
        End Function
    End Class
End Namespace
