' Holds a cookbook's data: recipes in a dictionary keyed by integer, categories in an ordered
' Kategorien list, menus and synchronisation state. Each change passed to rezeptChanged or
' kategorieChanged records the affected keys in change sets and clears Gespeichert. DataChanged is
' raised from EndChanges once the BeginChanges nesting count is back at zero, or at once when no
' batch is open. Deletions of items that carry a server uid are queued in Sync, and the conversion
' methods translate category references between local keys and server uids.
Imports System.IO

Public Class KochbuchData
    Implements ICloneable
    ''' <summary>
    ''' Last recipe key handed out by FindFreeRezeptKey; Clone copies it so a copy continues the
    ''' same numbering.
    ''' </summary>
    Friend letzterKey As Integer
    ''' <summary>
    ''' Nesting depth of BeginChanges; while it is above zero, changes accumulate in the sets below
    ''' instead of being raised.
    ''' </summary>
    Private collectChanges As Integer
    'https://msdn.microsoft.com/en-us/library/hh297313.aspx
    Private ReadOnly changedKategorienKeys As New HashSet(Of Integer)
    Private ReadOnly changedRezepteKeys As New HashSet(Of Integer)
    Private ReadOnly changedBilder As New HashSet(Of String)

    ''' <summary>
    ''' Führt den Handler des Events aus, sobald EndChanges() die Anzahl an BeginChanges() erreicht hat.
    ''' </summary>
    Public Event DataChanged(kategorienKey As ICollection(Of Integer), rezepteKey As ICollection(Of Integer), bilderKey As ICollection(Of String))
    ''' <summary>
    ''' Each call is paired with EndChanges; pairs may nest, and only the outermost EndChanges
    ''' raises the event.
    ''' </summary>
    Public Sub BeginChanges()
        collectChanges += 1
    End Sub
    Public Sub EndChanges()
        ' Clamped at zero so a surplus EndChanges cannot leave the counter negative and hold back
        ' later events.
        collectChanges = Math.Max(0, collectChanges - 1)
        If collectChanges <= 0 Then
            If changedBilder.Count <> 0 OrElse changedKategorienKeys.Count <> 0 OrElse changedRezepteKeys.Count <> 0 Then
                ' Handlers receive copies and the fields are cleared before raising, so changes
                ' made inside a handler are collected fresh instead of altering the collections
                ' being reported. Nothing is raised when all three sets are empty.
                Dim rezepte As New HashSet(Of Integer)(changedRezepteKeys)
                Dim kategorien As New HashSet(Of Integer)(changedKategorienKeys)
                Dim bilder As New HashSet(Of String)(changedBilder)
                changedRezepteKeys.Clear()
                changedKategorienKeys.Clear()
                changedBilder.Clear()
                RaiseEvent DataChanged(kategorien, rezepte, bilder)
            End If
        End If
    End Sub
    Private Sub rezeptChanged(recipeKey As Integer)
        rezeptChanged(New List(Of Integer) From {recipeKey})
    End Sub
    ''' <summary>
    ''' An empty list records nothing and leaves Gespeichert untouched.
    ''' </summary>
    Private Sub rezeptChanged(recipeKeys As List(Of Integer))
        If recipeKeys.Count <> 0 Then
            changedRezepteKeys.UnionWith(recipeKeys)
            Gespeichert = False

            ' Outside a batch each change is reported at once through EndChanges; inside one it
            ' waits for the closing EndChanges.
            If collectChanges = 0 Then EndChanges()
        End If
    End Sub
    Private Sub kategorieChanged(categoryKey As Integer)
        kategorieChanged(New List(Of Integer) From {categoryKey})
    End Sub
    Private Sub kategorieChanged(categoryKeys As List(Of Integer))
        If categoryKeys.Count <> 0 Then
            changedKategorienKeys.UnionWith(categoryKeys)
            Gespeichert = False

            ' Same rule as rezeptChanged: immediate outside a batch, deferred inside one.
            If collectChanges = 0 Then EndChanges()
        End If
    End Sub
    Private Function FindFreeRezeptKey() As Integer
        ' Wraps to 0 before incrementing so the next key is 1 instead of overflowing; the loop
        ' then skips keys still in use.
        If letzterKey = Integer.MaxValue Then letzterKey = 0
        Do
            letzterKey += 1
        Loop While Rezepte.ContainsKey(letzterKey)
        Return letzterKey
    End Function
    Public Function FindRezeptByKey(Key As Integer) As Rezept
        Dim ret As Rezept = Nothing
        Rezepte.TryGetValue(Key, ret)
        Return ret
    End Function
    Friend Function FindRezeptByUid(Uid As Int64) As Rezept
        ' Linear scan over all recipes, giving the first match or Nothing.
        Return Rezepte.Values.Where(Function(r) r.Uid = Uid).FirstOrDefault()
    End Function
    Public Function RecipeExists(recipeKey As Integer) As Boolean
        Return Rezepte.ContainsKey(recipeKey)
    End Function
    ''' <summary>
    ''' Fügt eine Kategorie hinzu
    ''' </summary>
    ''' <returns>Key der Kategorie</returns>
    Friend Function AddCategory(category As Kategorie) As Integer
        ' On a name clash the category is renamed through Kategorien.GetNotExistingName and
        ' flagged Modified; its Key is kept as given, not reassigned.
        If Kategorien.IndexOfName(category.Name) > -1 Then
            category.Name = Kategorien.GetNotExistingName(category.Name)
            category.Modified = True
        End If
        Kategorien.Add(category)
        kategorieChanged(category.Key)
        Return category.Key
    End Function
    Friend Function AddCategory(category As Kategorie, position As Integer) As Integer
        ' Same as the other overload, except the category is inserted at a list index instead of
        ' appended.
        If Kategorien.IndexOfName(category.Name) > -1 Then
            category.Name = Kategorien.GetNotExistingName(category.Name)
            category.Modified = True
        End If
        Kategorien.Insert(position, category)
        kategorieChanged(category.Key)
        Return category.Key
    End Function
    ''' <summary>
    ''' Fügt die Kategorie hinzu. Existiert bereits eine Kategorie mit dem Namen ohne uid, erhält diese die uid.
    ''' Ansonsten wird die neue Kategorie unter einem noch nicht vorhandenen Namen hinzugefügt
    ''' </summary>
    Friend Function AddNewCategory(name As String, uid As Int64, beschreibung As String) As Integer
        Dim umbenannt As Boolean
        Dim i As Integer = Kategorien.IndexOfName(name)
        ' An existing category with uid 0 is adopted: it gets the uid, keeps its key, and takes
        ' the description only if it has none, while a differing existing description marks it
        ' Modified. A clash with a category that already has a uid leads to a renamed new category
        ' instead.
        If i > -1 Then
            If Kategorien(i).Uid = 0 Then
                Kategorien(i).Uid = uid
                If String.IsNullOrEmpty(Kategorien(i).Beschreibung) Then
                    Kategorien(i).Beschreibung = beschreibung
                Else
                    Kategorien(i).Modified = True
                End If
                Return Kategorien(i).Key
            Else
                'selber key?
                name = Kategorien.GetNotExistingName(name)
                umbenannt = True
            End If
        End If
        ' Kategorien.Add assigns a fresh key and normalizes the name; the entry is fetched again
        ' to set its uid and Modified flag.
        Dim newKey As Integer = Kategorien.Add(name, beschreibung)
        Dim category As Kategorie = FindCategoryByKey(newKey)
        If umbenannt Then
            category.Modified = True
        End If
        category.Uid = uid
        kategorieChanged(category.Key)
        Return newKey
    End Function
    ''' <summary>
    ''' Without a uid, a name match just returns the existing key; the only change made to it is
    ''' filling an empty description, which is then reported.
    ''' </summary>
    Friend Function AddNewCategory(name As String, Optional beschreibung As String = "") As Integer
        Dim i As Integer = Kategorien.IndexOfName(name)
        If i = -1 Then
            Dim newKey As Integer = Kategorien.Add(name, beschreibung)
            kategorieChanged(New List(Of Integer)() From {newKey})
            Return newKey
        Else
            Dim category As Kategorie = Kategorien(i)
            If String.IsNullOrEmpty(category.Beschreibung) AndAlso Not String.IsNullOrEmpty(beschreibung) Then
                category.Beschreibung = beschreibung
                kategorieChanged(category.Key)
                Return category.Key
            End If
            Return category.Key
        End If
    End Function
    Friend Function RemoveCategory(categoryKey As Integer, Optional ByVal pushRemovedToServer As Boolean = True) As Boolean
        Dim index As Integer = Kategorien.IndexOfKey(categoryKey)
        If index = -1 Then Return False
        ' The batch makes the recipe updates and the category removal arrive as one DataChanged
        ' event carrying all affected keys, unless an outer batch is still open.
        BeginChanges()
        For Each r In Rezepte.Values
            If r.Kategorien.Remove(categoryKey) Then rezeptChanged(r.Key)
        Next
        If pushRemovedToServer Then
            Dim c As Kategorie = Kategorien(index)
            ' Uid 0 means the category has no server identity, so nothing is queued for deletion.
            If c.Uid <> Nothing Then Sync.GelöschteKategorien.Add(c.Uid)
        End If
        ' Recipes are cleaned first, so by the time the entry is gone no recipe still lists its
        ' key.
        Kategorien.RemoveAt(index)
        kategorieChanged(categoryKey)
        EndChanges()
        Return True
    End Function
    Friend Sub MoveCategory(categoryKey As Integer, newPosition As Integer)
        Dim index As Integer = Kategorien.IndexOfKey(categoryKey)
        If index = -1 Then Return
        Dim kategorie As Kategorie = Kategorien(index)
        ' newPosition is an index in the list after removal: in a,b,c,d,e, moving b (index 1) to 3
        ' gives a,c,d,b,e.
        Kategorien.RemoveAt(index)
        Kategorien.Insert(newPosition, kategorie)
        kategorieChanged(categoryKey)
    End Sub
    Friend Sub ReplaceCategory(categoryKey As Integer, durchKategorie As Kategorie)
        ReplaceCategory(categoryKey, durchKategorie, True)
    End Sub
    Friend Sub ReplaceCategory(categoryKey As Integer, durchKategorie As Kategorie, setModified As Boolean)
        Dim index As Integer = Kategorien.IndexOfKey(categoryKey)
        If index > -1 Then
            ' The replacement inherits the old key and uid, so recipe references and the server
            ' identity stay attached.
            durchKategorie.Key = categoryKey
            durchKategorie.Uid = Kategorien(index).Uid
            If setModified Then durchKategorie.Modified = True
            Kategorien(index) = durchKategorie
            kategorieChanged(categoryKey)
        End If
    End Sub
    Public Function FindCategoryByKey(Key As Integer) As Kategorie
        Return Kategorien.Find(Function(k) k.Key = Key)
    End Function
    Friend Function FindCategoryByUid(Uid As Int64) As Kategorie
        Return Kategorien.Find(Function(k) k.Uid = Uid)
    End Function
    Friend Function AddRecipe(recipe As Rezept) As Rezept
        ' Dictionary.Add throws if the key is already present; AddNewRecipe and
        ' AddNewRecipeKeepUid assign a fresh key first.
        Rezepte.Add(recipe.Key, recipe)
        rezeptChanged(recipe.Key)
        Return recipe
    End Function
    Friend Function AddNewRecipeKeepUid(recipe As Rezept) As Rezept
        recipe.Key = FindFreeRezeptKey()
        Return AddRecipe(recipe)
    End Function
    Public Function AddNewRecipe(recipe As Rezept) As Rezept
        recipe.Key = FindFreeRezeptKey()
        ' Unlike AddNewRecipeKeepUid, the uid is cleared as well as the key replaced, so the added
        ' recipe carries no server identity.
        recipe.uUid = Nothing
        Return AddRecipe(recipe)
    End Function
