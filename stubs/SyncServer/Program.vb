' Starts the sync stand-in on 127.0.0.1 at the port given on the command line.
Module Program
    Sub Main(args As String())
        Dim server As New Server(CInt(args(0)))
        server.Start()
        Console.WriteLine("Sync stand-in listening on " & server.Adresse)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
