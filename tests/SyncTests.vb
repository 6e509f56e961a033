Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite
Imports ValdaVio.KochbuchLib

''' <summary>
''' The sync jobs against the stand-in server, started in-process on a free loopback port.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own server through the constructor, and Dispose shuts it down again.
    ''' </summary>
    Private ReadOnly server As SyncServer.Server

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port. The listener only finds that number
        ' and is stopped, so the server can bind the same port right after.
        Dim frei As New TcpListener(IPAddress.Loopback, 0)
        frei.Start()
        Dim port = CType(frei.LocalEndpoint, IPEndPoint).Port
        frei.Stop()
        server = New SyncServer.Server(port)
        server.Start()
        ' Both variables are set to this server's address before any test opens a book.
        Environment.SetEnvironmentVariable("KOCHBUCH_SYNC_SERVER", server.Adresse)
        Environment.SetEnvironmentVariable("KOCHBUCH_SYNC_SERVER_UI", server.Adresse)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
    End Sub

    Private Function NeuesKonto() As String
        ' A random GUID in the address gives each test an empty account of its own. True accepts
        ' the terms, since RegistrierenUndAnmelden shows that False is refused. The returned token
        ' is what Synchronisiert logs in with.
        Return New ServerAPI(server.Adresse, server.Adresse, "kb_").Register(Guid.NewGuid().ToString("N") & "@example.org", True)
    End Function

    ''' <summary>A book that syncs with the account of token, once its first refresh is done.</summary>
    Private Shared Function Synchronisiert(token As String, Optional buch As TestBuch = Nothing) As TestBuch
        ' Reuses the given book, or opens a new one when none is passed.
        buch = If(buch, New TestBuch().Öffnen())
        buch.Manager.LoginNewToken(token)
        ' The RefreshComplete handler is attached before sync is switched on, so the first refresh
        ' cannot finish unseen.
        TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.Server.RefreshComplete, Sub() fertig(), Sub() buch.Manager.SyncEnabled = True)
        Return buch
    End Function

    Private Shared Sub WarteAufPush(buch As TestBuch, Optional start As Action = Nothing)
        ' Only a push reporting True ends the wait, so a refused push keeps waiting for the next
        ' one. Without a start action, the wait begins with StartPush.
        TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.Server.PushCompleted, Sub(gepusht) If gepusht Then fertig(), If(start, Sub() buch.Manager.Server.StartPush()))
    End Sub

    Private Shared Sub Aktualisieren(buch As TestBuch)
        TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.Server.RefreshComplete, Sub() fertig(), Sub() buch.Manager.Server.StartRefresh())
    End Sub

    Private Shared Sub Bearbeiten(buch As TestBuch, name As String, änderung As Action(Of Rezept))
        ' Changes the copy returned by BeginEditingRecipe and asserts that CommitEditedRecipe
        ' accepts it. The recipe is looked up through ImportTests.Rezept, so the name must be
        ' unique in the book.
        Dim kopie = buch.Manager.BeginEditingRecipe(ImportTests.Rezept(buch, name).Key)
        änderung(kopie)
        Assert.True(buch.Manager.CommitEditedRecipe(kopie))
    End Sub

    ''' <summary>Book A pushes a soup; book B on the same account receives it.</summary>
    Private Class ZweiBücher
        Implements IDisposable
        Public ReadOnly A, B As TestBuch

        Public Sub New(token As String)
            A = New TestBuch().Öffnen()
            Dim suppe = A.NeuesRezept("Suppe", "Suppen")
            suppe.Zutaten = "Wasser" & vbCrLf & "Salz" & vbCrLf & "Pfeffer"
            ' Set by Saved. The constructor waits for it after A's push, because PushUndRefresh
            ' copies A's saved files and expects the uids to be in them.
            Dim gespeichert = False
            AddHandler A.Manager.Saved, Sub(ok) gespeichert = ok
            ' The start action logs A in and waits for its first refresh. After that, the push of
            ' the soup ends the outer wait.
            WarteAufPush(A, Sub() Synchronisiert(token, A))
            TestBuch.WarteBis(Function() gespeichert)
            B = Synchronisiert(token)
            ' What B took over in that refresh brings a push and one more refresh of its own; the
            ' books are used once that refresh is done, so B takes in nothing by itself meanwhile.
            TestBuch.WarteAuf(Sub(fertig) AddHandler B.Manager.Server.RefreshComplete, Sub() fertig(), Sub() Exit Sub)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            A.Dispose()
            B.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub RegistrierenUndAnmelden()
        Using buch = New TestBuch().Öffnen()
            Dim server = buch.Manager.Server
            server.Enabled = True
            Dim token As String = Nothing, fehler As Exception = Nothing
            ' Waits for the Registered event after each attempt. Every call overwrites token and
            ' fehler, so each assertion reads the latest attempt.
            Dim registrieren = Sub(email As String, agb As Boolean)
                                   TestBuch.WarteAuf(Sub(fertig) AddHandler server.Registered, Sub(t, e)
                                                                                                   token = t
                                                                                                   fehler = e
                                                                                                   fertig()
                                                                                               End Sub, Sub() server.Register(email, agb))
                               End Sub
            registrieren("koch@example.org", True)
            Assert.Null(fehler)
            Dim neuesToken = token

            ' The same address a second time is refused. Next come an address without "@" and a
            ' registration without accepted terms, each with the server's own message.
            registrieren("koch@example.org", True)
            Assert.Equal("E-Mail wurde bereits registriert", fehler.Message)
            registrieren("koch.example.org", True)
            Assert.Equal("Ungültige E-Mail Adresse", fehler.Message)
            registrieren("neu@example.org", False)
            Assert.Equal("AGB wurden nicht akzeptiert", fehler.Message)

            ' Stores the first token. LoginToken then logs in with it, and LoginResult reports the
            ' outcome.
            buch.Manager.LoginNewToken(neuesToken)
            Dim angemeldet = False
            TestBuch.WarteAuf(Sub(fertig) AddHandler server.LoginResult, Sub(t, ok, e)
                                                                            angemeldet = ok
                                                                            fertig()
                                                                        End Sub, Sub() server.LoginToken())
            Assert.True(angemeldet)
            Assert.True(server.LoggedIn)
            Assert.Equal("koch@example.org", buch.Data.Sync.Email)
        End Using
    End Sub

    <Fact>
    Public Sub PushUndRefresh()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            Dim suppe = ImportTests.Rezept(a, "Suppe")
            ' After A's push the soup carries a non-zero uid. B must receive the same uid, and A's
            ' saved files must contain it.
            Assert.NotEqual(0L, suppe.Uid)
            ' the book was saved with the uids
            Using gespeichert As New TestBuch(TestBuch.NeuerOrdner())
                File.Copy(a.Datei, gespeichert.Datei)
                File.Copy(a.MenüDatei, gespeichert.MenüDatei)
                gespeichert.Öffnen(True)
                Assert.Equal(suppe.Uid, ImportTests.Rezept(gespeichert, "Suppe").Uid)
            End Using

            Dim empfangen = ImportTests.Rezept(b, "Suppe")
            Assert.Equal(suppe.Uid, empfangen.Uid)
            Assert.Equal(suppe.Zutaten, empfangen.Zutaten)
            Assert.Equal({"Suppen"}, ImportTests.Kategorien(b, empfangen))
            ' Both books must hold the same category names in the same order.
            Assert.Equal(a.Data.Kategorien.Select(Function(k) k.Name), b.Data.Kategorien.Select(Function(k) k.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ÄnderungenBeiderBücherWerdenZusammengeführt()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            ' A changes the first line and pushes. B changes the third line locally, and its
            ' refresh merges both changes without a conflict. Then B pushes, and A's refresh
            ' brings it the merged text.
            WarteAufPush(a, Sub() Bearbeiten(a, "Suppe", Sub(r) r.Zutaten = "Brühe" & vbCrLf & "Salz" & vbCrLf & "Pfeffer"))
            Bearbeiten(b, "Suppe", Sub(r) r.Zutaten = "Wasser" & vbCrLf & "Salz" & vbCrLf & "weißer Pfeffer")
            Aktualisieren(b)
            Assert.Equal("Brühe" & vbCrLf & "Salz" & vbCrLf & "weißer Pfeffer", ImportTests.Rezept(b, "Suppe").Zutaten)
            Assert.Equal(0, b.Manager.Server.RecipeConflictCount())

            WarteAufPush(b)
            Aktualisieren(a)
            Assert.Equal("Brühe" & vbCrLf & "Salz" & vbCrLf & "weißer Pfeffer", ImportTests.Rezept(a, "Suppe").Zutaten)
        End Using
    End Sub

    <Fact>
    Public Sub GleicheZeileGeändertWirdKonflikt()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            WarteAufPush(a, Sub() Bearbeiten(a, "Suppe", Sub(r) r.Zutaten = "Brühe" & vbCrLf & "Salz" & vbCrLf & "Pfeffer"))
            ' Both books change the same first line, so B's refresh raises NewConflict instead of
            ' merging.
            Bearbeiten(b, "Suppe", Sub(r) r.Zutaten = "Tee" & vbCrLf & "Salz" & vbCrLf & "Pfeffer")
            TestBuch.WarteAuf(Sub(fertig) AddHandler b.Manager.Server.NewConflict, Sub() fertig(), Sub() b.Manager.Server.StartRefresh())
            Assert.Equal(1, b.Manager.Server.RecipeConflictCount())

            Dim uid = ImportTests.Rezept(b, "Suppe").Uid
            ' The conflict holds three versions: B's own, the server's and the common origin.
            Dim konflikt = b.Manager.GetRecipeConflict(uid)
            Assert.StartsWith("Tee", konflikt.rezeptLokal.Zutaten)
            Assert.StartsWith("Brühe", konflikt.rezeptRemote.Zutaten)
            Assert.StartsWith("Wasser", konflikt.rezeptOrigin.Zutaten)

            ' The marked merge is taken as the resolution. The conflict count drops to 0, and the
            ' markers end up in B's recipe.
            Dim gelöst = MergeRezept.MergeRezept(konflikt.rezeptOrigin, konflikt.rezeptLokal, konflikt.rezeptRemote, True)
            b.Manager.Server.ResolveRecipeConflict(konflikt.rezeptLokal.Key, gelöst)
            Assert.Equal(0, b.Manager.Server.RecipeConflictCount())
            Assert.Contains("{{| Meine Version:", ImportTests.Rezept(b, "Suppe").Zutaten)
        End Using
    End Sub

    <Fact>
    Public Sub LöschenErreichtDasAndereBuch()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            ' A removes the soup through a command and pushes. B's refresh then empties its
            ' recipes, while the server still lists the soup among the deleted recipes.
            WarteAufPush(a, Sub() a.Manager.ExecuteCommand(New RemoveRecipes({ImportTests.Rezept(a, "Suppe").Key}, Nothing)))
            Aktualisieren(b)
            Assert.Empty(b.Data.Rezepte)

            Dim gelöscht As KochbuchServerData = Nothing
            TestBuch.WarteAuf(Sub(fertig) AddHandler b.Manager.Server.DownloadedDeletedRecipes, Sub(seite, daten)
                                                                                                   gelöscht = daten
                                                                                                   fertig()
                                                                                               End Sub, Sub() b.Manager.Server.StartDownloadDeletedRecipes(1))
            Assert.Equal("Suppe", gelöscht.Rezepte.Single().Name)
        End Using
    End Sub

    <Fact>
    Public Sub BildWirdHochUndHeruntergeladen()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            Dim foto = BilderTests.Bild(Path.Combine(a.Ordner, "Fotos", "suppe.jpg"), 60, 40)
            ' Adding a picture while editing the soup leads to an upload, and the wait ends on
            ' UploadedPicture.
            TestBuch.WarteAuf(Sub(fertig) AddHandler a.Manager.Server.UploadedPicture, Sub() fertig(),
                              Sub() Bearbeiten(a, "Suppe", Sub(r) a.Manager.AddPicture(foto, r.Bilder)))

            Dim heruntergeladen As String = Nothing
            ' B reports each picture with a success flag, and only a successful download ends the
            ' wait.
            TestBuch.WarteAuf(Sub(fertig) AddHandler b.Manager.NewPictureAvailable, Sub(bild, ok)
                                                                                       If ok Then heruntergeladen = bild
                                                                                       If ok Then fertig()
                                                                                   End Sub, Sub() Aktualisieren(b))
            Assert.Equal("suppe.jpg", heruntergeladen)
            Assert.Equal(File.ReadAllBytes(a.BilderOrdner & "suppe.jpg"), File.ReadAllBytes(b.BilderOrdner & "suppe.jpg"))

            ' once a knows its own upload, a smaller picture replaces it and reaches b whole
            Aktualisieren(a)
            ' Overwrites A's stored picture with a 6×4 one. SynchronizeNow uploads it, and B must
            ' end up with byte-identical content.
            BilderTests.Bild(a.BilderOrdner & "suppe.jpg", 6, 4)
            TestBuch.WarteAuf(Sub(fertig) AddHandler a.Manager.Server.UploadedPicture, Sub() fertig(), Sub() a.Manager.Server.SynchronizeNow())
            TestBuch.WarteAuf(Sub(fertig) AddHandler b.Manager.NewPictureAvailable, Sub(bild, ok) If ok Then fertig(), Sub() Aktualisieren(b))
            Assert.Equal(File.ReadAllBytes(a.BilderOrdner & "suppe.jpg"), File.ReadAllBytes(b.BilderOrdner & "suppe.jpg"))

            ' a picture file deleted in b is downloaded again by its next check
            File.Delete(b.BilderOrdner & "suppe.jpg")
            TestBuch.WarteAuf(Sub(fertig) AddHandler b.Manager.NewPictureAvailable, Sub(bild, ok) If ok Then fertig(), Sub() b.Manager.Server.SynchronizeNow())
            Assert.Equal(File.ReadAllBytes(a.BilderOrdner & "suppe.jpg"), File.ReadAllBytes(b.BilderOrdner & "suppe.jpg"))
        End Using
    End Sub

    <Fact>
    Public Sub PushGegenÄltereVersionAktualisiertZuerst()
        Using bücher As New ZweiBücher(NeuesKonto())
            Dim a = bücher.A, b = bücher.B
            WarteAufPush(a, Sub() a.NeuesRezept("Kuchen"))
            ' b still stands at the older version when it pushes its own recipe: that push is
            ' refused and reported, and the one after a refresh goes through
            Dim gepusht As New List(Of Boolean)
            ' Attached before WarteAufPush, so it records every push result of B, including the
            ' refused one, and the list reads {False, True}.
            AddHandler b.Manager.Server.PushCompleted, Sub(ok) gepusht.Add(ok)
            WarteAufPush(b, Sub() b.NeuesRezept("Salat"))
            Assert.Equal({False, True}, gepusht)
            Assert.Contains("Kuchen", b.Data.Rezepte.Values.Select(Function(r) r.Name))
            Aktualisieren(a)
            ' After its refresh, A holds its own Kuchen, B's Salat and the shared soup.
            Assert.Equal({"Kuchen", "Salat", "Suppe"}, a.Data.Rezepte.Values.Select(Function(r) r.Name).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub GelösterKonfliktLöschtNurDieAltenStändeSeinesRezepts()
        Dim ordner = TestBuch.NeuerOrdner()
        Directory.CreateDirectory(ordner)
        Using db As New Database(Path.Combine(ordner, "db.sqlite"))
            Dim suppe As New RezeptUid With {.Name = "Suppe"}
            ' The soup goes into the cache once without a version and once as version 3, and
            ' version 3 is registered as its conflict.
            db.AddRezeptToCache(suppe)
            db.AddRezeptToCache(suppe, 3)
            db.AddConflictedRezept(suppe.Uid, 3)
            ' another recipe's conflict leaves the soup's copies alone
            db.ResolveConflict(suppe.Uid + 1)
            Assert.NotNull(db.GetRezeptFromCache(suppe.Uid, 3))
            db.ResolveConflict(suppe.Uid)
            Assert.Null(db.GetRezeptFromCache(suppe.Uid, 3))
            Assert.Equal("Suppe", db.GetRezeptFromCache(suppe.Uid).Name)
            Assert.Empty(db.GetConflicts())
        End Using
    End Sub

    <Fact>
    Public Sub DatenbankEinerÄlterenVersionWirdAktualisiert()
        Dim ordner = TestBuch.NeuerOrdner()
        Directory.CreateDirectory(ordner)
        Using db As New SqliteConnection("Data Source=" & Path.Combine(ordner, "db.sqlite"))
            db.Open()
            Using cmd = db.CreateCommand()
                ' the tables of version 2
                cmd.CommandText = "CREATE TABLE rezepte_cache(name TEXT NOT NULL DEFAULT '', zutaten TEXT NOT NULL DEFAULT '', zubereitung TEXT NOT NULL DEFAULT '', anmerkung TEXT NOT NULL DEFAULT '', quelle TEXT NOT NULL DEFAULT '', zubereitungszeit TEXT NOT NULL DEFAULT '', kochzeit TEXT NOT NULL DEFAULT '', personenzahl TEXT NOT NULL DEFAULT '', bewertung INTEGER NOT NULL DEFAULT 0, schwierigkeitsgrad INTEGER NOT NULL DEFAULT 0, bilder TEXT NOT NULL DEFAULT '', uid INTEGER NOT NULL, version INTEGER NOT NULL, PRIMARY KEY(uid, version));" &
                    "CREATE TABLE conflicted_rezepte(uid INTEGER PRIMARY KEY, version_origin INTEGER NOT NULL, version_remote INTEGER NOT NULL);" &
                    "CREATE TABLE rezepte_kategorien_cache(rezept_uid INTEGER NOT NULL, kategorie_uid INTEGER NOT NULL, version INTEGER NOT NULL);" &
                    "CREATE TABLE bilder(name TEXT NOT NULL PRIMARY KEY, hash TEXT, last_changed LONG NOT NULL DEFAULT 0, need_download INTEGER NOT NULL DEFAULT 0, need_upload INTEGER NOT NULL DEFAULT 0);" &
                    "PRAGMA user_version = 2;"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using buch = New TestBuch(ordner).Öffnen()
            Assert.Empty(buch.View.Fehler)
            Assert.Equal(0, buch.Manager.Server.RecipeConflictCount())
        End Using
    End Sub

    <Fact>
    Public Sub NetzwerkprüfungFindetDenServerUndAktualisiert()
        Using buch = Synchronisiert(NeuesKonto())
            ' Nullable, so it stays Nothing unless ServerStateChanged is raised. The last state
            ' reported before the refresh completes must be Online.
            Dim zustand As NetworkState? = Nothing
            AddHandler buch.Manager.Server.ServerStateChanged, Sub(s) zustand = s
            TestBuch.WarteAuf(Sub(fertig) AddHandler buch.Manager.Server.RefreshComplete, Sub() fertig(), Sub() buch.Manager.Server.CheckNetworkState())
            Assert.Equal(NetworkState.Online, zustand)
        End Using
    End Sub
End Class
