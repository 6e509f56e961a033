' Keeps the cookbook file and its menu file open and reports whether they could be opened for
' writing. Init stores the paths, configures a FileSystemWatcher and a one-second timer, then
' opens the streams. Every open attempt raises ReloadRequired, and on the first call or when the
' write state flips it also raises SchreibgeschütztChange, so handlers attached after Init miss
' those first events. While read-only, each file write restarts the timer, so a burst of writes
' yields one ReloadRequired a second after the last.
Imports System.IO
Imports System.Timers

''' <summary>
''' Carries a translated message while keeping the original exception as InnerException.
''' </summary>
Public Class OpenFileException
    Inherits Exception

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

Public Class KochbuchFileWatcher
    Implements IDisposable

    Dim WithEvents fswKochbuchDatei As FileSystemWatcher
    Dim firstStart As Boolean = True
    Private WithEvents tmrReloadRequired As New Timers.Timer
    Private kochbuchDateiPfad, kochbuchMenüsPfad As String
    Private disposedValue As Boolean

    Public Sub Init(ByVal schreibgeschützt As Boolean, ByVal kochbuchDateiPfad As String, ByVal kochbuchMenüsPfad As String, ByVal synchronizingObject As ComponentModel.ISynchronizeInvoke)
        Me.kochbuchDateiPfad = kochbuchDateiPfad
        Me.kochbuchMenüsPfad = kochbuchMenüsPfad
        fswKochbuchDatei = New FileSystemWatcher
        With fswKochbuchDatei
            ' Path and Filter are set later, only when the watcher is switched on in read-only
            ' mode.
            .NotifyFilter = NotifyFilters.LastWrite
            .SynchronizingObject = synchronizingObject
        End With
        tmrReloadRequired.SynchronizingObject = synchronizingObject
        tmrReloadRequired.Interval = 1000

        DateiStreamsÖffnen(schreibgeschützt)
    End Sub

    Private Sub fswKochbuchDatei_Changed(sender As Object, e As FileSystemEventArgs) Handles fswKochbuchDatei.Changed
        tmrReloadRequired.Stop()
        tmrReloadRequired.Start()
    End Sub

    Private Sub tmrReloadRequired_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrReloadRequired.Elapsed
        ' The timer repeats by default; stopping it here makes each reload fire once.
        tmrReloadRequired.Stop()
        RaiseEvent ReloadRequired()
    End Sub

    Dim sSchreibgeschützt As Boolean = False
    Private Sub SchreibgeschütztChanged()
        ' Watching only matters in read-only mode, where another process may be writing the file;
        ' a path the watcher rejects is ignored.
        If sSchreibgeschützt Then
            Try
                fswKochbuchDatei.Path = Path.GetDirectoryName(kochbuchDateiPfad)
            Catch
            End Try
            fswKochbuchDatei.Filter = Path.GetFileName(kochbuchDateiPfad)
            fswKochbuchDatei.EnableRaisingEvents = True
        Else
            fswKochbuchDatei.EnableRaisingEvents = False
        End If
        RaiseEvent SchreibgeschütztChange(sSchreibgeschützt)
    End Sub
    Public ReadOnly Property Schreibgeschützt As Boolean
        Get
            Return sSchreibgeschützt
        End Get
    End Property

    Public Event SchreibgeschütztChange(ByVal Schreibgeschützt As Boolean)
    Public Event ReloadRequired()

    Dim kKochbuchDateiStream As FileStream
    ''' <summary>
    ''' Reading Length probes both streams: if either is closed or the menu stream is missing, both
    ''' are disposed and Nothing is returned, so callers get a stream only while both files are
    ''' usable.
    ''' </summary>
    Friend ReadOnly Property KochbuchDateiStream As FileStream
        Get
            If kKochbuchDateiStream IsNot Nothing Then
                Try
                    Dim test = kKochbuchDateiStream.Length
                    test = MenüDateiStream.Length
                    Return kKochbuchDateiStream
                Catch
                    kKochbuchDateiStream.Dispose()
                    kKochbuchDateiStream = Nothing
                    If MenüDateiStream IsNot Nothing Then MenüDateiStream.Dispose()
                    MenüDateiStream = Nothing
                End Try
            End If
            Return Nothing
        End Get
    End Property
    Friend MenüDateiStream As FileStream
    Friend Sub Reload(ByVal schreibgeschützt As Boolean)
        ' After a fallback to read-only, each request for write access tries again.
        If kKochbuchDateiStream Is Nothing OrElse Me.sSchreibgeschützt <> schreibgeschützt Then
            DateiStreamsÖffnen(schreibgeschützt)
        End If
    End Sub

    ''' <summary>
    ''' Closes held streams, tries write mode for both files, then falls back to read-only; the
    ''' Finally block also runs on the early Return and when an exception escapes.
    ''' </summary>
    Private Sub DateiStreamsÖffnen(ByVal schreibgeschützt As Boolean)
        If kKochbuchDateiStream IsNot Nothing Then kKochbuchDateiStream.Close()
        If MenüDateiStream IsNot Nothing Then MenüDateiStream.Close()
        Try
            If Not schreibgeschützt Then
                Try
                    'Try open in write mode
                    kKochbuchDateiStream = New FileStream(kochbuchDateiPfad, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read) 'Open for read-write, others can read
                    MenüDateiStream = New FileStream(kochbuchMenüsPfad, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
                    Return
                Catch
                    ' If either write open fails, both are dropped, so the two files never end up
                    ' opened in different modes.
                    If kKochbuchDateiStream IsNot Nothing Then kKochbuchDateiStream.Close()
                    kKochbuchDateiStream = Nothing
                    MenüDateiStream = Nothing
                End Try
            End If

            Try
                ' Read-only mode needs existing files and shares ReadWrite so a process holding
                ' them for writing is not blocked.
                kKochbuchDateiStream = New FileStream(kochbuchDateiPfad, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch ex As Exception
                kKochbuchDateiStream = Nothing
                MenüDateiStream = Nothing
                Throw New OpenFileException(KochbuchManager.Übersetzen.Translate("FehlerÖffnen", ex.Message), ex)
            End Try

            Try
                MenüDateiStream = New FileStream(kochbuchMenüsPfad, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch ex As Exception
                MenüDateiStream = Nothing
                Throw New OpenFileException(KochbuchManager.Übersetzen.Translate("FehlerÖffnen", ex.Message), ex)
            End Try
        Finally
            ' A failed open counts as read-only; an exception from the read-only attempts still
            ' reports read-only and still raises ReloadRequired.
            Dim tempSchreibgeschütztState As Boolean = (kKochbuchDateiStream Is Nothing OrElse Not kKochbuchDateiStream.CanWrite)
            If tempSchreibgeschütztState <> sSchreibgeschützt Or firstStart Then
                firstStart = False
                sSchreibgeschützt = tempSchreibgeschütztState
                SchreibgeschütztChanged()
            End If

            RaiseEvent ReloadRequired()
        End Try
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                fswKochbuchDatei.Dispose()
                tmrReloadRequired.Dispose()
                If kKochbuchDateiStream IsNot Nothing Then kKochbuchDateiStream.Dispose()
                If MenüDateiStream IsNot Nothing Then MenüDateiStream.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
