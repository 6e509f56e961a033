' Opens a server web page through Process.Start, logging the user in automatically when the server
' returns an auto-login id and opening the page plainly otherwise.
Imports System.Diagnostics
Imports System.Text
Imports System.ComponentModel

Friend Class OpenLoggedinPageJob
    Inherits ServerJob

    Private ReadOnly page As String

    Public Sub New(ByVal page As String, ByVal server As KochbuchServer.KochbuchServerInnerAccess, ByVal kdata As KochbuchData)
        MyBase.New(server, kdata, False, 30)
        Me.page = page
    End Sub
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        e.Result = server.ServerAPI.GetAutoLoginId()
    End Sub
    Protected Overrides Sub Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not CheckError(e.Error) AndAlso e.Result IsNot Nothing Then
            ' The page goes into the URL as URL-safe Base64 with '+' as '-', '/' as '_' and no
            ' padding, so page "a" (Base64 "YQ==") becomes "YQ".
            Process.Start(server.ServerAPI.ServerUI + "users/loginAutoId/" + CStr(e.Result) + "/" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(page)).Replace("/", "_").Replace("+", "-").Replace("=", ""))
        Else
            Process.Start(server.ServerAPI.ServerUI + page)
        End If

        MyBase.Completed(sender, e)
    End Sub
    ''' <summary>
    ''' Jobs for the same page text count as equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is OpenLoggedinPageJob Then Return False

        Dim p As OpenLoggedinPageJob = obj
        Return page = p.page
    End Function
End Class
