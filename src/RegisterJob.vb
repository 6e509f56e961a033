' Registers an email address with the server in the background and reports the outcome through
' RaiseRegistered. DoWork returns the token from the API, or Nothing. Completed maps an error, a
' Nothing result and a token to the event's two arguments. Cancellation raises no event.
Imports System.ComponentModel
Friend Class RegisterJob
   Inherits ServerJob

   Private ReadOnly email As String
   Private ReadOnly agb As Boolean
   Public Sub New(email As String, agb As Boolean, server As KochbuchServer.KochbuchServerInnerAccess, kdata As KochbuchData)
      ' Needs no login and uses priority 30.
      MyBase.New(server, kdata, False, 30)
      Me.email = email
      Me.agb = agb
   End Sub

   Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
      Trace.TraceInformation("Registering")
      If e.Cancel Then
         Return
      End If
      e.Result = server.ServerAPI.Register(email, agb)
   End Sub

   Protected Overrides Sub Completed(sender As Object, e As RunWorkerCompletedEventArgs)
      If CheckError(e.Error) Then
         Trace.TraceError("Error registering: {0}", e.Error.Message)
         ' An error is reported with a Nothing token and the exception.
         server.RaiseRegistered(Nothing, e.Error)
         MyBase.Completed(sender, e)
         Return
      End If
      If IsCancelled OrElse e.Cancelled Then
         Trace.TraceInformation("Registering cancelled")
         MyBase.Completed(sender, e)
         Return
      End If
      ' A Nothing result is reported with both arguments Nothing. On this path the job is marked
      ' not busy before the event is raised.
      If e.Result Is Nothing Then
         Trace.TraceError("Registering failed")
         MyBase.Completed(sender, e)
         server.RaiseRegistered(Nothing, Nothing)
         Return
      End If
      Dim token As String = CStr(e.Result)
      Trace.TraceInformation("Registering completed")
      server.RaiseRegistered(token, Nothing)
      MyBase.Completed(sender, e)
   End Sub

   Public Overrides Function Equals(obj As Object) As Boolean
      If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
         Return False
      End If
      Return True
   End Function

End Class
