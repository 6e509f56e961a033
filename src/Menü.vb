''' <summary>
''' A list of menus that, when given a KochbuchData, listens to its DataChanged event and keeps the
''' recipe references inside every menu current. Each Menü holds Menüpunkt entries found by name,
''' and each Menüpunkt holds MenüRezept entries that point to a recipe by key and keep a copy of its
''' name. When recipes change, DataChanged walks every menu, menu item and menu recipe, refreshing
''' the entries whose recipe still exists and unlinking those whose recipe is gone. Clone copies the
''' whole hierarchy deeply and shares only the KochbuchData, and Dispose removes the event handler.
''' </summary>
Public Class Menüs
  Inherits List(Of Menü)
  Implements ICloneable, IDisposable

  Private kb As KochbuchData
  Public Sub New(kb As KochbuchData)
    If kb IsNot Nothing Then
      Me.kb = kb
      ' The handler stays registered until Dispose is called; a list built with Nothing never
      ' reacts to data changes.
      AddHandler kb.DataChanged, AddressOf DataChanged
    End If
  End Sub

  Public Shadows Function Clone() As Menüs
    ' Building the copy with kb registers a separate handler for it, so each clone needs its own
    ' Dispose.
    Dim kopie As New Menüs(kb)
    ForEach(Sub(menu) kopie.Add(menu.Clone))
    Return kopie
  End Function

  Private Function Clone1() As Object Implements ICloneable.Clone
    Return Clone()
  End Function

  ''' <summary>
  ''' Each changed key still present in kb.Rezepte becomes a refresh, and each missing key becomes a
  ''' removal. For example, with keys {3, 7} where only 3 still exists, entries with key 7 are
  ''' unlinked and entries with key 3 take the current name and key of recipe 3.
  ''' </summary>
  Public Sub DataChanged(kategorienKey As ICollection(Of Integer), rezepteKey As ICollection(Of Integer), bilderKey As ICollection(Of String))
    Dim zuLoeschendeRezeptKey As New HashSet(Of Integer)
    Dim zuAktualisierendeRezeptKey As New Dictionary(Of Integer, Rezept)

    For Each rezeptKey In rezepteKey
      Dim gefunden As Rezept = Nothing
      If kb.Rezepte.TryGetValue(rezeptKey, gefunden) Then
        zuAktualisierendeRezeptKey.Add(rezeptKey, gefunden)
      Else
        zuLoeschendeRezeptKey.Add(rezeptKey)
      End If
    Next

    ' When no recipe keys are passed, the walk over all menus is skipped.
    If zuLoeschendeRezeptKey.Count > 0 OrElse zuAktualisierendeRezeptKey.Count > 0 Then
      For Each menu In Me
        For Each punkt In menu.Menüpunkte
          For Each rezepteInMenüPunkt In punkt.Rezepte

            Dim zuAktualisierendeRezept As Rezept = Nothing

            ' Removal is checked first, but a key lands in only one of the two collections, so the
            ' order does not change the outcome.
            If zuLoeschendeRezeptKey.Contains(rezepteInMenüPunkt.Key) Then
              rezepteInMenüPunkt.SetzeRezept(Nothing)
            ElseIf zuAktualisierendeRezeptKey.TryGetValue(rezepteInMenüPunkt.Key, zuAktualisierendeRezept) Then
              rezepteInMenüPunkt.SetzeRezept(zuAktualisierendeRezept)
            End If
          Next
        Next
      Next
    End If
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If kb IsNot Nothing Then
          RemoveHandler kb.DataChanged, AddressOf DataChanged
        End If
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
#End Region
End Class
Public Class Menü
  Implements ICloneable

  Public Sub New(name As String, beschreibung As String)
    nName = name
    bBeschreibung = beschreibung
  End Sub

  Public Shadows Function Clone() As Menü
    Dim kopie As New Menü(nName, bBeschreibung)
    kopie.Menüpunkte.Capacity = Menüpunkte.Count
    For Each pu In Menüpunkte
      kopie.Menüpunkte.Add(pu.Clone())
    Next
    Return kopie
  End Function

  Private Function Clone1() As Object Implements ICloneable.Clone
    Return Clone()
  End Function

  Private nName As String
  Public Property Name() As String
    Get
      Return nName
    End Get
    Set(ByVal value As String)
      ' Only the setter replaces character code 20 with a pilcrow; the constructor stores its
      ' arguments unchanged, and a Nothing value here throws.
      nName = value.Replace(ChrW(20), "¶"c)
    End Set
  End Property
  Private bBeschreibung As String
  Public Property Beschreibung() As String
    Get
      Return bBeschreibung
    End Get
    Set(ByVal value As String)
      bBeschreibung = value.Replace(ChrW(20), "¶"c)
    End Set
  End Property

  Public ReadOnly Menüpunkte As New List(Of Menüpunkt)

  ''' <summary>
  ''' Returns the first item whose name matches exactly, so with duplicate names the later items are
  ''' never found.
  ''' </summary>
  Public Function FindMenüPunktByName(Name As String) As Menüpunkt
    For Each pu In Menüpunkte
      If pu.Name = Name Then
        Return pu
      End If
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' A missing menu item is created and added at the end of the list.
  ''' </summary>
  Public Sub AddRezeptToMenüPunkt(rezept As MenüRezept, menüPunktName As String)
    Dim punkt = FindMenüPunktByName(menüPunktName)
    If punkt Is Nothing Then
      punkt = New Menüpunkt(menüPunktName)
      Menüpunkte.Add(punkt)
    End If
    punkt.Rezepte.Add(rezept)
  End Sub

  ''' <summary>
  ''' Removal is by reference, since MenüRezept does not override Equals. If the old item does not
  ''' exist, nothing is moved or added.
  ''' </summary>
  Public Sub MoveRezeptToMenüPunkt(rezept As MenüRezept, altMenüPunktName As String, menüPunktName As String)
    Dim punkt = FindMenüPunktByName(altMenüPunktName)
    If punkt IsNot Nothing Then
      punkt.Rezepte.Remove(rezept)
      AddRezeptToMenüPunkt(rezept, menüPunktName)
    End If
  End Sub

  Public Sub SwapMenüpunkte(index1 As Integer, index2 As Integer)
    Dim save As Menüpunkt = Menüpunkte(index1)
    Menüpunkte(index1) = Menüpunkte(index2)
    Menüpunkte(index2) = save
  End Sub

