' Uploads pending pictures to the server one at a time. StartJob looks at candidates inside a
' transaction. It clears deleted or missing pictures, starts the worker for the first uploadable
' one, or starts a refresh when none is left. DoWork uploads either the original file or a resized
' copy within the sync pixel limit. Completed sets the picture row's upload state from the result.
Imports System.ComponentModel
Friend Class UploadPictureJob
   Inherits ServerJob
   Private bild As Bild

   Private ReadOnly kochbuchBilderPfad As String
   Private ReadOnly kochbuchBilderThumbPfad As String
   Public Sub New(server As KochbuchServer.KochbuchServerInnerAccess, kdata As KochbuchData, kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String)
      ' Requires login and uses priority 4.
      MyBase.New(server, kdata, True, 4)
      Me.kochbuchBilderPfad = kochbuchBilderPfad
      Me.kochbuchBilderThumbPfad = kochbuchBilderThumbPfad
   End Sub

   Public Overrides Sub StartJob()
      Trace.TraceInformation("Prepare upload of pictures")
      ' When pushing is disabled, nothing is uploaded and no refresh is started.
      If server.pub.PushDisabled Then
         Trace.TraceInformation("Syncro has expired")
         Return
      End If
      Using trans = server.db.BeginTransaction()
         Do
            ' Only one candidate is fetched per pass. The loop runs until a picture is chosen or
            ' none is returned.
            Dim bilder = server.db.GetBilder(False, True, 1)
            If bilder.Count = 0 Then
               Trace.TraceInformation("Prepare upload of pictures completed")
               server.pub.StartRefresh()
               Exit Do
            End If
            ' An empty hash clears both server flags and resets LastChanged to tick 0 instead of
            ' uploading.
            If String.IsNullOrEmpty(bilder(0).Hash) Then
               'Bild wurde gelöscht
               bilder(0).NeedUpload = BildServerState.Normal
               bilder(0).NeedDownload = BildServerState.Normal
               bilder(0).LastChanged = New Date(0, DateTimeKind.Utc)
               server.db.UpdateBild(bilder(0))
            ElseIf Not IO.File.Exists(IO.Path.Combine(kochbuchBilderPfad, bilder(0).Dateiname)) Then
               'Sollte eigentlich nicht auftreten
               bilder(0).NeedUpload = BildServerState.Normal
               server.db.UpdateBild(bilder(0))
            Else
               bild = bilder(0)
               Trace.TraceInformation("Found picture that needs upload: ""{0}""", bild.Dateiname)
               ' The worker starts while the transaction is still open; it is committed after the
               ' loop.
               MyBase.StartJob()
               server.pub.UploadPicture()
            End If
         Loop Until bild IsNot Nothing
         trans.Commit()
      End Using

   End Sub


   Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
      Trace.TraceInformation("Start upload of picture: ""{0}""", bild.Dateiname)
      If e.Cancel Then
         Return
      End If
      Dim dn = IO.Path.Combine(kochbuchBilderPfad, bild.Dateiname)
      ' The picture is disposed at the end, so its file is not kept locked.
      Using im = Drawing.Image.FromFile(dn)
         ' When the size must shrink to fit MaximumImagePixels, a compressed copy at quality 90 is
         ' written to the thumbnail folder and uploaded with the thumbnail flag. Otherwise the
         ' original file is sent.
         Dim ts = ThumbnailImageCreator.FitSizeInPixels(im.Size, kdata.Sync.MaximumImagePixels)
         If ts <> im.Size Then
            Dim tbildName = IO.Path.Combine(kochbuchBilderThumbPfad, bild.Dateiname)
            IO.Directory.CreateDirectory(kochbuchBilderThumbPfad)
            ThumbnailImageCreator.CompressResizeImage(dn, tbildName, ts, 90, True)
            Trace.TraceInformation("Uploading thumbnail")
            e.Result = server.ServerAPI.uploadPicture(tbildName, bild.Hash, True, ts)
         Else
            e.Result = server.ServerAPI.uploadPicture(dn, bild.Hash, False, ts)
         End If
      End Using
   End Sub

   ''' <summary>
   ''' The picture row is looked up again by file name, because it may have been deleted meanwhile.
   ''' </summary>
   Protected Overrides Sub Completed(sender As Object, e As RunWorkerCompletedEventArgs)
      If CheckError(e.Error) Then
         Trace.TraceError("Error occured while uploading picture: {0}", e.Error.Message)
         Dim bnew = server.db.GetBild(bild.Dateiname)
         If bnew IsNot Nothing Then
            bnew.NeedUpload = BildServerState.Failed
            server.db.UpdateBild(bnew)
         End If
         MyBase.Completed(sender, e)
         Return
      End If
      If IsCancelled OrElse e.Cancelled Then
         Trace.TraceInformation("Picture upload cancelled")
         MyBase.Completed(sender, e)
         Return
      End If
      ' CBool(Nothing) is False, so a missing result also counts as not uploaded.
      If CBool(e.Result) = False Then
         Trace.TraceInformation("Picture not uploaded")
         Dim bnew = server.db.GetBild(bild.Dateiname)
         If bnew IsNot Nothing Then
            Dim foundRezept As Boolean = False
            For Each x In kdata.Rezepte

               ' Only the first recipe that uses the picture is marked Modified, and the picture
               ' is marked Failed. A picture used by no recipe is deleted from the database.
               If x.Value.Bilder.Contains(bild.Dateiname) Then
                  x.Value.Modified = True
                  foundRezept = True
                  Exit For
               End If
            Next
            If foundRezept Then
               bnew.NeedUpload = BildServerState.Failed
               server.db.UpdateBild(bnew)
            Else
               server.db.DeleteBild(bnew)
               Trace.TraceInformation("Removed picture from db, not assigned to any recipe")
            End If
         End If
         MyBase.Completed(sender, e)
         Return
      End If

      Trace.TraceInformation("Picture ""{0}"" uploaded", bild.Dateiname)
      Dim uploadedBild = server.db.GetBild(bild.Dateiname)
      If uploadedBild IsNot Nothing Then
         uploadedBild.NeedUpload = BildServerState.Normal
         server.db.UpdateBild(uploadedBild)
      End If
      server.RaiseUploadedPicture()
      MyBase.Completed(sender, e)

   End Sub

   ''' <summary>
   ''' Any two UploadPictureJob instances compare equal, whatever picture they hold.
   ''' </summary>
   Public Overrides Function Equals(obj As Object) As Boolean
      If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
         Return False
      End If
      Return True
   End Function

End Class
