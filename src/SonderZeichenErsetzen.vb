''' <summary>
''' Replaces fraction text such as "1/2" with single Unicode fraction characters, pairing SonderS
''' and SonderZ by index; "11/2" becomes "1½".
''' </summary>
Public Class SonderZeichenErsetzen
#Region "Sonderzeichen"

    Public Shared ReadOnly SonderS() As String = {"1/2", "1/3", "2/3", "1/4", "3/4", "1/7", "1/8", "3/8", "5/8", "7/8"}
    Public Shared ReadOnly SonderZ() As String = {"½", "⅓", "⅔", "¼", "¾", "⅐", "⅛", "⅜", "⅝", "⅞"}

#End Region

    Friend Shared Function Sonderzeichen(ByVal Text As String) As String
        Dim i As Integer
        For i = 0 To SonderS.GetUpperBound(0)
            Text = Text.Replace(SonderS(i), SonderZ(i))
        Next i
        Return Text
    End Function

End Class