End Class
Public Class Menüpunkt
  Public Sub New(Name As String)
    ' The name is trimmed and cleaned here as well as in the setter, and a Nothing name throws.
    nName = Name.Trim.Replace(ChrW(20), "¶"c)
  End Sub

  Public Shadows Function Clone() As Menüpunkt
    Dim kopie As New Menüpunkt(nName)
    kopie.Rezepte.Capacity = Rezepte.Count
    For Each rez In Rezepte
      kopie.Rezepte.Add(rez.Clone())
    Next
    Return kopie
  End Function

  Private nName As String
  Public Property Name() As String
    Get
      Return nName
    End Get
    Set(ByVal value As String)
      nName = value.Trim.Replace(ChrW(20), "¶"c)
    End Set
  End Property


  Public ReadOnly Rezepte As New List(Of MenüRezept)

  Public Sub SwapMenüRezepte(index1 As Integer, index2 As Integer)
    Dim save As MenüRezept = Rezepte(index1)
    Rezepte(index1) = Rezepte(index2)
    Rezepte(index2) = save
  End Sub
End Class

Public Class MenüRezept
  Public Sub New(name As String, key As Integer)
    nName = name
    kKey = key
  End Sub

  ''' <summary>
  ''' Copies only key and name, so the copy is detached from the original.
  ''' </summary>
  Public Shadows Function Clone() As MenüRezept
    Return New MenüRezept(nName, kKey)
  End Function

  Private kKey As Integer
  Public Property Key() As Integer
    Get
      Return kKey
    End Get
    Set(ByVal value As Integer)
      kKey = value
    End Set
  End Property

  Private nName As String

  Public Property Name() As String
    Get
      Return nName
    End Get
    Set(ByVal value As String)
      nName = value.Replace(ChrW(20), "¶"c)
    End Set
  End Property

  ''' <summary>
  ''' With Nothing, the key becomes -1 but the old name stays, so the entry still shows the last
  ''' known recipe name.
  ''' </summary>
  Public Sub SetzeRezept(rezept As Rezept)
    If rezept Is Nothing Then
      kKey = -1
    Else
      kKey = rezept.Key
      nName = rezept.Name
    End If
  End Sub

End Class
