' Base for the background server jobs. Each job owns a BackgroundWorker whose DoWork,
' RunWorkerCompleted and ProgressChanged events are wired to overridable methods. StartJob sets
' the busy flag and starts the worker. Subclasses must end Completed with MyBase.Completed to
' clear the flag. CheckError reacts to login and network exceptions before a subclass handles the
' error.
Imports System.ComponentModel
Friend MustInherit Class ServerJob
   Protected pPriority As Integer
   ''' <summary>
   ''' Set in StartJob and cleared only in the base Completed.
   ''' </summary>
   Protected iIsBusy As Boolean
   ''' <summary>
   ''' Reset by every StartJob and set by CancelJobAsync. Subclasses read it through IsCancelled.
   ''' </summary>
   Protected cCancelled As Boolean
   Private ReadOnly worker As BackgroundWorker
   Protected ReadOnly kdata As KochbuchData
   Protected ReadOnly server As KochbuchServer.KochbuchServerInnerAccess

   Public Sub New(server As KochbuchServer.KochbuchServerInnerAccess, kdata As KochbuchData, needsLogin As Boolean, Optional priority As Integer = 0)
      Me.server = server
      Me.kdata = kdata
      nNeedsLogin = needsLogin
      pPriority = priority
      ' The worker is always created with progress reporting and cancellation enabled, because a
      ' ProgressChanged handler is passed here.
      InitWorker(worker,
                 AddressOf Me.DoWork,
                 AddressOf Me.Completed,
                 AddressOf Me.ProgressChanged)
   End Sub

   Public Overridable Sub StartJob()
      iIsBusy = True
      cCancelled = False

      worker.RunWorkerAsync()
   End Sub

   Public Sub CancelJobAsync()
      cCancelled = True
      worker.CancelAsync()
   End Sub


   ''' <summary>
   ''' Stays True from StartJob until Completed runs, even while the worker itself is not busy.
   ''' </summary>
   Public ReadOnly Property IsBusy As Boolean
      Get
         Return worker.IsBusy OrElse iIsBusy
      End Get
   End Property

   Public ReadOnly Property IsCancelled As Boolean
      Get
         Return cCancelled
      End Get
   End Property

   Public ReadOnly Property Priority As Integer
      Get
         Return pPriority
      End Get
   End Property

   ''' <summary>
   ''' Takes the worker ByRef so the constructor can assign the ReadOnly field through it.
   ''' </summary>
   Private Shared Sub InitWorker(ByRef worker As BackgroundWorker, DoWork As DoWorkEventHandler, RunWorkerCompleted As RunWorkerCompletedEventHandler, Optional ProgressChanged As ProgressChangedEventHandler = Nothing)
      worker = New BackgroundWorker
      AddHandler worker.DoWork, DoWork

      AddHandler worker.RunWorkerCompleted, RunWorkerCompleted
      If ProgressChanged IsNot Nothing Then
         AddHandler worker.ProgressChanged, ProgressChanged
         worker.WorkerReportsProgress = True
      Else
         worker.WorkerReportsProgress = False
      End If
      worker.WorkerSupportsCancellation = True
   End Sub

   Protected Overridable Sub DoWork(sender As Object, e As DoWorkEventArgs)

   End Sub

   Protected Overridable Sub Completed(sender As Object, e As RunWorkerCompletedEventArgs)
      iIsBusy = False
   End Sub

   Protected Overridable Sub ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

   End Sub

   Protected nNeedsLogin As Boolean
   Public ReadOnly Property NeedsLogin As Boolean
      Get
         Return nNeedsLogin
      End Get
   End Property

   ''' <summary>
   ''' Überprüft den Fehler und gibt False zurück wenn kein Fehler vorliegt
   ''' </summary>
   ''' <param name="exception">Zu überprüfender Fehler</param>
   ''' <returns>True wenn es einen Fehler gab, sonst False</returns>
   Protected Function CheckError(exception As Exception) As Boolean
      ' Returns True for any non-null exception. Only login-required and web exceptions trigger an
      ' extra action.
      If exception Is Nothing Then
         Return False
      End If
      If TypeOf exception Is LoginRequiredException Then
         server.pub.LoginToken()
      ElseIf TypeOf exception Is Net.WebException Then
         server.pub.CheckNetworkState()
      End If
      Return True
   End Function

   Public MustOverride Overrides Function Equals(obj As Object) As Boolean

End Class
