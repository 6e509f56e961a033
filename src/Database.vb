Imports Mono.Data.Sqlite
Imports System.Text
Imports System.Data.Common

''' <summary>
''' Owns the single connection and releases it on Dispose. The lazily built commands in its fields
''' are created on that connection, so an instance stays tied to one opened file for its whole
''' lifetime.
''' </summary>
Public Class Database
    Implements IDisposable

    Private Const DATABASE_VERSION As Integer = 7
    Private Const TABLE_NAME_kategorien_cache As String = "kategorien_cache"
    Private Const TABLE_NAME_rezepte_kategorien_cache As String = "rezepte_kategorien_cache"
    Private Const TABLE_NAME_rezepte_cache As String = "rezepte_cache"
    Private Const TABLE_NAME_conflicted_rezepte As String = "conflicted_rezepte"
    Private Const TABLE_NAME_bilder As String = "bilder"
    Private Const TABLE_NAME_settings As String = "settings"
    ''' <summary>
    ''' Shared by every query in this class. It is already open and migrated when the constructor
    ''' returns, because openDB either succeeds fully or throws.
    ''' </summary>
    Private ReadOnly db As SqliteConnection
    ''' <summary>
    ''' Opening can throw: if the file's stored schema version is newer than DATABASE_VERSION, or if
    ''' any create, upgrade or vacuum step fails. In that case the helper closes the connection it
    ''' started.
    ''' </summary>
    Public Sub New(file As String)

        Dim helper As New SQLiteOpenHelper(file, DATABASE_VERSION)
        db = helper.openDB()
    End Sub

    ''' <summary>
    ''' Records a conflict only once per uid; version_remote always starts at -1. If a conflict for
    ''' the uid already exists, its stored version_origin is kept and the new versionOrigin is
    ''' ignored.
    ''' </summary>
    Public Sub AddConflictedRezept(uid As Long, versionOrigin As Long)
        Using transaction As SqliteTransaction = db.BeginTransaction()


            ' The existence check runs before the insert, inside the same transaction, so check
            ' and insert commit together.
            Dim conflictedRezept As RezeptConflict = GetRezeptConflict(uid)
            If conflictedRezept Is Nothing Then
                Dim sql As String = "INSERT INTO conflicted_rezepte (uid, version_origin, version_remote) VALUES (@uid, @version_origin, -1);"
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.Add("uid", DbType.Int64)
                cmd.Parameters.Add("version_origin", DbType.Int64)

                cmd.Prepare()

                cmd.Parameters("uid").Value = uid
                cmd.Parameters("version_origin").Value = versionOrigin

                cmd.ExecuteNonQuery()
            End If
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' With both flags False, every conflict is returned. Each flag adds a NOT EXISTS filter, and
    ''' when both are set they are joined with AND. Example, both True: "... cr WHERE NOT EXISTS
    ''' (... version = cr.version_origin) AND NOT EXISTS (... version = -1)". This keeps only
    ''' conflicts where neither the origin snapshot nor the working copy is cached.
    ''' </summary>
    Public Function GetConflicts(Optional onlyIfOriginMissingInCache As Boolean = False, Optional onlyIfRemoteMissingInCache As Boolean = False) As IList(Of RezeptConflict)
        Dim sql As String = "SELECT uid, version_origin FROM conflicted_rezepte cr"
        If (onlyIfOriginMissingInCache OrElse onlyIfRemoteMissingInCache) Then
            sql &= " WHERE "

            If (onlyIfOriginMissingInCache) Then
                sql &= "NOT EXISTS (SELECT * FROM rezepte_cache WHERE uid = cr.uid AND version = cr.version_origin)"
                ' The AND is only needed when the second filter will follow; otherwise the WHERE
                ' would end in a dangling AND.
                If (onlyIfRemoteMissingInCache) Then
                    sql &= " AND "
                End If
            End If

            If (onlyIfRemoteMissingInCache) Then
                sql &= "NOT EXISTS (SELECT * FROM rezepte_cache WHERE uid = cr.uid AND version = -1)"
            End If
        End If

        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = sql

        Using reader As SqliteDataReader = cmd.ExecuteReader()
            Dim conflicts As New List(Of RezeptConflict)
            While reader.Read()
                conflicts.Add(New RezeptConflict(reader.GetInt64(0), reader.GetInt64(1)))
            End While
            Return conflicts
        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when the uid has no conflict row. Because uid is the primary key of
    ''' conflicted_rezepte, at most one row can match.
    ''' </summary>
    Public Function GetRezeptConflict(uid As Long) As RezeptConflict
        Dim sql As String = "SELECT version_origin FROM conflicted_rezepte WHERE uid = @uid;"
        Dim cmd As SqliteCommand = db.CreateCommand()


        cmd.CommandText = sql

        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters("uid").Value = uid

        Using reader As SqliteDataReader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)
            If Not reader.Read() Then
                Return Nothing
            End If
            Return New RezeptConflict(uid, reader.GetInt64(0))
        End Using
    End Function

    ''' <summary>
    ''' Removes every cached version of the rezept, including the -1 working copy and all older
    ''' snapshots, together with all of its kategorie links. It does not touch conflicted_rezepte.
    ''' </summary>
    Public Sub RemoveRezeptFromCache(uid As Long)
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "DELETE FROM rezepte_cache WHERE uid=@uid;"
        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters("uid").Value = uid
        cmd.ExecuteNonQuery()

        ' The same command is reused: its text is replaced and a second parameter is added, so the
        ' earlier uid parameter is still attached but the new text does not reference it.
        cmd.CommandText = "DELETE FROM rezepte_kategorien_cache WHERE rezept_uid=@rezept_uid;"
        cmd.Parameters.Add("rezept_uid", DbType.Int64)
        cmd.Parameters("rezept_uid").Value = uid
        cmd.ExecuteNonQuery()
    End Sub

    Public Sub ResolveConflict(uid As Long)
        Dim sql As String = "DELETE FROM rezepte_cache WHERE uid = @uid AND version <> -1;" _
                          & "DELETE FROM conflicted_rezepte WHERE uid = @uid;"
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = sql
        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters("uid").Value = uid
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Lets callers group several of these calls into one transaction. The caller owns the returned
    ''' transaction and must commit or dispose it.
    ''' </summary>
    Public Function BeginTransaction() As SqliteTransaction
        Return db.BeginTransaction
    End Function

    ''' <summary>
    ''' Stores the rezept as the working copy (version -1) of the current sync version.
    ''' </summary>
    Public Sub AddRezeptToCache(rezept As RezeptUid)
        AddRezeptToCache(rezept, -1L)


    End Sub

    ''' <summary>
    ''' These commands are created and prepared on first use and then reused across calls, with only
    ''' their parameter values rebound. The object therefore keeps parameter state between calls,
    ''' and concurrent use from several threads would overwrite those values.
    ''' </summary>
    Private qRezeptCacheVersionExists As SqliteCommand = Nothing
    Private qInsertRezeptCache As SqliteCommand = Nothing
    Private qUpdateRezeptCache As SqliteCommand = Nothing

    Private qDeleteKategorienCache As SqliteCommand = Nothing

    Private qInsertRezeptKategorieCache As SqliteCommand = Nothing


    ''' <summary>
    ''' Upserts one version of a rezept and rebuilds its kategorie links for that version. The
    ''' version is stored exactly as given; unlike the readers, it is not mapped to -1. An existing
    ''' (uid, version) row is updated, its old links are deleted first and then re-inserted from
    ''' rezept.Kategorien. A new row is inserted with its links.
    ''' </summary>
    Public Sub AddRezeptToCache(rezept As RezeptUid, version As Long)

        If qRezeptCacheVersionExists Is Nothing Then
            qRezeptCacheVersionExists = db.CreateCommand()
            qRezeptCacheVersionExists.CommandText = "SELECT uid FROM rezepte_cache WHERE uid=@uid AND version=@version"

            qRezeptCacheVersionExists.Parameters.Add("uid", DbType.Int64)
            qRezeptCacheVersionExists.Parameters.Add("version", DbType.Int64)

            qRezeptCacheVersionExists.Prepare()
        End If

        qRezeptCacheVersionExists.Parameters("uid").Value = rezept.Uid
        qRezeptCacheVersionExists.Parameters("version").Value = version

        ' The probe runs, and its reader is closed, before the transaction begins. A row written
        ' by another caller between probe and insert would make the INSERT fail on the (uid,
        ' version) primary key.
        Dim versionExists As Boolean
        Using reader As SqliteDataReader = qRezeptCacheVersionExists.ExecuteReader()
            If reader.Read Then
                versionExists = True
            End If
        End Using
        If qInsertRezeptCache Is Nothing Then
            qInsertRezeptCache = db.CreateCommand()
            qInsertRezeptCache.CommandText = "INSERT INTO rezepte_cache (name, zutaten, zubereitung, anmerkung, quelle, zubereitungszeit, kochzeit, personenzahl, bewertung, schwierigkeitsgrad, bilder, uid, version) VALUES (@name, @zutaten, @zubereitung, @anmerkung, @quelle, @zubereitungszeit, @kochzeit, @personenzahl, @bewertung, @schwierigkeitsgrad, @bilder, @uid, @version);"
            qInsertRezeptCache.Parameters.Add("name", DbType.String)
            qInsertRezeptCache.Parameters.Add("zutaten", DbType.String)
            qInsertRezeptCache.Parameters.Add("zubereitung", DbType.String)
            qInsertRezeptCache.Parameters.Add("anmerkung", DbType.String)
            qInsertRezeptCache.Parameters.Add("quelle", DbType.String)
            qInsertRezeptCache.Parameters.Add("zubereitungszeit", DbType.String)
            qInsertRezeptCache.Parameters.Add("kochzeit", DbType.String)
            qInsertRezeptCache.Parameters.Add("personenzahl", DbType.String)
            qInsertRezeptCache.Parameters.Add("bewertung", DbType.Int32)
            qInsertRezeptCache.Parameters.Add("schwierigkeitsgrad", DbType.Int32)
            qInsertRezeptCache.Parameters.Add("bilder", DbType.String)
            qInsertRezeptCache.Parameters.Add("uid", DbType.Int64)
            qInsertRezeptCache.Parameters.Add("version", DbType.Int64)

            qInsertRezeptCache.Prepare()
        End If

        If qUpdateRezeptCache Is Nothing Then
            qUpdateRezeptCache = db.CreateCommand()
            qUpdateRezeptCache.CommandText = "UPDATE rezepte_cache SET name=@name, zutaten=@zutaten, zubereitung=@zubereitung, anmerkung=@anmerkung, quelle=@quelle, zubereitungszeit=@zubereitungszeit, kochzeit=@kochzeit, personenzahl=@personenzahl, bewertung=@bewertung, schwierigkeitsgrad=@schwierigkeitsgrad, bilder=@bilder WHERE uid=@uid AND version=@version;"
            qUpdateRezeptCache.Parameters.Add("name", DbType.String)
            qUpdateRezeptCache.Parameters.Add("zutaten", DbType.String)
            qUpdateRezeptCache.Parameters.Add("zubereitung", DbType.String)
            qUpdateRezeptCache.Parameters.Add("anmerkung", DbType.String)
            qUpdateRezeptCache.Parameters.Add("quelle", DbType.String)
            qUpdateRezeptCache.Parameters.Add("zubereitungszeit", DbType.String)
            qUpdateRezeptCache.Parameters.Add("kochzeit", DbType.String)
            qUpdateRezeptCache.Parameters.Add("personenzahl", DbType.String)
            qUpdateRezeptCache.Parameters.Add("bewertung", DbType.Int32)
            qUpdateRezeptCache.Parameters.Add("schwierigkeitsgrad", DbType.Int32)
            qUpdateRezeptCache.Parameters.Add("bilder", DbType.String)
            qUpdateRezeptCache.Parameters.Add("uid", DbType.Int64)
            qUpdateRezeptCache.Parameters.Add("version", DbType.Int64)

            qUpdateRezeptCache.Prepare()
        End If


        Using transaction As SqliteTransaction = db.BeginTransaction()

            ' Link rows are only deleted on the update path. On the insert path, the missing
            ' rezepte_cache row is taken to mean there are no links to clear.
            If versionExists Then
                If qDeleteKategorienCache Is Nothing Then
                    qDeleteKategorienCache = db.CreateCommand()
                    qDeleteKategorienCache.CommandText = "DELETE FROM rezepte_kategorien_cache WHERE version=@version AND rezept_uid=@rezept_uid;"

                    qDeleteKategorienCache.Parameters.Add("rezept_uid", DbType.Int64)
                    qDeleteKategorienCache.Parameters.Add("version", DbType.Int64)

                    qDeleteKategorienCache.Prepare()
                End If
                qDeleteKategorienCache.Parameters("rezept_uid").Value = rezept.Uid
                qDeleteKategorienCache.Parameters("version").Value = version
                qDeleteKategorienCache.ExecuteNonQuery()
            End If

            ' Both commands declare the same parameter names, so the value binding below works for
            ' either one.
            Dim insertCommand = If(versionExists, qUpdateRezeptCache, qInsertRezeptCache)

            insertCommand.Parameters("name").Value = rezept.Name
            insertCommand.Parameters("zutaten").Value = rezept.Zutaten
            insertCommand.Parameters("zubereitung").Value = rezept.Zubereitung
            insertCommand.Parameters("anmerkung").Value = rezept.Anmerkung
            insertCommand.Parameters("quelle").Value = rezept.Quelle
            insertCommand.Parameters("zubereitungszeit").Value = rezept.Zubereitungszeit
            insertCommand.Parameters("kochzeit").Value = rezept.Kochzeit
            insertCommand.Parameters("personenzahl").Value = rezept.Personenzahl
            insertCommand.Parameters("bewertung").Value = rezept.Bewertung
            insertCommand.Parameters("schwierigkeitsgrad").Value = rezept.Schwierigkeitsgrad
            ' Image names are joined with a trailing slash after each one. For example, {"a.jpg",
            ' "b.jpg"} becomes "a.jpg/b.jpg/" and an empty list becomes "". GetRezeptFromCache
            ' splits on "/" and drops empty entries, so both round-trip; a name that itself
            ' contains "/" would come back as several entries.
            Dim bilder As String = ""
            For Each bildName As String In rezept.Bilder
                bilder &= bildName & "/"
            Next
            insertCommand.Parameters("bilder").Value = bilder
            insertCommand.Parameters("uid").Value = rezept.Uid
            insertCommand.Parameters("version").Value = version
            insertCommand.ExecuteNonQuery()

            If qInsertRezeptKategorieCache Is Nothing Then
                qInsertRezeptKategorieCache = db.CreateCommand()
                qInsertRezeptKategorieCache.CommandText = "INSERT INTO rezepte_kategorien_cache (rezept_uid, version, kategorie_uid) VALUES (@rezept_uid, @version, @kategorie_uid);"

                qInsertRezeptKategorieCache.Parameters.Add("rezept_uid", DbType.Int64)
                qInsertRezeptKategorieCache.Parameters.Add("version", DbType.Int64)
                qInsertRezeptKategorieCache.Parameters.Add("kategorie_uid", DbType.Int64)

                qInsertRezeptKategorieCache.Prepare()
            End If

            ' rezepte_kategorien_cache has no unique key, so a uid repeated in rezept.Kategorien
            ' is stored twice; the reader removes such duplicates with SELECT DISTINCT.
            For Each kategorieUid As Long In rezept.Kategorien
                ' Values of -1 or below are skipped and never stored as links.
                If kategorieUid > -1 Then
                    qInsertRezeptKategorieCache.Parameters("rezept_uid").Value = rezept.Uid
                    qInsertRezeptKategorieCache.Parameters("version").Value = version
                    qInsertRezeptKategorieCache.Parameters("kategorie_uid").Value = kategorieUid

                    qInsertRezeptKategorieCache.ExecuteNonQuery()
                End If
            Next

            ' The delete, the upsert and the link inserts commit together. If any of them throws,
            ' the Using disposes the transaction uncommitted, so none of them take effect.
            transaction.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Reads the working copy (version -1).
    ''' </summary>
    Public Function GetRezeptFromCache(uid As Long) As RezeptUid
        Return GetRezeptFromCache(uid, -1)
    End Function

    ''' <summary>
    ''' Returns Nothing when no row exists for the pair. Example: with CurrentSyncVersion 5 in
    ''' settings, asking for version 5 reads the -1 row, while asking for version 4 reads the stored
    ''' snapshot with version 4.
    ''' </summary>
    Public Function GetRezeptFromCache(uid As Long, version As Long) As RezeptUid
        If version <> -1 AndAlso version = GetCurrentSyncVersion() Then
            version = -1
        End If

        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "SELECT name, zutaten, zubereitung, anmerkung, quelle, zubereitungszeit, kochzeit, personenzahl, bewertung, schwierigkeitsgrad, bilder, uid FROM rezepte_cache WHERE uid=@uid AND version=@version;"

        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters.Add("version", DbType.Int64)

        cmd.Parameters("uid").Value = uid
        cmd.Parameters("version").Value = version

        Using reader As SqliteDataReader = cmd.ExecuteReader()
            If reader.Read Then
                Dim rezept As New RezeptUid
                rezept.Name = reader.GetString(0)
                rezept.Zutaten = reader.GetString(1)
                rezept.Zubereitung = reader.GetString(2)
                rezept.Anmerkung = reader.GetString(3)
                rezept.Quelle = reader.GetString(4)
                rezept.Zubereitungszeit = reader.GetString(5)
                rezept.Kochzeit = reader.GetString(6)
                rezept.Personenzahl = reader.GetString(7)
                rezept.Bewertung = reader.GetInt32(8)
                rezept.Schwierigkeitsgrad = reader.GetInt32(9)
                ' Undoes the slash join from AddRezeptToCache; RemoveEmptyEntries discards the
                ' trailing empty piece.
                rezept.Bilder.AddRange(reader.GetString(10).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries))
                rezept.uUid = reader.GetInt64(11)
                ' The already-normalized version is passed on, and the callee's own normalization
                ' leaves -1 unchanged.
                rezept.Kategorien.AddRange(GetRezeptKategorienUidsFromCache(rezept.Uid, version))
                Return rezept
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns each linked kategorie uid once, in whatever order SQLite yields them. The list is
    ''' empty when the rezept has no links for that version.
    ''' </summary>
    Private Function GetRezeptKategorienUidsFromCache(rezeptId As Long, version As Long) As IList(Of Long)
        If version <> -1 AndAlso version = GetCurrentSyncVersion() Then
            version = -1
        End If

        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "SELECT DISTINCT kategorie_uid FROM rezepte_kategorien_cache WHERE rezept_uid=@rezept_uid AND version=@version;"

        cmd.Parameters.Add("rezept_uid", DbType.Int64)
        cmd.Parameters.Add("version", DbType.Int64)

        cmd.Parameters("rezept_uid").Value = rezeptId
        cmd.Parameters("version").Value = version

        Using reader As SqliteDataReader = cmd.ExecuteReader()
            Dim uids As New List(Of Long)

            While reader.Read
                uids.Add(reader.GetInt64(0))
            End While
            Return uids
        End Using

    End Function

    ''' <summary>
    ''' Moves the working copy to a new sync version. If fromVersion equals the stored
    ''' CurrentSyncVersion, the -1 rows are kept and now count as newVersion. Otherwise all -1 rows
    ''' are discarded from the three cache tables. Example: stored 5, call (5, 6) keeps them; call
    ''' (3, 6) deletes them. Explicit-version snapshots, bilder and conflicts are never touched.
    ''' </summary>
    Public Sub SetCurrentSyncVersion(fromVersion As Long, newVersion As Long)
        ' Before the first call, the stored version reads as 0, so fromVersion 0 also keeps the -1
        ' rows.
        If fromVersion <> GetCurrentSyncVersion() Then
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "DELETE FROM rezepte_cache WHERE version=-1;" _
                            & "DELETE FROM kategorien_cache WHERE version=-1;" _
                            & "DELETE FROM rezepte_kategorien_cache WHERE version=-1;"
            cmd.ExecuteNonQuery()
        End If

        Dim cmd2 As SqliteCommand = db.CreateCommand()

        ' Delete-then-insert replaces the key's row, since settings.key is the primary key and a
        ' plain INSERT would fail once the key exists. These statements are not wrapped in a
        ' transaction here.
        cmd2.CommandText = "DELETE FROM settings WHERE key=@key;" _
                         & "INSERT INTO settings (key, value) VALUES (@key, @value);"
        cmd2.Parameters.Add("key", DbType.String)
        cmd2.Parameters.Add("value", DbType.Int64)
        cmd2.Parameters("key").Value = "CurrentSyncVersion"
        cmd2.Parameters("value").Value = newVersion

        cmd2.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs a fresh query on every call, and every normalizing lookup calls it. It returns 0 when
    ''' the key is absent or its value is NULL.
    ''' </summary>
    Private Function GetCurrentSyncVersion() As Long
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "SELECT value FROM settings WHERE key=@key"

        cmd.Parameters.Add("key", DbType.String)
        cmd.Parameters("key").Value = "CurrentSyncVersion"
        Using reader As SqliteDataReader = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)
            If Not reader.Read OrElse reader.IsDBNull(0) Then
                Return 0
            Else
                Return reader.GetInt64(0)
            End If
        End Using

    End Function


    ''' <summary>
    ''' Both flags False returns every bild. Each True flag requires that column to equal 1. A limit
    ''' of -1 or below means no limit. Example: (True, False, 10) yields "... FROM bilder WHERE
    ''' need_download = 1 LIMIT 10". Row order is whatever SQLite returns.
    ''' </summary>
    Public Function GetBilder(shouldNeedDownload As Boolean, shouldNeedUpload As Boolean, Optional limit As Integer = -1) As List(Of Bild)
        Dim cmd As SqliteCommand = db.CreateCommand
        cmd.CommandText = "SELECT name, hash, last_changed, need_download, need_upload, is_thumb FROM bilder"
        ' The upload filter below joins with AND when this WHERE is present, and opens its own
        ' WHERE otherwise.
        If shouldNeedDownload Then
            cmd.CommandText &= " WHERE need_download = 1"
        End If
        If shouldNeedUpload Then
            If shouldNeedDownload Then
                cmd.CommandText &= " AND"
            Else
                cmd.CommandText &= " WHERE"
            End If
            cmd.CommandText &= " need_upload = 1"
        End If
        If limit > -1 Then
            cmd.CommandText &= " LIMIT " & limit
        End If
        Using reader As SqliteDataReader = cmd.ExecuteReader()
            Dim bilder As New List(Of Bild)
            While reader.Read()
                Dim geladenesBild As New Bild(reader.GetString(0))
                ' hash is the only nullable column in bilder. Reading it through GetString on NULL
                ' would fail, so a NULL leaves Hash at whatever the Bild constructor set.
                If TypeOf (reader(1)) IsNot DBNull Then
                    geladenesBild.Hash = reader.GetString(1)
                End If
                ' last_changed holds DateTime.ToBinary values written by AddBild and UpdateBild;
                ' FromBinary restores them together with their DateTimeKind.
                geladenesBild.LastChanged = DateTime.FromBinary(reader.GetInt64(2))
                geladenesBild.NeedDownload = reader.GetInt32(3)
                geladenesBild.NeedUpload = reader.GetInt32(4)
                ' is_thumb is stored as an integer, and any nonzero value reads as True.
                geladenesBild.IsThumb = reader.GetInt32(5) <> 0
                bilder.Add(geladenesBild)
            End While
            Return bilder
        End Using
    End Function

    ''' <summary>
    ''' Shared reader behind the two public GetBild lookups. The where text is pasted into the SQL
    ''' unchanged, while values arrive as the given parameters. Only the first row read is turned
    ''' into a Bild, and Nothing is returned when no row matches.
    ''' </summary>
    Private Function GetBild(where As String, ParamArray parameters() As SqliteParameter) As Bild
        Dim cmd As SqliteCommand = db.CreateCommand
        cmd.CommandText = "SELECT name, hash, last_changed, need_download, need_upload, is_thumb FROM bilder WHERE " & where & ";"
        cmd.Parameters.AddRange(parameters)
        Using reader As SqliteDataReader = cmd.ExecuteReader()
            If reader.Read Then
                Dim geladenesBild As New Bild(reader.GetString(0))
                If TypeOf (reader(1)) IsNot DBNull Then
                    geladenesBild.Hash = reader.GetString(1)
                End If
                geladenesBild.LastChanged = DateTime.FromBinary(reader.GetInt64(2))
                geladenesBild.NeedDownload = reader.GetInt32(3)
                geladenesBild.NeedUpload = reader.GetInt32(4)
                geladenesBild.IsThumb = reader.GetInt32(5) <> 0
                Return geladenesBild
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' name is the primary key, so at most one row matches.
    ''' </summary>
    Public Function GetBild(name As String) As Bild
        Return GetBild("name=@name", New SqliteParameter("name", DbType.String) With {.Value = name})
    End Function

    ''' <summary>
    ''' hash is not unique in the schema. When several bilder share a hash, the row returned is
    ''' whichever SQLite reads first.
    ''' </summary>
    Public Function GetBildWithHash(hash As String) As Bild
        Return GetBild("hash=@hash", New SqliteParameter("hash", DbType.String) With {.Value = hash})
    End Function

    ''' <summary>
    ''' Writes every column except the name, which serves as the key. If no row has that name,
    ''' nothing changes and no error is raised.
    ''' </summary>
    Public Sub UpdateBild(bild As Bild)
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "UPDATE bilder SET hash=@hash, last_changed=@last_changed, need_download=@need_download, need_upload=@need_upload, is_thumb=@is_thumb WHERE name=@name;"
        cmd.Parameters.Add("name", DbType.String)
        cmd.Parameters.Add("hash", DbType.String)
        cmd.Parameters.Add("last_changed", DbType.Int64)
        cmd.Parameters.Add("need_download", DbType.Int32)
        cmd.Parameters.Add("need_upload", DbType.Int32)
        cmd.Parameters.Add("is_thumb", DbType.Boolean)
        cmd.Parameters("name").Value = bild.Dateiname
        cmd.Parameters("hash").Value = bild.Hash
        cmd.Parameters("last_changed").Value = bild.LastChanged.ToBinary
        cmd.Parameters("need_download").Value = bild.NeedDownload
        cmd.Parameters("need_upload").Value = bild.NeedUpload
        cmd.Parameters("is_thumb").Value = bild.IsThumb
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Matches by Dateiname only; a missing name deletes nothing.
    ''' </summary>
    Public Sub DeleteBild(bild As Bild)
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "DELETE FROM bilder WHERE name=@name;"
        cmd.Parameters.Add("name", DbType.String)
        cmd.Parameters("name").Value = bild.Dateiname
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' name is the primary key, so adding a second bild with an existing Dateiname fails with a
    ''' constraint error.
    ''' </summary>
    Public Sub AddBild(bild As Bild)
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "INSERT INTO bilder (name, hash, last_changed, need_download, need_upload, is_thumb) VALUES (@name, @hash, @last_changed, @need_download, @need_upload, @is_thumb);"
        cmd.Parameters.Add("name", DbType.String)
        cmd.Parameters.Add("hash", DbType.String)
        cmd.Parameters.Add("last_changed", DbType.Int64)
        cmd.Parameters.Add("need_download", DbType.Int32)
        cmd.Parameters.Add("need_upload", DbType.Int32)
        cmd.Parameters.Add("is_thumb", DbType.Boolean)
        cmd.Parameters("name").Value = bild.Dateiname
        cmd.Parameters("hash").Value = bild.Hash
        cmd.Parameters("last_changed").Value = bild.LastChanged.ToBinary
        cmd.Parameters("need_download").Value = bild.NeedDownload
        cmd.Parameters("need_upload").Value = bild.NeedUpload
        cmd.Parameters("is_thumb").Value = bild.IsThumb
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Every bild whose need_download is 0 gets need_upload set to BildServerState.Needed; rows
    ''' still waiting for a download keep their upload flag.
    ''' </summary>
    Public Sub SetAllBilderNeedUpload()
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "UPDATE bilder SET need_upload=@need_upload WHERE need_download=0;"
        cmd.Parameters.Add("need_upload", DbType.Int32)
        cmd.Parameters("need_upload").Value = BildServerState.Needed
        cmd.ExecuteNonQuery()
    End Sub


    ''' <summary>
    ''' Reads the working copy (version -1).
    ''' </summary>
    Public Function GetKategorieFromCache(uid As Long) As Kategorie
        Return GetKategorieFromCache(uid, -1)
    End Function


    Public Function GetKategorieFromCache(uid As Long, version As Long) As Kategorie
        If version <> -1 AndAlso version = GetCurrentSyncVersion() Then
            version = -1
        End If

        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "SELECT name, beschreibung FROM kategorien_cache WHERE uid=@uid AND version=@version;"

        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters.Add("version", DbType.Int64)
        cmd.Parameters("uid").Value = uid
        cmd.Parameters("version").Value = version
        Using reader As SqliteDataReader = cmd.ExecuteReader()
            ' Rows created only by SetKategorienSequence carry an _index but a NULL name and
            ' beschreibung. Those read as Nothing here, exactly as if no row existed.
            If reader.Read AndAlso Not reader.IsDBNull(0) AndAlso Not reader.IsDBNull(1) Then
                Return New Kategorie With {.Uid = uid, .Name = reader.GetString(0), .Beschreibung = reader.GetString(1)}
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Prepared once on first use and reused, like the rezept commands above.
    ''' </summary>
    Private qKategorieInCache As SqliteCommand = Nothing
    Private Function IsKategorieInCache(kategorieUid As Long) As Boolean
        Return IsKategorieInCache(kategorieUid, -1L)
    End Function

    ''' <summary>
    ''' Returns True when a row exists for (uid, version), even if its name and beschreibung are
    ''' NULL.
    ''' </summary>
    Private Function IsKategorieInCache(kategorieUid As Long, version As Long) As Boolean
        If version <> -1 AndAlso version = GetCurrentSyncVersion() Then
            version = -1
        End If

        If qKategorieInCache Is Nothing Then
            qKategorieInCache = db.CreateCommand
            qKategorieInCache.CommandText = "SELECT uid FROM kategorien_cache WHERE uid=@uid AND version=@version"
            qKategorieInCache.Parameters.Add("uid", DbType.Int64)
            qKategorieInCache.Parameters.Add("version", DbType.Int64)

            qKategorieInCache.Prepare()
        End If
        qKategorieInCache.Parameters("uid").Value = kategorieUid
        qKategorieInCache.Parameters("version").Value = version

        Using reader As SqliteDataReader = qKategorieInCache.ExecuteReader()
            If reader.Read Then
                Return True
            Else
                Return False
            End If
        End Using


    End Function

    Private qInsertKategorieCache As SqliteCommand = Nothing
    Private qUpdateKategorieCache As SqliteCommand = Nothing

    ''' <summary>
    ''' Stores the kategorie as the working copy (version -1).
    ''' </summary>
    Public Sub AddKategorieToCache(kategorie As Kategorie)
        AddKategorieToCache(kategorie, -1L)
    End Sub

    ''' <summary>
    ''' Upserts the name and beschreibung of one kategorie version. The UPDATE leaves _index as it
    ''' was, and the INSERT path takes the column default of 0. IsKategorieInCache maps a version
    ''' equal to CurrentSyncVersion to -1, but the write below binds the version as given.
    ''' </summary>
    Public Sub AddKategorieToCache(kategorie As Kategorie, version As Long)

        If qInsertKategorieCache Is Nothing Then
            qInsertKategorieCache = db.CreateCommand()
            qInsertKategorieCache.CommandText = "INSERT INTO kategorien_cache (name, beschreibung, uid, version) VALUES (@name, @beschreibung, @uid, @version);"
            qInsertKategorieCache.Parameters.Add("name", DbType.String)
            qInsertKategorieCache.Parameters.Add("beschreibung", DbType.String)
            qInsertKategorieCache.Parameters.Add("uid", DbType.Int64)
            qInsertKategorieCache.Parameters.Add("version", DbType.Int64)

            qInsertKategorieCache.Prepare()
        End If

        If qUpdateKategorieCache Is Nothing Then
            qUpdateKategorieCache = db.CreateCommand()
            qUpdateKategorieCache.CommandText = "UPDATE kategorien_cache SET name=@name, beschreibung=@beschreibung WHERE uid=@uid AND version=@version;"
            qUpdateKategorieCache.Parameters.Add("name", DbType.String)
            qUpdateKategorieCache.Parameters.Add("beschreibung", DbType.String)
            qUpdateKategorieCache.Parameters.Add("uid", DbType.Int64)
            qUpdateKategorieCache.Parameters.Add("version", DbType.Int64)

            qUpdateKategorieCache.Prepare()
        End If

        Using transaction As SqliteTransaction = db.BeginTransaction()
            ' The probe runs inside the transaction, so the existence check and the write commit
            ' together.
            Dim cmd As SqliteCommand = If(IsKategorieInCache(kategorie.Uid, version), qUpdateKategorieCache, qInsertKategorieCache)
            cmd.Parameters("name").Value = kategorie.Name
            cmd.Parameters("beschreibung").Value = kategorie.Beschreibung
            cmd.Parameters("uid").Value = kategorie.Uid
            cmd.Parameters("version").Value = version
            cmd.ExecuteNonQuery()
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every version of the kategorie, including the working copy. Links to it in
    ''' rezepte_kategorien_cache are left in place.
    ''' </summary>
    Public Sub RemoveKategorieFromCache(uid As Long)
        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "DELETE FROM kategorien_cache WHERE uid=@uid;"
        cmd.Parameters.Add("uid", DbType.Int64)
        cmd.Parameters("uid").Value = uid

        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Applies the order to the working copy (version -1).
    ''' </summary>
    Public Sub SetKategorienSequence(sequence As IList(Of Long))
        SetKategorienSequence(sequence, -1L)
    End Sub

    ''' <summary>
    ''' Stores the order of sequence as _index 0, 1, 2 and so on. Example: {7, 3, 9} gives 7→0, 3→1,
    ''' 9→2. A kategorie that has no row yet gets a row carrying only the index, with NULL name and
    ''' beschreibung. If a uid repeats, the later position wins, because the second pass finds the
    ''' row and updates it.
    ''' </summary>
    Public Sub SetKategorienSequence(sequence As IList(Of Long), version As Long)
        ' An empty sequence leaves the table untouched. Without this check the NOT IN list below
        ' would be empty.
        If sequence.Count = 0 Then Return
        Dim qUpdateSequence As SqliteCommand = db.CreateCommand
        qUpdateSequence.CommandText = "UPDATE kategorien_cache SET _index = @index WHERE uid = @uid AND version = @version"
        qUpdateSequence.Parameters.Add("index", DbType.Int32)
        qUpdateSequence.Parameters.Add("uid", DbType.Int64)
        qUpdateSequence.Parameters.Add("version", DbType.Int64)
        qUpdateSequence.Prepare()

        Dim qInsertIntoSequence As SqliteCommand = db.CreateCommand()
        qInsertIntoSequence.CommandText = "INSERT INTO kategorien_cache (_index, uid, version) VALUES (@index, @uid, @version)"
        qInsertIntoSequence.Parameters.Add("index", DbType.Int32)
        qInsertIntoSequence.Parameters.Add("uid", DbType.Int64)
        qInsertIntoSequence.Parameters.Add("version", DbType.Int64)
        qInsertIntoSequence.Prepare()

        Dim removeOldCache As SqliteCommand = db.CreateCommand()
        ' The uids are Long values rendered as decimal text, so the IN list holds digits and
        ' optional minus signs only.
        Dim builder As New List(Of String)(sequence.Count)
        For Each uid As Long In sequence
            builder.Add(uid.ToString())
        Next
        ' Removes every kategorie row whose uid is absent from the sequence, across all versions
        ' and not just the given one. This delete runs before, and outside, the transaction below.
        removeOldCache.CommandText = "DELETE FROM kategorien_cache WHERE uid NOT IN (" & String.Join(",", builder.ToArray) & ")"
        removeOldCache.Prepare()
        removeOldCache.ExecuteNonQuery()

        ' index counts positions in the sequence, so it equals the zero-based place of each uid.
        Using transaction As SqliteTransaction = db.BeginTransaction()
            Dim index As Integer = 0
            For Each uid As Long In sequence
                Dim cmd As SqliteCommand = If(IsKategorieInCache(uid, version), qUpdateSequence, qInsertIntoSequence)
                cmd.Parameters("index").Value = index
                cmd.Parameters("uid").Value = uid
                cmd.Parameters("version").Value = version
                cmd.ExecuteNonQuery()
                index += 1
            Next
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns uids in ascending _index order; rows with equal _index come back in no defined
    ''' order. Rows added by AddKategorieToCache and never sequenced all keep _index 0.
    ''' </summary>
    Public Function GetKategorienSequence(version As Long) As IList(Of Long)
        If version <> -1 AndAlso version = GetCurrentSyncVersion() Then
            version = -1
        End If


        Dim cmd As SqliteCommand = db.CreateCommand()
        cmd.CommandText = "SELECT uid FROM kategorien_cache WHERE version = @version ORDER BY _index"
        cmd.Parameters.Add("version", DbType.Int64)
        cmd.Prepare()
        cmd.Parameters("version").Value = version
        Using reader As SqliteDataReader = cmd.ExecuteReader
            Dim kategorien As New List(Of Long)
            While reader.Read()
                kategorien.Add(reader.GetInt32(0))
            End While
            Return kategorien
        End Using
    End Function

    ''' <summary>
    ''' Creates, opens and closes a throwaway database in a temp file. Any failure to load or use
    ''' the SQLite provider therefore surfaces as an exception from this call. The temp file is
    ''' deleted afterwards.
    ''' </summary>
    Public Shared Sub CheckDatabaseDLLs()
        Dim bl As New SqliteConnectionStringBuilder
        bl.DataSource = IO.Path.GetTempFileName()

        Dim db As New SqliteConnection(bl.ConnectionString)
        db.Open()
        db.Close()

        IO.File.Delete(bl.DataSource)
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' So ermitteln Sie redundante Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The connection is only disposed on the explicit path. A finalizer call (disposing False)
        ' leaves the managed connection to its own cleanup.
        If Not Me.disposedValue Then
            If disposing Then
                Me.db.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Drops all six tables and recreates the current schema in one transaction, on the
    ''' already-open connection. This loses every cached rezept, kategorie, conflict, bild row and
    ''' the stored CurrentSyncVersion, which then reads as 0 again.
    ''' </summary>
    Public Sub Reset()
        SQLiteOpenHelper.recreate(db)
    End Sub

    Private Class SQLiteOpenHelper
        Private ReadOnly databaseFile As String
        Private ReadOnly databaseVersion As Integer

        Private openedDatabase As SqliteConnection = Nothing
        Public Sub New(databaseFile As String, databaseVersion As Integer)
            If (databaseVersion < 1) Then
                Throw New ArgumentOutOfRangeException("databaseVersion", databaseVersion,
                        "Database version must be >= 1")
            End If

            Me.databaseFile = databaseFile
            Me.databaseVersion = databaseVersion
        End Sub

        ''' <summary>
        ''' A second call on the same helper returns the cached connection while it is still open.
        ''' Otherwise it opens, migrates and compacts a new connection. On any exception that
        ''' connection is closed and not cached.
        ''' </summary>
        Public Function openDB() As SqliteConnection
            ' ConnectionState is a flags enum, so the bit test accepts any state that includes
            ' Open.
            If openedDatabase IsNot Nothing AndAlso (ConnectionState.Open And openedDatabase.State) = ConnectionState.Open Then
                Return openedDatabase
            End If

            ' Set only after every step has finished. The Finally block uses it to decide between
            ' caching the connection and closing it on the way out of an exception.
            Dim success As Boolean
            Dim db As SqliteConnection = Nothing
            Try

                Dim bl As New SqliteConnectionStringBuilder
                bl.DataSource = databaseFile
                db = New SqliteConnection(bl.ConnectionString)

                db.Open()

                ' A file that has just been created, or never had a version set, reports 0.
                Dim oldVersion As Integer = getVersion(db)

                ' Create, upgrade and setVersion share one transaction. A failure part-way leaves
                ' user_version at its old value, so the next open retries the same path.
                ' onDowngrade always throws, so a newer file is never opened.
                If (oldVersion <> databaseVersion) Then
                    Using transaction As SqliteTransaction = db.BeginTransaction()
                        If (oldVersion = 0) Then
                            onCreate(db)
                        ElseIf (oldVersion > databaseVersion) Then
                            onDowngrade(db, oldVersion, databaseVersion)
                        Else
                            onUpgrade(db, oldVersion, databaseVersion)
                        End If
                        ' Written inside the same transaction as the schema changes, so the stored
                        ' version only advances when they commit.
                        setVersion(db, databaseVersion)

                        transaction.Commit()
                    End Using
                End If

                ' Runs after the migration commits, because SQLite does not allow VACUUM inside a
                ' transaction. On an existing file a new page_size only takes effect through a
                ' VACUUM, so the two steps go together.
                If getPageSize(db) < 4096 Then
                    setPageSize(db, 4096)
                    vacuum(db)
                ElseIf getPageSize(db) * getFreelistCount(db) > 3 * 1024 * 1024 Then
                    vacuum(db)
                End If

                success = True
                Return db
            Finally
                ' On the success path openedDatabase now points at the connection, so a later
                ' openDB call returns it without migrating again.
                If success Then
                    openedDatabase = db
                ElseIf db IsNot Nothing Then
                    db.Close()
                End If
            End Try
        End Function

        Private Function getPageSize(db As SqliteConnection) As Integer
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA page_size; "
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    Return reader.GetInt32(0)
                End If
            End Using
            Return 0
        End Function

        Private Function getFreelistCount(db As SqliteConnection) As Integer
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA freelist_count; "
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    Return reader.GetInt32(0)
                End If
            End Using
            Return 0
        End Function

        Private Sub setPageSize(db As SqliteConnection, pageSize As Integer)
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA page_size = " & pageSize
            cmd.ExecuteNonQuery()
        End Sub

        Private Sub vacuum(db As SqliteConnection)
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "VACUUM"
            cmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Reads the schema version stamp that setVersion writes; SQLite keeps it in the file
        ''' header.
        ''' </summary>
        Private Function getVersion(db As SqliteConnection) As Integer
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA user_version"
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    Return reader.GetInt32(0)
                End If
            End Using

            Return 0
        End Function

        Private Sub setVersion(db As SqliteConnection, version As Integer)
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "PRAGMA user_version = " & version
            cmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Shared so that Database.Reset can run it on an already-open connection. DROP TABLE fails
        ''' if any of the six tables is missing, and the transaction is then left uncommitted.
        ''' </summary>
        Public Shared Sub recreate(db As SqliteConnection)
            Using transaction As SqliteTransaction = db.BeginTransaction()
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "DROP TABLE kategorien_cache;" _
                                & "DROP TABLE rezepte_cache;" _
                                & "DROP TABLE conflicted_rezepte;" _
                                & "DROP TABLE rezepte_kategorien_cache;" _
                                & "DROP TABLE bilder;" _
                                & "DROP TABLE settings;"
                cmd.ExecuteNonQuery()
                onCreate(db)
                transaction.Commit()
            End Using
        End Sub

        ''' <summary>
        ''' Builds the full current (version 7) schema in one multi-statement command. Both a
        ''' brand-new file and Reset end up with the same tables as an upgraded one. The cache
        ''' tables use (uid, version) as primary key, while rezepte_kategorien_cache has only a
        ''' non-unique index.
        ''' </summary>
        Private Shared Sub onCreate(db As SqliteConnection)
            Dim cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = "CREATE TABLE kategorien_cache(name TEXT, beschreibung TEXT, _index INTEGER NOT NULL DEFAULT 0, uid INTEGER NOT NULL, version INTEGER NOT NULL, PRIMARY KEY (uid, version));" _
                            & "CREATE TABLE rezepte_cache(name TEXT NOT NULL DEFAULT '', zutaten TEXT NOT NULL DEFAULT '', zubereitung TEXT NOT NULL DEFAULT '', anmerkung TEXT NOT NULL DEFAULT '', quelle TEXT NOT NULL DEFAULT '', zubereitungszeit TEXT NOT NULL DEFAULT '', kochzeit TEXT NOT NULL DEFAULT '', personenzahl TEXT NOT NULL DEFAULT '', bewertung INTEGER NOT NULL DEFAULT 0, schwierigkeitsgrad INTEGER NOT NULL DEFAULT 0, bilder TEXT NOT NULL DEFAULT '', uid INTEGER NOT NULL, version INTEGER NOT NULL, PRIMARY KEY(uid, version));" _
                            & "CREATE TABLE conflicted_rezepte(uid INTEGER PRIMARY KEY, version_origin INTEGER NOT NULL, version_remote INTEGER NOT NULL);" _
                            & "CREATE TABLE rezepte_kategorien_cache(rezept_uid INTEGER NOT NULL, kategorie_uid INTEGER NOT NULL, version INTEGER NOT NULL);" _
                            & "CREATE INDEX rezepte_kategorien_cache_index ON rezepte_kategorien_cache (rezept_uid, version);" _
                            & "CREATE TABLE bilder(name TEXT NOT NULL PRIMARY KEY, hash TEXT, last_changed LONG NOT NULL DEFAULT 0, need_download INTEGER NOT NULL DEFAULT 0, need_upload INTEGER NOT NULL DEFAULT 0, is_thumb INTEGER NOT NULL DEFAULT 0);" _
                            & "CREATE TABLE settings (key TEXT NOT NULL PRIMARY KEY, value);"
            cmd.ExecuteNonQuery()

        End Sub
        ''' <summary>
        ''' Always throws, which makes openDB refuse a file stamped with a newer version than this
        ''' code knows.
        ''' </summary>
        Private Sub onDowngrade(db As SqliteConnection, oldVersion As Integer, newVersion As Integer)
            Throw New SqliteException("Can't downgrade database from version " & oldVersion & " to " & newVersion)
        End Sub
        ''' <summary>
        ''' Each block runs when the stored version is below its step, so an old file passes through
        ''' every later step in order. Example: oldVersion 4 runs the "&lt; 5", "&lt; 6" and "&lt;
        ''' 7" blocks. rezepte_cache, conflicted_rezepte and rezepte_kategorien_cache are never
        ''' created here, so they must already exist from version 1.
        ''' </summary>
        Private Sub onUpgrade(db As SqliteConnection, oldVersion As Integer, newVersion As Integer)
            ' Creates bilder without is_thumb; the "< 7" step adds that column, so a version-1
            ' file ends with the same bilder columns as onCreate builds.
            If (oldVersion < 2) Then
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "CREATE TABLE bilder(name TEXT NOT NULL PRIMARY KEY, hash TEXT, last_changed LONG NOT NULL DEFAULT 0, need_download INTEGER NOT NULL DEFAULT 0, need_upload INTEGER NOT NULL DEFAULT 0)"
                cmd.ExecuteNonQuery()
            End If
            If (oldVersion < 3) Then
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "CREATE TABLE kategorien_cache(name TEXT NOT NULL DEFAULT '', beschreibung TEXT NOT NULL DEFAULT '', uid INTEGER NOT NULL, version INTEGER NOT NULL, PRIMARY KEY (uid, version))"
                cmd.ExecuteNonQuery()
            End If
            If (oldVersion < 4) Then
                Dim cmd As SqliteCommand = db.CreateCommand
                cmd.CommandText = "ALTER TABLE kategorien_cache ADD _index INTEGER NOT NULL DEFAULT 0;"
                cmd.ExecuteNonQuery()
            End If
            If (oldVersion < 5) Then
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "CREATE TABLE settings (key TEXT NOT NULL PRIMARY KEY, value);"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE INDEX rezepte_kategorien_cache_index ON rezepte_kategorien_cache (rezept_uid, version)"
                cmd.ExecuteNonQuery()
            End If
            ' Dropping and recreating kategorien_cache discards every cached kategorie. It also
            ' lets name and beschreibung be NULL, which the rows inserted by SetKategorienSequence
            ' rely on.
            If (oldVersion < 6) Then
                Dim cmd As SqliteCommand = db.CreateCommand
                cmd.CommandText = "DROP TABLE kategorien_cache;CREATE TABLE kategorien_cache(name TEXT, beschreibung TEXT, _index INTEGER NOT NULL DEFAULT 0, uid INTEGER NOT NULL, version INTEGER NOT NULL, PRIMARY KEY (uid, version))"
                cmd.ExecuteNonQuery()
            End If
            If (oldVersion < 7) Then
                Dim cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = "ALTER TABLE bilder ADD is_thumb INTEGER NOT NULL DEFAULT 0;"
                ' A failure to add the column is only logged, so the upgrade still finishes and
                ' the file is stamped with version 7.
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Trace.TraceError("Error adding is_thumb column:" & ex.Message)
                End Try
            End If
        End Sub
    End Class

End Class
