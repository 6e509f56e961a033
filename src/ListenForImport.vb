' Lets a running instance receive file paths from another process. StartOpenListener binds a TCP
' listener on the loopback address and writes the chosen port to a port file, which GetPort reads
' back. Each incoming connection sends '|'-separated paths that are raised as FileToImport, on the
' SynchronizingObject's thread when one is set. StopOpenListener, also called by Dispose, closes
' the listener and writes -1 to the port file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel

''' <summary>
''' Klasse zum Importieren von Rezepten, wenn Kochbuch dann schon geöffnet ist
''' </summary>
Public Class ListenForImport
    Implements IDisposable
    Private kochbuchSocket As TcpListener
    Private ReadOnly portFile As String
    Sub New(portFile As String)
        Me.portFile = portFile
    End Sub
    Public Event FileToImport(files As List(Of String))
    Public Property SynchronizingObject As ISynchronizeInvoke
    Public Sub StartOpenListener()
        ' A second call while already listening does nothing.
        If kochbuchSocket Is Nothing Then
            Dim port As Integer, portEnd As Integer = 65535
            ' Starts at a random port from 20482 to 20581 and tries each higher port until one
            ' binds, up to 65535.
            port = 20482 + New Random().Next(100)
            Do While port <= portEnd
                Try
                    kochbuchSocket = New TcpListener(IPAddress.Loopback, port)
                    kochbuchSocket.Start()
                Catch ex As SocketException
                    port += 1
                    Continue Do
                End Try
                Exit Do
            Loop
            ' Accepting and publishing the port happen only if some port was bound.
            If port <= portEnd Then
                kochbuchSocket.BeginAcceptTcpClient(AddressOf KochbuchClientConnected, Nothing)
                SetPort(port)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Wird ausgeführt, wenn jemand mit Kochbuch nach einem offenen Kochbuch sucht
    ''' </summary>
    Private Sub KochbuchClientConnected(ByVal ar As IAsyncResult)
        ' After StopOpenListener the field is Nothing or the listener is stopped; the exceptions
        ' caught below then end the accept chain quietly.
        If kochbuchSocket IsNot Nothing Then
            Try
                Using client As TcpClient = kochbuchSocket.EndAcceptTcpClient(ar)
                    Try
                        Using sr As New StreamReader(client.GetStream())
                            ' Reads until the sender closes the connection; "a.txt|b.txt" gives
                            ' two entries.
                            Dim files As New List(Of String)(sr.ReadToEnd().Split("|"c))
                            ' The accept callback runs off the caller's thread, so handlers are
                            ' marshalled through Invoke when the target requires it.
                            If SynchronizingObject IsNot Nothing AndAlso SynchronizingObject.InvokeRequired Then
                                SynchronizingObject.Invoke(Sub() RaiseEvent FileToImport(files), Nothing)
                            Else
                                RaiseEvent FileToImport(files)
                            End If
                        End Using
                    Catch
                    End Try
                End Using
                ' Re-arms accepting for the next client; errors while reading one client are
                ' swallowed above, so listening continues.
                kochbuchSocket.BeginAcceptTcpClient(AddressOf KochbuchClientConnected, Nothing)
            Catch obj As ObjectDisposedException
            Catch ex As NullReferenceException
            End Try
        End If
    End Sub
    Public Sub StopOpenListener()
        If kochbuchSocket IsNot Nothing Then
            kochbuchSocket.Stop()
            kochbuchSocket = Nothing
            ' -1 is also what GetPort returns when the file is missing or unreadable, so readers
            ' see a single value for no listener.
            SetPort(-1)
        End If
    End Sub
    Friend Shared Function getDefaultPortFile(kochbuchDateiPfad As String) As String
        ' The port file sits in the same folder as the cookbook file, so processes opening a
        ' cookbook there find the same file.
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(kochbuchDateiPfad), ".port")
    End Function
    Friend Shared Function GetPort(portFile As String) As Integer
        Try
            Return CInt(System.IO.File.ReadAllText(portFile))
        Catch
            Return -1
        End Try
    End Function
    Private Sub SetPort(value As Integer)
        Try
            ' Write failures are ignored and do not stop the listener.
            System.IO.File.WriteAllText(portFile, value.ToString())
        Catch
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe. 

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Guarded by disposedValue, so repeated Dispose calls stop the listener at most once.
        If Not Me.disposedValue Then
            If disposing Then
                ' Verwalteten Zustand entsorgen (verwaltete Objekte). 
                StopOpenListener()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein. 
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
