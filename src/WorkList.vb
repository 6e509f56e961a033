Imports System.Timers
Imports System.ComponentModel

''' <summary>
''' Soll Internetanfragen an den Server in geordneter Reihe durchführen, sodass nur eine Anfrage zur Zeit gesendet wird.
''' </summary>
Class WorkList
    Private ReadOnly server As KochbuchServer.KochbuchServerInnerAccess
    Private ReadOnly work As New List(Of ServerJob)
    Private ReadOnly timer As New Timers.Timer(500)
    ''' <summary>
    ''' This is the job started last. StartWork and Enabled check its IsBusy, so a second job never
    ''' starts while it is still running.
    ''' </summary>
    Private currentWork As ServerJob
    Private mEnabled As Boolean
    Private view As IView

    Public Sub New(server As KochbuchServer.KochbuchServerInnerAccess)
        Me.server = server
        AddHandler timer.Elapsed, AddressOf StartWork
    End Sub

    Public Property SynchronizingObject() As IView
        Get
            Return view
        End Get
        Set(ByVal value As IView)
            ' Handing the view to the timer makes Elapsed, and so StartWork, run through the
            ' view's ISynchronizeInvoke.
            timer.SynchronizingObject = value
            view = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal value As Boolean)
            mEnabled = value
            ' Any change to Enabled drops all queued jobs. A running PushJob is waited for,
            ' pumping the view's events every 50 ms so it can finish, while any other running job
            ' is only asked to cancel.
            work.Clear()

            If currentWork IsNot Nothing AndAlso currentWork.IsBusy Then
                If TypeOf currentWork Is PushJob Then
                    While currentWork.IsBusy
                        view?.DoEvents()
                        System.Threading.Thread.Sleep(50)
                    End While
                Else
                    currentWork.CancelJobAsync()
                End If
            End If
        End Set
    End Property

    Public Sub Clear()
        work.Clear()
    End Sub

    Public Sub Add(ByVal serverjob As ServerJob)
        If Not mEnabled Then Return

        ' Duplicates are ignored, so a job that is already queued keeps its place.
        If Not work.Contains(serverjob) Then
            work.Add(serverjob)
        End If

        ' A CheckNetworkJob added while the server is not Online is left for the next timer tick
        ' instead of starting at once.
        If server.pub.ServerState = NetworkState.Online OrElse Not TypeOf serverjob Is CheckNetworkJob Then
            StartWork(Nothing, Nothing)
        End If
    End Sub

    Private Sub StartWork(sender As Object, e As EventArgs)
        If Not mEnabled OrElse work.Count = 0 Then
            timer.Stop()
            Return
        End If

        If server.pub.ServerState = NetworkState.Online AndAlso Not server.pub.PushDisabled Then
            timer.Interval = 500
        Else
            ' Ten minutes (600000 ms) between attempts while the server is not Online or push is
            ' disabled.
            timer.Interval = 10 * 60 * 1000
        End If

        ' While a job is still busy, the timer keeps ticking and the selection is retried on the
        ' next tick.
        If currentWork IsNot Nothing AndAlso currentWork.IsBusy Then
            timer.Start()
            Return
        End If

        Dim nextJob As ServerJob = Nothing
        For Each job In work
            If server.pub.LoggedIn OrElse Not job.NeedsLogin Then
                ' The strict comparison keeps the earliest queued job when priorities are equal,
                ' e.g. queued priorities 1, 3, 3 select the first 3.
                If nextJob Is Nothing OrElse nextJob.Priority < job.Priority Then
                    nextJob = job
                End If
            End If
        Next

        ' Every queued job needs a login the server lacks, so a token is requested and the queue
        ' is left untouched.
        If nextJob Is Nothing Then
            server.pub.LoginToken()
            Return
        End If

        currentWork = nextJob
        work.Remove(nextJob)
        currentWork.StartJob()

        ' The timer runs only while jobs remain, so an empty queue costs no ticks.
        If work.Count = 0 Then
            timer.Stop()
        Else
            timer.Start()
        End If
    End Sub
End Class
