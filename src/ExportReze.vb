' Exports recipes in the program's own format, written by SpeicherKochbuch.Speichern, optionally
' with all menus and the recipes' pictures. Export chooses between loose files and one zip archive
' and records ExportDatei afterward. Exportieren writes the recipe file, a .mnu file beside it and
' a "<name> RezepteBilder" folder with a thumb subfolder. ExportierenZip puts the same names into
' zip entries. Both serialize into a MemoryStream first and wrap failures in
' SaveKochbuchException.
Imports System.IO
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Zip

Public Class ExportReze
    Inherits Export
    Public Sub New(ByVal kochbuch As KochbuchData, ByVal AuswahlRezepte As ICollection(Of Rezept), ByVal kochbuchBilderPfad As String, ByVal kochbuchBilderThumbPfad As String)
        MyBase.New(kochbuch, AuswahlRezepte, kochbuchBilderPfad, kochbuchBilderThumbPfad)
    End Sub

    Public Sub Export(ByVal RezepteDatei As String, ByVal ExportMenüs As Boolean, ByVal ExportBilder As Boolean, ByVal Größe As Size, ByVal Qualität As Integer, ByVal ZipFile As Boolean)
        If ZipFile Then
            ExportierenZip(RezepteDatei, ExportMenüs, AuswahlRezepte, ExportBilder, Größe, Qualität)
        Else
            Exportieren(RezepteDatei, ExportMenüs, AuswahlRezepte, ExportBilder, Größe, Qualität)
        End If
        ' Reached only when the export did not throw, so ExportDatei names a finished file.
        MyBase.ExportDatei = RezepteDatei
    End Sub

    Private Sub Exportieren(ByVal RezepteDatei As String, ByVal ExportMenüs As Boolean, ByRef ExportRezepte As ICollection(Of Rezept), ByVal ExportBilder As Boolean, ByVal Größe As Size, ByVal Qualität As Integer)
        ' Rezepte exportieren (XML-Datei)
        Using reze As New MemoryStream
            ' The recipes are serialized before the target file is opened, so a failing Speichern
            ' leaves an existing file untouched.
            SpeicherKochbuch.Speichern(ExportRezepte, Kochbuch, True, reze)
            Try
                Using Datei As New FileStream(RezepteDatei, FileMode.Create, FileAccess.Write)
                    Dim buffer() As Byte = reze.ToArray()
                    Datei.Write(buffer, 0, buffer.Length)
                    Datei.SetLength(Datei.Position)
                End Using
            Catch ex As Exception
                Throw New SaveKochbuchException(ex.Message, ex)
            End Try
        End Using

        ' Menüs exportieren (XML-Datei)
        If ExportMenüs Then
            Using menu As MemoryStream = New MemoryStream()
                SpeicherKochbuch.MenüSpeichern(menu, Kochbuch.Menüs)
                Try
                    ' The menu file takes the recipe file's folder and base name:
                    ' "C:\x\Meine.reze" gives "C:\x\Meine.mnu". Kochbuch.Menüs is passed whole,
                    ' independent of the recipe selection.
                    Using Datei As FileStream = New FileStream(System.IO.Path.GetDirectoryName(RezepteDatei) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(RezepteDatei) & ".mnu", FileMode.Create, FileAccess.Write)
                        Dim buffer() As Byte = menu.ToArray()
                        Datei.Write(buffer, 0, buffer.Length)
                        Datei.SetLength(Datei.Position)
                    End Using
                Catch ex As Exception
                    Throw New SaveKochbuchException(ex.Message, ex)
                End Try
            End Using
        End If

        ' Bilder exportieren
        If ExportBilder Then
            Try
                ' A selection of Nothing stands for every recipe of the cookbook.
                If ExportRezepte Is Nothing Then ExportRezepte = Me.Kochbuch.Rezepte.Values
                ' For "C:\x\Meine.reze", pictures go to "C:\x\Meine RezepteBilder" and its "thumb"
                ' subfolder. CreateDirectory does nothing when a folder already exists.
                Dim Pfad As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(RezepteDatei), System.IO.Path.GetFileNameWithoutExtension(RezepteDatei) & " RezepteBilder")
                Dim ThumbPfad As String = System.IO.Path.Combine(Pfad, "thumb")

                System.IO.Directory.CreateDirectory(Pfad)
                System.IO.Directory.CreateDirectory(ThumbPfad)
                For Each r As Rezept In ExportRezepte
                    For Each p As String In r.Bilder
                        Dim großesBild As Boolean = True
                        ' großesBild is passed in as True and may be changed by GetPicturePath.
                        ' After the call it chooses the main folder or the thumb folder as the
                        ' copy target.
                        Dim bildPfad As String = KochbuchData.GetPicturePath(p, großesBild, Me.kochbuchBilderPfad, Me.kochbuchBilderThumbPfad)
                        If bildPfad IsNot Nothing Then
                            ' A picture name already present in either folder is skipped. A
                            ' picture shared by several recipes is therefore written once, and
                            ' files left from an earlier export are not replaced.
                            If Not IO.File.Exists(IO.Path.Combine(Pfad, p)) AndAlso Not IO.File.Exists(IO.Path.Combine(ThumbPfad, p)) Then
                                If Qualität = -1 Then
                                    Try
                                        ' A failed copy is ignored, and the export goes on with
                                        ' the next picture.
                                        IO.File.Copy(bildPfad, IO.Path.Combine(If(großesBild, Pfad, ThumbPfad), p))
                                    Catch : End Try
                                Else
                                    ' Recompressed pictures always go into the main folder,
                                    ' whatever großesBild says.
                                    ThumbnailImageCreator.CompressResizeImage(bildPfad, System.IO.Path.Combine(Pfad, p), Größe, Qualität, True)
                                End If
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                ' Any other error stops the remaining pictures, and by then the recipe and menu
                ' files are already written.
                Throw New SaveKochbuchException(ex.Message, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes one zip whose entries mirror the loose-file layout, with "/" as path separator. Every
    ''' entry gets its Size before PutNextEntry and IsUnicodeText for its name. Its date is the
    ''' export time or, for pictures, the source file's last write time.
    ''' </summary>
    Private Sub ExportierenZip(ByVal ZipDatei As String, ByVal ExportMenüs As Boolean, ByRef ExportRezepte As ICollection(Of Rezept), ByVal ExportBilder As Boolean, ByVal Größe As Size, ByVal Qualität As Integer)
        Dim entry As ZipEntry
        Try
            Using zip = New ZipOutputStream(New IO.FileStream(ZipDatei, IO.FileMode.Create, IO.FileAccess.Write))
                ' Level 9 is the strongest deflate compression.
                zip.SetLevel(9)
                Dim reze() As Byte
                Using ms = New MemoryStream()
                    SpeicherKochbuch.Speichern(ExportRezepte, Kochbuch, True, ms)

                    ' The recipe entry is named after the zip, so "Meine.zip" holds "Meine.reze".
                    entry = New ZipEntry(System.IO.Path.GetFileNameWithoutExtension(ZipDatei) & ".reze")
                    entry.IsUnicodeText = True
                    entry.Comment = "Rezepte"
                    entry.DateTime = Date.Now
                    reze = ms.ToArray()
                    entry.Size = reze.Length
                    zip.PutNextEntry(entry)
                    zip.Write(reze, 0, reze.Length)
                End Using

                ' Menüs exportieren (XML-Datei)
                If ExportMenüs Then
                    Dim mnu() As Byte
                    Using ms = New MemoryStream()
                        SpeicherKochbuch.MenüSpeichern(ms, Kochbuch.Menüs)

                        entry = New ZipEntry(System.IO.Path.GetFileNameWithoutExtension(ZipDatei) & ".mnu")
                        entry.IsUnicodeText = True
                        entry.Comment = "Menüs"
                        entry.DateTime = Date.Now
                        mnu = ms.ToArray()
                        entry.Size = mnu.Length
                        zip.PutNextEntry(entry)
                        zip.Write(mnu, 0, mnu.Length)
                    End Using
                End If

                If ExportBilder Then
                    ' bilderExportiert holds the picture names already handled, so a picture used
                    ' by several recipes gives one entry. A name is added even when reading it
                    ' failed, so it is not tried again.
                    Dim bilderExportiert As New List(Of String)
                    If ExportRezepte Is Nothing Then ExportRezepte = Me.Kochbuch.Rezepte.Values
                    Dim Pfad As String = System.IO.Path.GetFileNameWithoutExtension(ZipDatei) & " RezepteBilder/"
                    Dim ThumbPfad As String = Pfad & "thumb/"
                    ' datB is one buffer reused for all pictures and grown only when a larger
                    ' picture comes, so reads and writes use readStream.Length. After a 500 KB
                    ' picture, a 200 KB one still uses the 500 KB buffer and writes only its first
                    ' 200 KB.
                    Dim datB() As Byte = New Byte() {}
                    Dim readStream As Stream
                    For Each r As Rezept In ExportRezepte
                        For Each p As String In r.Bilder
                            Dim großesBild As Boolean = True
                            Dim bildPfad As String = KochbuchData.GetPicturePath(p, großesBild, Me.kochbuchBilderPfad, Me.kochbuchBilderThumbPfad)
                            If bildPfad IsNot Nothing AndAlso bilderExportiert.IndexOf(p) <= -1 Then
                                Dim Zielpfad As String = Nothing
                                Try
                                    ' With quality -1, the original file keeps its main or thumb
                                    ' placement. Recompressed data always goes to the main folder.
                                    If Qualität = -1 Then
                                        If großesBild Then
                                            Zielpfad = Pfad
                                        Else
                                            Zielpfad = ThumbPfad
                                        End If
                                        readStream = IO.File.OpenRead(bildPfad)
                                    Else
                                        Zielpfad = Pfad
                                        readStream = ThumbnailImageCreator.CompressResizeImage(bildPfad, Größe, Qualität)
                                    End If
                                Catch
                                    ' A picture that cannot be opened or recompressed is left out
                                    ' without stopping the export.
                                    readStream = Nothing
                                End Try
                                If readStream IsNot Nothing Then
                                    ' Using closes the picture file also when writing the entry fails.
                                    Using readStream
                                        If datB.Length < readStream.Length Then datB = New Byte(readStream.Length - 1) {}
                                        readStream.Read(datB, 0, readStream.Length)
                                        entry = New ZipEntry(Zielpfad & p)
                                        entry.IsUnicodeText = True
                                        entry.DateTime = New System.IO.FileInfo(bildPfad).LastWriteTime
                                        entry.Size = readStream.Length
                                        zip.PutNextEntry(entry)
                                        zip.Write(datB, 0, readStream.Length)
                                    End Using
                                End If
                                bilderExportiert.Add(p)
                            End If
                        Next
                    Next
                End If
                ' Finish writes the zip's central directory, without which the archive cannot be
                ' read.
                zip.Finish()
                zip.Close()
            End Using
        Catch ex As Exception
            ' Any failure, from creating the file to writing an entry, is rethrown as
            ' SaveKochbuchException with the original as inner exception.
            Throw New SaveKochbuchException(ex.Message, ex)
        End Try
    End Sub
End Class