#Disable Warning BC42301 ' XML-Kommentar wurde ignoriert, da er ungültig ist.
    ''' <param name="categoryKey">Eine der Kategorien</param>
    Public Function AddNewRecipe(name As String, categoryKey As Integer) As Rezept
#Enable Warning BC42301 ' XML-Kommentar wurde ignoriert, da er ungültig ist.
        Return AddNewRecipe(New Rezept(name, categoryKey))
    End Function
    Public Function RemoveRecipe(recipeKey As Integer, Optional ByVal pushRemovedToServer As Boolean = True) As Boolean
        Dim rezept As Rezept = FindRezeptByKey(recipeKey)
        If rezept IsNot Nothing AndAlso Rezepte.Remove(recipeKey) Then
            ' Queued only when the recipe had a uid; the removal is reported either way.
            If pushRemovedToServer AndAlso rezept.Uid <> Nothing Then Sync.GelöschteRezepte.Add(rezept.Uid)
            rezeptChanged(recipeKey)
            Return True
        Else
            Return False
        End If
    End Function
    Friend Function ReplaceRezept(recipeKey As Integer, durchRezept As Rezept) As Boolean
        Return ReplaceRezept(recipeKey, durchRezept, True)
    End Function
    Friend Function ReplaceRezept(recipeKey As Integer, durchRezept As Rezept, setModified As Boolean) As Boolean
        If Rezepte.ContainsKey(recipeKey) Then
            BeginChanges()

            ' Key and uid are taken from the recipe being replaced, so references and server
            ' identity survive the swap.
            durchRezept.Key = recipeKey
            durchRezept.uUid = Rezepte(recipeKey).Uid
            If setModified Then durchRezept.Modified = True
            Rezepte(recipeKey) = durchRezept
            rezeptChanged(recipeKey)

            EndChanges()
            Return True
        End If
        Return False
    End Function
#Disable Warning BC42301 ' XML-Kommentar wurde ignoriert, da er ungültig ist.
    ''' <param name="serverRezept">Die Kategorien im Rezept sind die uid-Rezepte</param>
    Public Function ConvertServerRezeptToLocal(serverRezept As RezeptUid) As Rezept
