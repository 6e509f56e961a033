Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Scales pictures to fit a size, keeping their aspect ratio and never enlarging them, and writes
''' them as JPEG.
''' </summary>
Public Class ThumbnailImageCreator

    Public Shared Sub CompressJPEG(ByVal image As Image, ByVal file As String, ByVal quality As Integer)
        image.Save(file, GetJpegCodec(), GetQualityParameter(quality))
    End Sub

    ''' <summary>
    ''' The picture fitted into size (Size.Empty keeps its size) as a JPEG stream at position 0.
    ''' </summary>
    Public Shared Function CompressResizeImage(ByVal file As String, ByVal size As Size, ByVal quality As Integer) As Stream
        Dim result As New MemoryStream()
        Using original As Image = Image.FromFile(file)
            Dim newSize As Size = original.Size
            If Not size.IsEmpty Then newSize = FitSizeInSize(original.Size, size)
            Using scaled As New Bitmap(newSize.Width, newSize.Height, PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(scaled)
                    g.Clear(Color.White)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(original, 0, 0, newSize.Width, newSize.Height)
                End Using
                scaled.Save(result, GetJpegCodec(), GetQualityParameter(quality))
            End Using
        End Using
        result.Position = 0
        Return result
    End Function

    ''' <summary>
    ''' Writes the fitted JPEG to target; an existing target is only replaced when overwrite is set.
    ''' </summary>
    Public Shared Sub CompressResizeImage(ByVal file As String, ByVal target As String, ByVal size As Size, ByVal quality As Integer, ByVal overwrite As Boolean)
        If Not overwrite AndAlso IO.File.Exists(target) Then Return
        Using jpeg = CompressResizeImage(file, size, quality)
            Using out As New FileStream(target, FileMode.Create, FileAccess.Write)
                jpeg.CopyTo(out)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The largest size with the aspect ratio of size that fits into maxSize, but never larger than
    ''' size itself.
    ''' </summary>
    Public Shared Function FitSizeInSize(ByVal size As Size, ByVal maxSize As Size) As Size
        Dim factor As Double = Math.Min(maxSize.Width / size.Width, maxSize.Height / size.Height)
        If factor >= 1 Then Return size
        Return New Size(Math.Max(1, CInt(Math.Floor(size.Width * factor))), Math.Max(1, CInt(Math.Floor(size.Height * factor))))
    End Function

    ''' <summary>
    ''' The largest size with the aspect ratio of size whose width × height is at most maxPixels; a
    ''' size already within comes back unchanged.
    ''' </summary>
    Public Shared Function FitSizeInPixels(ByVal size As Size, ByVal maxPixels As Long) As Size
        If GetNumberOfPixels(size) <= maxPixels Then Return size
        Dim factor As Double = Math.Sqrt(maxPixels / GetNumberOfPixels(size))
        Return New Size(Math.Max(1, CInt(Math.Floor(size.Width * factor))), Math.Max(1, CInt(Math.Floor(size.Height * factor))))
    End Function

    Public Shared Function GetNumberOfPixels(ByVal size As Size) As Long
        Return CLng(size.Width) * size.Height
    End Function

    Private Shared Function GetJpegCodec() As ImageCodecInfo
        Return ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
    End Function

    Private Shared Function GetQualityParameter(ByVal quality As Integer) As EncoderParameters
        Dim parameters As New EncoderParameters(1)
        parameters.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
        Return parameters
    End Function
End Class
