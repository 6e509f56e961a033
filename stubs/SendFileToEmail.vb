' Stand-in for SendFileTo (the desktop mail client): writes the message as an .eml file, with the
' file attached, into an outbox folder.
Imports System.IO
Imports System.Text

Namespace SendFileTo
    Public Class SendFileToEmail
        ''' <summary>
        ''' The folder the messages go to; by default "KochbuchOutbox" in the temp folder.
        ''' </summary>
        Public Shared Property Outbox As String = Path.Combine(Path.GetTempPath(), "KochbuchOutbox")

        Public Shared Sub SendFile(subject As String, body As String, file As String)
            Dim boundary = "----=_" & Guid.NewGuid().ToString("N")
            Dim mail As New StringBuilder()
            mail.Append("Subject: =?utf-8?B?").Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(subject))).Append("?=").Append(vbCrLf)
            mail.Append("MIME-Version: 1.0").Append(vbCrLf)
            mail.Append("Content-Type: multipart/mixed; boundary=""").Append(boundary).Append("""").Append(vbCrLf).Append(vbCrLf)
            mail.Append("--").Append(boundary).Append(vbCrLf)
            mail.Append("Content-Type: text/plain; charset=utf-8").Append(vbCrLf)
            mail.Append("Content-Transfer-Encoding: base64").Append(vbCrLf).Append(vbCrLf)
            mail.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(If(body, "")), Base64FormattingOptions.InsertLineBreaks)).Append(vbCrLf)
            mail.Append("--").Append(boundary).Append(vbCrLf)
            mail.Append("Content-Type: application/octet-stream; name=""").Append(Path.GetFileName(file)).Append("""").Append(vbCrLf)
            mail.Append("Content-Transfer-Encoding: base64").Append(vbCrLf)
            mail.Append("Content-Disposition: attachment; filename=""").Append(Path.GetFileName(file)).Append("""").Append(vbCrLf).Append(vbCrLf)
            mail.Append(Convert.ToBase64String(IO.File.ReadAllBytes(file), Base64FormattingOptions.InsertLineBreaks)).Append(vbCrLf)
            mail.Append("--").Append(boundary).Append("--").Append(vbCrLf)

            Directory.CreateDirectory(Outbox)
            IO.File.WriteAllText(Path.Combine(Outbox, DateTime.Now.Ticks & ".eml"), mail.ToString(), Encoding.ASCII)
        End Sub
    End Class
End Namespace