#Enable Warning BC42301 ' XML-Kommentar wurde ignoriert, da er ungültig ist.
        Dim lRezept As Rezept = serverRezept.Clone()
        ' The server copy lists category uids; each is mapped to the local key, and uids with no
        ' local category are dropped.
        lRezept.Kategorien.Clear()
        For Each c In serverRezept.Kategorien
            Dim lK As Kategorie = FindCategoryByUid(c)
            If lK IsNot Nothing Then lRezept.Kategorien.Add(lK.Key)
        Next
        Return lRezept
    End Function
    Friend Function ConvertLocalRezeptToServer(localRezept As Rezept) As RezeptUid
        Dim sRezept As RezeptUid = localRezept.cloneToRezeptUid()
        sRezept.Kategorien.Clear()
        For Each c In localRezept.Kategorien
            Dim sK As Kategorie = FindCategoryByKey(c)
            ' A category with a uid is sent by that uid; otherwise the negated local key is sent,
            ' so key 7 becomes -7.
            If sK IsNot Nothing AndAlso sK.Uid <> Nothing Then
                sRezept.Kategorien.Add(sK.Uid)
            Else
                'GLÖSCHTE Kategorie! könnte aber noch auf dem Server sein, == keine uid, dann negativer Key hinzufügen
                sRezept.Kategorien.Add(-1 * c)
            End If
        Next
        Return sRezept
    End Function
    Public Function GetRecipeListByKey(recipeKeys As IList(Of Integer)) As IList(Of Rezept)
        ' Keys without a recipe yield Nothing at their position, so the result stays aligned with
        ' the input order.
        Return (From recipeKey In recipeKeys Select FindRezeptByKey(recipeKey)).ToList()
    End Function
    Public Function GetListOfRecipeSources() As List(Of String)
        ' Only non-empty sources, each listed once, sorted with the default string comparer.
        Return (From r In Rezepte.Values Where r.Quelle.Length > 0 Select r.Quelle).Distinct().OrderBy(Function(Quelle) Quelle).ToList()
    End Function
    Public Function GetCategoryNamesJoined(categoryKeys As ICollection(Of Integer)) As String
        ' Names follow the order of categoryKeys and are separated by ", ".
        Return String.Join(", ", From k In categoryKeys Select FindCategoryByKey(k).Name)
    End Function
    Public Shared Function GetPicturePath(name As String, ByRef useBigPicture As Boolean, kochbuchBilderPfad As String, kochbuchBilderThumbPfad As String) As String
        ' The folder matching useBigPicture is tried first, then the other; on fallback the ByRef
        ' flag is flipped so the caller knows which size it got. Nothing is returned if neither
        ' file exists.
        If useBigPicture Then
            Dim p As String = Path.Combine(kochbuchBilderPfad, name)
            If File.Exists(p) Then
                Return p
            Else
                p = Path.Combine(kochbuchBilderThumbPfad, name)
                If File.Exists(p) Then
                    useBigPicture = False
                    Return p
                End If
            End If
        Else
            Dim p As String = Path.Combine(kochbuchBilderThumbPfad, name)
            If File.Exists(p) Then
                Return p
            Else
                p = Path.Combine(kochbuchBilderPfad, name)
                If File.Exists(p) Then
                    useBigPicture = True
                    Return p
                End If
            End If
        End If

        Return Nothing
    End Function
    Public Function Clone() As KochbuchData
        ' The copy gets deep copies of sync data, categories, menus and recipes. Being newly
        ' constructed, it starts with empty change sets, a batch count of zero and no DataChanged
        ' handlers.
        Dim d As New KochbuchData()
        d.Sync = Sync.Clone()
        d.Gespeichert = Gespeichert
        d.Kategorien.AddRange(Kategorien.Select(Function(kat) kat.Clone()))
        d.letzterKey = letzterKey
        d.Menüs = Menüs.Clone()
        For Each r In Rezepte.Values
            d.Rezepte.Add(r.Key, r.Clone())
        Next
        Return d
    End Function
    Private Function IClonable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
    Public Sub New()
    End Sub
    Public ReadOnly Rezepte As New Dictionary(Of Integer, Rezept)
    Public ReadOnly Kategorien As New Kategorien
    ''' <summary>
    ''' Constructed with a reference to this instance.
    ''' </summary>
    Public Menüs As New Menüs(Me)
    ''' <summary>
    ''' Cleared by rezeptChanged and kategorieChanged whenever they record keys.
    ''' </summary>
    Public Gespeichert As Boolean = True
    Public Sync As New SyncData
    Public Class SyncData
        Implements ICloneable

        ''' <summary>
        ''' Server uids of deleted recipes and categories, collected by RemoveRecipe and
        ''' RemoveCategory.
        ''' </summary>
        Friend ReadOnly GelöschteRezepte As New List(Of Long)
        Friend ReadOnly GelöschteKategorien As New List(Of Long)
        Friend Version As Int64
        Friend OnlyThumbs As Boolean
        Friend MaximumImagePixels As Int64 = 65536
        Public Token As String
        Public Email As String
        ''' <summary>
        ''' Clears pending deletions and credentials and returns Version to 0; OnlyThumbs becomes
        ''' True here, whereas a new instance starts with False.
        ''' </summary>
        Public Sub Reset()
            GelöschteKategorien.Clear()
            GelöschteRezepte.Clear()
            Version = Nothing
            OnlyThumbs = True
            MaximumImagePixels = 65536
            Token = String.Empty
            Email = String.Empty
        End Sub
        Public Function IsSet() As Boolean
            ' Synchronisation counts as configured exactly when a non-empty token is present.
            Return Not String.IsNullOrEmpty(Token)
        End Function
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Friend Function Clone() As SyncData
            Dim sd As New SyncData()

            ' The lists are copied element by element, so the clone's pending deletions change
            ' independently.
            sd.GelöschteKategorien.AddRange(GelöschteKategorien)
            sd.GelöschteRezepte.AddRange(GelöschteRezepte)
            sd.MaximumImagePixels = MaximumImagePixels
            sd.OnlyThumbs = OnlyThumbs
            sd.Version = Version
            sd.Token = Token
            sd.Email = Email
            Return sd
        End Function
    End Class
End Class
