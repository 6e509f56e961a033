Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports ValdaVio.TranslationLib

''' <summary>
''' Example.exe &lt;book folder&gt; [files to import…]: opens the book in the folder, imports the
''' files, prints the recipes and saves. If the book is open in another process, the files are
''' handed over to it.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Example.exe <book folder> [files to import...]")
            Return 1
        End If
        ' The translation file is read from beside the executable, whatever the working directory.
        KochbuchManager.Übersetzen = New Translation(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Deutsch.lng"))
        Dim ordner = Path.GetFullPath(args(0))
        Dim buch = Path.Combine(ordner, "Kochbuch.rez")
        If KochbuchManager.CheckCommandlineRemote(buch) Then
            Console.WriteLine("Handed the files over to the book open in another program.")
            Return 0
        End If

        ' Background work reports back to this thread, which runs it while it waits.
        Dim fenster As New Fensterthread()
        ' A BackgroundWorker captures the current context when it is started, so setting it before
        ' the manager starts work sends the completion events of such workers into this queue,
        ' where they run only inside Warten.
        SynchronizationContext.SetSynchronizationContext(fenster)
        Directory.CreateDirectory(ordner)
        Dim sep = Path.DirectorySeparatorChar
        ' The backup, picture and thumbnail paths end in the separator character; Using disposes
        ' the manager after the save below.
        Using manager As New KochbuchManager(buch, Path.Combine(ordner, "Menüs.mnu"), Path.Combine(ordner, "Sicherungen") & sep, Path.Combine(ordner, "Bilder") & sep, Path.Combine(ordner, "Bilder", "thumb") & sep)
            manager.MainView = New KonsolenAnsicht()
            Dim geladen = False
            AddHandler manager.Reloaded, Sub() geladen = True
            manager.LoadFiles(False)
            ' Posted callbacks run here until Reloaded sets geladen on this thread; after 60
            ' seconds Warten returns anyway and the program goes on.
            fenster.Warten(Function() geladen)

            ' The handler is attached after loading and before CheckCommandLine, so files offered
            ' through FileToImport from then on go into the loaded book.
            AddHandler manager.FileToImport, Sub(dateien)
                                                 Dim ergebnis = manager.Import(dateien, True, "de", False)
                                                 If ergebnis IsNot Nothing Then
                                                     Console.WriteLine("Imported {0} of {1} recipes from {2}: {3}", ergebnis.RezepteCount, ergebnis.RezepteCountGesamt, ergebnis.getDateiName(), ergebnis.RezeptNamen)
                                                     If Not String.IsNullOrEmpty(ergebnis.Fehler) Then Console.WriteLine(ergebnis.Fehler)
                                                 End If
                                             End Sub
            manager.CheckCommandLine()

            For Each rezept In manager.getSortedRecipes()
                Console.WriteLine("{0} ({1})", rezept.Name, manager.Data.GetCategoryNamesJoined(rezept.Kategorien))
            Next
            manager.Save(False)
            ' With a condition that is always False, Warten runs posted callbacks for the full 500
            ' ms before Using disposes the manager.
            fenster.Warten(Function() False, 500)
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Queues what background workers post and runs it on the main thread while it waits.
    ''' </summary>
    Private Class Fensterthread
        Inherits SynchronizationContext
        ''' <summary>
        ''' Post may be called from any thread; BlockingCollection is thread-safe and, on its
        ''' default queue, keeps posts in the order they came.
        ''' </summary>
        Private ReadOnly warteschlange As New BlockingCollection(Of Action)

        ''' <summary>
        ''' Send is not overridden, so the base SynchronizationContext runs it at once on the
        ''' calling thread; only Post is deferred to Warten.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            warteschlange.Add(Sub() d(state))
        End Sub

        Public Sub Warten(bedingung As Func(Of Boolean), Optional höchstens As Integer = 60000)
            Dim ende = Date.Now.AddMilliseconds(höchstens)
            Dim aktion As Action = Nothing
            ' The condition is checked only between actions, so a long action can run past the
            ' deadline; each empty take waits at most 20 ms, and actions left when Warten returns
            ' stay queued for a later call.
            While Not bedingung() AndAlso Date.Now < ende
                If warteschlange.TryTake(aktion, 20) Then aktion()
            End While
        End Sub
    End Class

    ''' <summary>
    ''' Takes every offered recipe, overwrites on a name conflict, prints errors and runs invokes
    ''' directly.
    ''' </summary>
    Private Class KonsolenAnsicht
        Implements IView

        Public Function UserSelectImportRecipes(importSpeicherung As KochbuchData, RezepteHash As IDictionary(Of String, Rezept), RezepteNamenHash As Dictionary(Of String, Rezept), importErrorMessages As String) As Tuple(Of List(Of Integer), List(Of Integer), Boolean) Implements IView.UserSelectImportRecipes
            ' Takes every recipe key and every category key of the import data without asking.
            Return Tuple.Create(importSpeicherung.Rezepte.Keys.ToList(), importSpeicherung.Kategorien.Select(Function(k) k.Key).ToList(), True)
        End Function

        Public Function AskUserImportConflictChoice(rezeptÜberschreiben As Rezept, importRezept As Rezept) As Tuple(Of Boolean, IView.ImportConflictOptions) Implements IView.AskUserImportConflictChoice
            Return Tuple.Create(True, IView.ImportConflictOptions.Overwrite)
        End Function

        Public Function AskClipboardImport() As Boolean Implements IView.AskClipboardImport
            Return True
        End Function

        ''' <summary>
        ''' The caption is ignored; errors go to standard error, so standard output holds only the
        ''' import report and the recipe list.
        ''' </summary>
        Public Sub ErrorMessage(message As String, Optional caption As String = Nothing) Implements IView.ErrorMessage
            Console.Error.WriteLine(message)
        End Sub

        Public Sub SelectRecipes(recipeKeys As ICollection(Of Integer), Optional categoryKey As Integer = -2, Optional ensureVisible As Boolean = True) Implements IView.SelectRecipes
        End Sub
        Public Sub Start() Implements IView.Start
        End Sub
        Public Sub DoEvents() Implements IView.DoEvents
        End Sub

        ''' <summary>
        ''' Callers are told to call directly; BeginInvoke and Invoke below run the delegate on the
        ''' calling thread anyway.
        ''' </summary>
        Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' The delegate runs synchronously before BeginInvoke returns; its result is dropped, and
        ''' EndInvoke gives Nothing.
        ''' </summary>
        Public Function BeginInvoke(method As [Delegate], args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
            method.DynamicInvoke(args)
            Return Nothing
        End Function
        Public Function EndInvoke(result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
            Return Nothing
        End Function
        Public Function Invoke(method As [Delegate], args() As Object) As Object Implements ISynchronizeInvoke.Invoke
            ' Exceptions from the delegate come back wrapped by DynamicInvoke in a
            ' TargetInvocationException.
            Return method.DynamicInvoke(args)
        End Function
    End Class
End Module
