''' <summary>
''' Three-way merges recipe and category records, combining each field of a common original, a local
''' copy and a server copy through the Merge helpers into a new object. The identifier comes from
''' the original and the Key from the local copy. Numeric fields are merged as strings and converted
''' back, falling back to the local value when that fails. RezeptConflict identifies a conflict by
''' recipe Uid and origin version, and RezeptConflictUser adds the three recipe versions to that
''' identity.
''' </summary>
Public Class MergeRezept

    Public Shared Function MergeRezept(rezeptOriginal As Rezept, rezeptLokal As Rezept, rezeptServer As Rezept, Optional conflictAsText As Boolean = False) As Rezept
        Dim rezeptResult As New Rezept

        rezeptResult.uUid = rezeptOriginal.Uid
        rezeptResult.Key = rezeptLokal.Key
        rezeptResult.Name = Merge.MergeSingleLine(rezeptOriginal.Name, rezeptLokal.Name, rezeptServer.Name, conflictAsText)
        rezeptResult.Zutaten = Merge.MergeText(rezeptOriginal.Zutaten, rezeptLokal.Zutaten, rezeptServer.Zutaten, conflictAsText)
        rezeptResult.Zubereitung = Merge.MergeText(rezeptOriginal.Zubereitung, rezeptLokal.Zubereitung, rezeptServer.Zubereitung, conflictAsText)
        rezeptResult.Anmerkung = Merge.MergeSingleLine(rezeptOriginal.Anmerkung, rezeptLokal.Anmerkung, rezeptServer.Anmerkung, conflictAsText)
        rezeptResult.Quelle = Merge.MergeSingleLine(rezeptOriginal.Quelle, rezeptLokal.Quelle, rezeptServer.Quelle, conflictAsText)
        rezeptResult.Personenzahl = Merge.MergeSingleLine(rezeptOriginal.Personenzahl, rezeptLokal.Personenzahl, rezeptServer.Personenzahl, conflictAsText)
        rezeptResult.Kochzeit = Merge.MergeSingleLine(rezeptOriginal.Kochzeit, rezeptLokal.Kochzeit, rezeptServer.Kochzeit, conflictAsText)
        rezeptResult.Zubereitungszeit = Merge.MergeSingleLine(rezeptOriginal.Zubereitungszeit, rezeptLokal.Zubereitungszeit, rezeptServer.Zubereitungszeit, conflictAsText)

        ' If the merge throws or returns text that CInt cannot convert, the Catch keeps the local
        ' rating.
        Try
            rezeptResult.Bewertung = CInt(Merge.MergeText(CStr(rezeptOriginal.Bewertung), CStr(rezeptLokal.Bewertung), CStr(rezeptServer.Bewertung), False))
        Catch
            rezeptResult.Bewertung = rezeptLokal.Bewertung
        End Try

        Try
            ' Here conflictAsText is passed through, so any conflict text that cannot be read as
            ' an integer ends in the Catch and keeps the local value.
            rezeptResult.Schwierigkeitsgrad = CInt(Merge.MergeText(CStr(rezeptOriginal.Schwierigkeitsgrad), CStr(rezeptLokal.Schwierigkeitsgrad), CStr(rezeptServer.Schwierigkeitsgrad), conflictAsText))
        Catch
            rezeptResult.Schwierigkeitsgrad = rezeptLokal.Schwierigkeitsgrad
        End Try

        ' A category from the original survives only if both sides still have it, so a removal on
        ' either side wins. Example: original {1,2}, local {1,3}, server {1,2,4} keeps 1 here and
        ' drops 2.
        For Each index In rezeptOriginal.Kategorien
            If rezeptLokal.Kategorien.Contains(index) AndAlso rezeptServer.Kategorien.Contains(index) Then
                rezeptResult.Kategorien.Add(index)
            End If
        Next

        ' Categories absent from the original count as additions and are taken from either side
        ' without duplicates, so the example above ends as {1,3,4}.
        For Each index In rezeptLokal.Kategorien
            If Not rezeptOriginal.Kategorien.Contains(index) AndAlso Not rezeptResult.Kategorien.Contains(index) Then
                rezeptResult.Kategorien.Add(index)
            End If
        Next

        For Each index In rezeptServer.Kategorien
            If Not rezeptOriginal.Kategorien.Contains(index) AndAlso Not rezeptResult.Kategorien.Contains(index) Then
                rezeptResult.Kategorien.Add(index)
            End If
        Next

        rezeptResult.Bilder.AddRange(Merge.MergeLists(rezeptOriginal.Bilder, rezeptLokal.Bilder, rezeptServer.Bilder))

        Return rezeptResult

    End Function

    Public Shared Function MergeKategorie(kategorieOriginal As Kategorie, kategorieLokal As Kategorie, kategorieServer As Kategorie) As Kategorie

        Dim ret As New Kategorie

        ret.Uid = kategorieOriginal.Uid
        ret.Key = kategorieLokal.Key

        Try
            ' Only a successful merge is trimmed; on a MergeException the local name is kept as it
            ' is.
            ret.Name = Merge.MergeSingleLine(kategorieOriginal.Name, kategorieLokal.Name, kategorieServer.Name, False).Trim
        Catch ex As MergeException
            ret.Name = kategorieLokal.Name
        End Try

        Try
            ret.Beschreibung = Merge.MergeSingleLine(kategorieOriginal.Beschreibung, kategorieLokal.Beschreibung, kategorieServer.Beschreibung, False).Trim
        Catch ex As MergeException
            ret.Beschreibung = kategorieLokal.Beschreibung
        End Try


        Return ret

    End Function

End Class

Public Class RezeptConflict

    Public Property Uid As Long
    Public Property VersionOrigin As Long

    ''' <summary>
    ''' Together, uid and versionOrigin identify a conflict.
    ''' </summary>
    Public Sub New(uid As Long, versionOrigin As Long)
        Me.Uid = uid
        Me.VersionOrigin = versionOrigin
    End Sub

    ''' <summary>
    ''' Copies the identity of an existing conflict, so a subclass can be built from a plain
    ''' RezeptConflict.
    ''' </summary>
    Public Sub New(rc As RezeptConflict)
        Uid = rc.Uid
        VersionOrigin = rc.VersionOrigin
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Comparing GetType makes a RezeptConflictUser never equal to a plain RezeptConflict, even
        ' when Uid and VersionOrigin match.
        If obj Is Nothing OrElse Not Me.GetType Is obj.GetType Then
            Return False
        End If

        Dim ret As RezeptConflict = CType(obj, RezeptConflict)

        Return (ret.Uid = Uid) AndAlso (ret.VersionOrigin = VersionOrigin)
    End Function

End Class

Public Class RezeptConflictUser
    Inherits RezeptConflict

    Public Property rezeptLokal As Rezept
    Public Property rezeptRemote As Rezept
    Public Property rezeptOrigin As Rezept

    ''' <summary>
    ''' Only the identity is copied; the three recipe properties stay Nothing until they are
    ''' assigned.
    ''' </summary>
    Public Sub New(rc As RezeptConflict)
        MyBase.New(rc)
    End Sub

End Class
