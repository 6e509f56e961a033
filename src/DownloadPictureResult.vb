' Holds a downloaded picture stream and whether the server sent a thumbnail.
Imports System.IO

Public Class DownloadPictureResult
    Public imageStream As Stream
    Public thumbnail As Boolean
    Public Sub New(imageStream As stream, thumbnail As Boolean)
        Me.imageStream = imageStream
        Me.thumbnail = thumbnail
    End Sub
End Class
