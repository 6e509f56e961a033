Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports ValdaVio.KochbuchLib
Imports ValdaVio.TranslationLib

' The books of all tests share the library's one background save, as the books of one program do.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The view the program hands in: takes every offered recipe, answers conflicts as set, runs
''' invokes directly.
''' </summary>
Public Class TestView
    Implements IView

    Public ReadOnly Fehler As New List(Of String)
    Public KonfliktAntwort As IView.ImportConflictOptions = IView.ImportConflictOptions.Overwrite
    Public KonfliktFürAlle As Boolean
    Public KonfliktFragen As Integer
    Public ClipboardFragen As Integer
    ''' <summary>Names of the recipes to take; Nothing takes all.</summary>
    Public AuswahlNamen As ICollection(Of String)

    Public Function UserSelectImportRecipes(importSpeicherung As KochbuchData, RezepteHash As IDictionary(Of String, Rezept), RezepteNamenHash As Dictionary(Of String, Rezept), importErrorMessages As String) As Tuple(Of List(Of Integer), List(Of Integer), Boolean) Implements IView.UserSelectImportRecipes
        If Not String.IsNullOrEmpty(importErrorMessages) Then Fehler.Add(importErrorMessages)
        Dim rezepte = (From r In importSpeicherung.Rezepte.Values Where AuswahlNamen Is Nothing OrElse AuswahlNamen.Contains(r.Name) Select r.Key).ToList()
        Return Tuple.Create(rezepte, (From k In importSpeicherung.Kategorien Select k.Key).ToList(), True)
    End Function

    Public Function AskUserImportConflictChoice(rezeptÜberschreiben As Rezept, importRezept As Rezept) As Tuple(Of Boolean, IView.ImportConflictOptions) Implements IView.AskUserImportConflictChoice
        KonfliktFragen += 1
        Return Tuple.Create(KonfliktFürAlle, KonfliktAntwort)
    End Function

    Public Function AskClipboardImport() As Boolean Implements IView.AskClipboardImport
        ClipboardFragen += 1
        Return True
    End Function

    Public Sub ErrorMessage(message As String, Optional caption As String = Nothing) Implements IView.ErrorMessage
        SyncLock Fehler
            Fehler.Add(message)
        End SyncLock
    End Sub

    Public Sub SelectRecipes(recipeKeys As ICollection(Of Integer), Optional categoryKey As Integer = -2, Optional ensureVisible As Boolean = True) Implements IView.SelectRecipes
    End Sub
    Public Sub Start() Implements IView.Start
    End Sub
    Public Sub DoEvents() Implements IView.DoEvents
    End Sub

    ''' <summary>The test's thread, which stands for the program's window thread.</summary>
    Public ReadOnly Kontext As UiKontext = UiKontext.FürDiesenThread()

    Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
        Get
            Return Thread.CurrentThread IsNot Kontext.Thread
        End Get
    End Property
    Public Function BeginInvoke(method As [Delegate], args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
        Kontext.Post(Sub(state) method.DynamicInvoke(args), Nothing)
        Return Nothing
    End Function
    Public Function EndInvoke(result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
        Return Nothing
    End Function
    Public Function Invoke(method As [Delegate], args() As Object) As Object Implements ISynchronizeInvoke.Invoke
        Dim result As Object = Nothing
        Kontext.Send(Sub(state) result = method.DynamicInvoke(args), Nothing)
        Return result
    End Function
End Class

''' <summary>
''' A book in a folder of its own under the temp folder, opened through KochbuchManager as the
''' program opens it.
''' </summary>
Public Class TestBuch
    Implements IDisposable

    Public ReadOnly Ordner As String
    Public ReadOnly View As New TestView
    Public Manager As KochbuchManager

    Shared Sub New()
        SprachdateiLaden()
    End Sub

    Public Shared Sub SprachdateiLaden()
        KochbuchManager.Übersetzen = New Translation(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Deutsch.lng"))
    End Sub

    Public Sub New(Optional ordner As String = Nothing)
        Me.Ordner = If(ordner, NeuerOrdner())
        Directory.CreateDirectory(Me.Ordner)
        Manager = New KochbuchManager(Datei, MenüDatei, Path.Combine(Me.Ordner, "Backup") & Path.DirectorySeparatorChar, BilderOrdner, ThumbOrdner)
        Manager.MainView = View
    End Sub

    Public Shared Function NeuerOrdner() As String
        Return Path.Combine(Path.GetTempPath(), "kochbuchtest", Guid.NewGuid().ToString("N"))
    End Function

    Public ReadOnly Property Datei As String
        Get
            Return Path.Combine(Ordner, "Rezepte.rez")
        End Get
    End Property
    Public ReadOnly Property MenüDatei As String
        Get
            Return Path.Combine(Ordner, "Menüs.mnu")
        End Get
    End Property
    Public ReadOnly Property BilderOrdner As String
        Get
            Return Path.Combine(Ordner, "Bilder") & Path.DirectorySeparatorChar
        End Get
    End Property
    Public ReadOnly Property ThumbOrdner As String
        Get
            Return Path.Combine(Ordner, "Bilder", "thumb") & Path.DirectorySeparatorChar
        End Get
    End Property
    Public ReadOnly Property Data As KochbuchData
        Get
            Return Manager.Data
        End Get
    End Property

    ''' <summary>Opens the book and waits until it is loaded.</summary>
    Public Function Öffnen(Optional schreibgeschützt As Boolean = False) As TestBuch
        WarteAuf(Sub(fertig) AddHandler Manager.Reloaded, Sub() fertig(), Sub() Manager.LoadFiles(schreibgeschützt))
        Return Me
    End Function

    ''' <summary>
    ''' Runs start and waits until the handler that anmelden attached calls its argument.
    ''' </summary>
    Public Shared Sub WarteAuf(anmelden As Action(Of Action), start As Action, Optional sekunden As Integer = 20)
        Dim fertig = False
        anmelden(Sub() fertig = True)
        start()
        WarteBis(Function() fertig, sekunden)
    End Sub

    ''' <summary>
    ''' Waits on the window thread, running what is posted to it meanwhile.
    ''' </summary>
    Public Shared Sub WarteBis(bedingung As Func(Of Boolean), Optional sekunden As Integer = 20)
        Assert.True(UiKontext.FürDiesenThread().Pumpen(bedingung, sekunden), "timed out")
    End Sub

    Public Function NeuesRezept(name As String, Optional kategorie As String = Nothing) As Rezept
        Return Data.AddNewRecipe(New Rezept(name, If(kategorie Is Nothing, 0, KategorieKey(kategorie))))
    End Function

    ''' <summary>The key of the category of that name, added when the book has none.</summary>
    Public Function KategorieKey(name As String) As Integer
        Dim index = Data.Kategorien.IndexOfName(name)
        If index > -1 Then Return Data.Kategorien(index).Key
        Dim key = -1
        Manager.ExecuteCommand(New AddCategory(New Kategorie(name, ""), Sub(k) key = k))
        Return key
    End Function

    Public Sub Speichern()
        Manager.Save(False)
    End Sub

    ''' <summary>
    ''' Closes the book once the window thread has run what is pending, as when the program closes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        View.Kontext.Leeren()
        Manager.Dispose()
    End Sub
End Class

''' <summary>
''' Runs what background workers, timers and the view post on the test's thread while the test
''' waits, as a window thread runs its messages.
''' </summary>
Public Class UiKontext
    Inherits SynchronizationContext

    Private ReadOnly warteschlange As New BlockingCollection(Of Action)
    Public ReadOnly Thread As Thread = Thread.CurrentThread

    Public Shared Function FürDiesenThread() As UiKontext
        Dim kontext = TryCast(SynchronizationContext.Current, UiKontext)
        If kontext Is Nothing OrElse kontext.Thread IsNot Thread.CurrentThread Then
            kontext = New UiKontext()
            SetSynchronizationContext(kontext)
        End If
        Return kontext
    End Function

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        warteschlange.Add(Sub() d(state))
    End Sub

    Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
        If Thread.CurrentThread Is Me.Thread Then
            d(state)
        Else
            Dim fertig As New ManualResetEvent(False)
            Post(Sub(s)
                     Try
                         d(s)
                     Finally
                         fertig.Set()
                     End Try
                 End Sub, state)
            fertig.WaitOne()
        End If
    End Sub

    Public Overrides Function CreateCopy() As SynchronizationContext
        Return Me
    End Function

    ''' <summary>Runs what is posted until nothing more comes for a moment.</summary>
    Public Sub Leeren()
        Dim ende = Date.Now.AddSeconds(3)
        Dim aktion As Action = Nothing
        While Date.Now < ende AndAlso warteschlange.TryTake(aktion, 300)
            aktion()
        End While
    End Sub

    Public Function Pumpen(bedingung As Func(Of Boolean), sekunden As Integer) As Boolean
        Dim ende = Date.Now.AddSeconds(sekunden)
        While Not bedingung()
            If Date.Now > ende Then Return False
            Dim aktion As Action = Nothing
            If warteschlange.TryTake(aktion, 20) Then aktion()
        End While
        Return True
    End Function
End Class
