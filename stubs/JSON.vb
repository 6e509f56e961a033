' Stand-in for fastJSON: hands the text on to the framework's JSON reader, which gives an object
' as Dictionary(Of String, Object).
Namespace fastJSON
    Public NotInheritable Class JSON
        Public Shared Function Parse(json As String) As Object
            Return New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(json)
        End Function
    End Class
End Namespace
