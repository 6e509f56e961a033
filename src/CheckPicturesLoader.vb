''' <summary>
''' Looks on a background worker for files in the picture directory that no recipe uses, and
''' raises CheckPicturesFinished with their names and total size.
''' </summary>
Public Class CheckPicturesLoader
    Private checkPicturesWorker As System.ComponentModel.BackgroundWorker
    Private ReadOnly kochbuchBilderPfad As String

    Public Event CheckPicturesFinished(result As CheckPicturesResult)

    Public Sub New(kochbuchBilderPfad As String)
        Me.kochbuchBilderPfad = kochbuchBilderPfad
    End Sub

    Friend Sub CheckPictures(recipes As ICollection(Of Rezept))
        ' A check still running is dropped: its handlers are removed and a fresh worker takes over.
        If checkPicturesWorker IsNot Nothing Then
            checkPicturesWorker.CancelAsync()
            RemoveHandler checkPicturesWorker.DoWork, AddressOf CheckPicturesWorker_DoWork
            RemoveHandler checkPicturesWorker.RunWorkerCompleted, AddressOf CheckPicturesWorker_Completed
        End If
        checkPicturesWorker = New System.ComponentModel.BackgroundWorker
        checkPicturesWorker.WorkerSupportsCancellation = True
        AddHandler checkPicturesWorker.DoWork, AddressOf CheckPicturesWorker_DoWork
        AddHandler checkPicturesWorker.RunWorkerCompleted, AddressOf CheckPicturesWorker_Completed

        ' The names are collected here, so the worker never reads the recipes while they change.
        Dim genutzteBilder As New HashSet(Of String)
        For Each rezept As Rezept In recipes
            genutzteBilder.UnionWith(rezept.Bilder)
        Next
        checkPicturesWorker.RunWorkerAsync(genutzteBilder)
    End Sub

    Private Sub CheckPicturesWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim genutzteBilder As HashSet(Of String) = e.Argument
        Dim result As New CheckPicturesResult()

        ' A missing picture directory gives an empty set.
        If IO.Directory.Exists(kochbuchBilderPfad) Then
            For Each filePath As String In IO.Directory.GetFiles(kochbuchBilderPfad)
                Dim name = IO.Path.GetFileName(filePath)
                If KochbuchManager.HasValidPictureExtension(name) AndAlso Not genutzteBilder.Contains(name) Then
                    result.ungenutzteBilder.Add(name)
                    result.ungenutzteBilderSize += New IO.FileInfo(filePath).Length
                End If
            Next
        End If

        e.Result = result
    End Sub

    Private Sub CheckPicturesWorker_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            Trace.TraceError("Error occured while looking for unused pictures: {0}", e.Error.Message)
        ElseIf Not e.Cancelled Then
            RaiseEvent CheckPicturesFinished(DirectCast(e.Result, CheckPicturesResult))
        End If
    End Sub

    Public Class CheckPicturesResult
        Public ReadOnly ungenutzteBilder As ISet(Of String) = New HashSet(Of String)
        Public ungenutzteBilderSize As Long
    End Class
End Class
