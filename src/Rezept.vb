' Holds one recipe and cleans every text value as it is assigned: illegal XML characters are
' removed, the text is trimmed, and the multi-line fields also get uniform CR+LF line breaks.
' Categories are a set of keys and images a list of names. Clone and cloneToRezeptUid both copy
' through CopyContentTo, which writes the backing fields directly, because values taken from a
' source Rezept were already cleaned by its setters. IsContentEqual compares the recipe content
' but leaves out Key, Uid and Modified, so a copy under a different key still counts as equal.
Imports System.Text

Public Class Rezept

  Implements ICloneable

  Public Shared ReadOnly emptyRezept As New Rezept()

  Public Sub New()

  End Sub

  ''' <summary>
  ''' A categoryKey of zero or less adds no category.
  ''' </summary>
  Public Sub New(name As String, Optional categoryKey As Integer = 0)
    Me.Name = name
    If categoryKey > 0 Then
      Kategorien.Add(categoryKey)
    End If
  End Sub

  Private zZutaten As String = String.Empty

  Public Property Zutaten() As String
    Get
      Return zZutaten
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        zZutaten = String.Empty
      Else
        ' Only leading CR and LF are stripped, so leading spaces stay, while all trailing
        ' whitespace is trimmed. For example, CR LF then "  Mehl" then CR becomes "  Mehl".
        zZutaten = NormalizeNewLine(ModelHelper.RemoveIllegalXMLCharacters(value.TrimStart(vbCr, vbLf)).TrimEnd)
      End If
    End Set
  End Property

  Private zZubereitung As String = String.Empty

  Public Property Zubereitung() As String
    Get
      Return zZubereitung
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        zZubereitung = String.Empty
      Else
        zZubereitung = NormalizeNewLine(ModelHelper.RemoveIllegalXMLCharacters(value.TrimStart(vbCr, vbLf)).TrimEnd)
      End If
    End Set
  End Property

  Private nName As String = String.Empty

  Public Property Name() As String
    Get
      Return nName
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        nName = String.Empty
      Else
        nName = ModelHelper.RemoveIllegalXMLCharacters(value).Trim
      End If
    End Set
  End Property

  Public ReadOnly Bilder As New List(Of String)(1)

  Private sSchwierigkeitsgrad As Integer

  Public Key As Integer


  Private bBewertung As Integer

  Private qQuelle As String = String.Empty

  Private pPersonenZahl As String = String.Empty

  Private aAnmerkung As String = String.Empty

  Private kKochzeit As String = String.Empty

  Private vZubereitungszeit As String = String.Empty


  Public Property Schwierigkeitsgrad() As Integer
    Get
      Return sSchwierigkeitsgrad
    End Get
    Set(ByVal value As Integer)
      sSchwierigkeitsgrad = value
    End Set
  End Property

  Public Property Bewertung() As Integer
    Get
      Return bBewertung
    End Get
    Set(ByVal value As Integer)
      bBewertung = value
    End Set
  End Property

  Public Property Quelle() As String
    Get
      Return qQuelle
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        qQuelle = String.Empty
      Else
        qQuelle = ModelHelper.RemoveIllegalXMLCharacters(value).Trim
      End If
    End Set
  End Property

  Public Property Personenzahl() As String
    Get
      Return pPersonenZahl
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        pPersonenZahl = String.Empty
      Else
        pPersonenZahl = ModelHelper.RemoveIllegalXMLCharacters(value).Trim
      End If
    End Set
  End Property

  Public Property Anmerkung() As String
    Get
      Return aAnmerkung
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        aAnmerkung = String.Empty
      Else
        aAnmerkung = ModelHelper.RemoveIllegalXMLCharacters(value).Trim
      End If
    End Set
  End Property

  Public Property Kochzeit() As String
    Get
      Return kKochzeit
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        kKochzeit = String.Empty
      Else
        ' Cleaned through ModelHelper.NurEinLeer instead of the Trim used by the other text
        ' fields.
        kKochzeit = ModelHelper.NurEinLeer(ModelHelper.RemoveIllegalXMLCharacters(value))
      End If
    End Set
  End Property

  Public Property Zubereitungszeit() As String
    Get
      Return vZubereitungszeit
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        vZubereitungszeit = String.Empty
      Else
        vZubereitungszeit = ModelHelper.NurEinLeer(ModelHelper.RemoveIllegalXMLCharacters(value))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Which key counts as first follows the enumeration order of the HashSet, and MoveNext's result
  ''' is not checked.
  ''' </summary>
  Public Function GetFirstCategoryKey() As Integer
    Using enu As IEnumerator(Of Integer) = Kategorien.GetEnumerator()
      enu.MoveNext()
      Return enu.Current
    End Using
  End Function

  Public ReadOnly Kategorien As New HashSet(Of Integer)()

  ''' <summary>
  ''' Friend, so that CopyContentTo can set it on the copy while Uid stays read-only outside the
  ''' assembly.
  ''' </summary>
  Friend uUid As Long = 0

  Public ReadOnly Property Uid As Long
    Get
      Return uUid
    End Get
  End Property

  ''' <summary>
  ''' Joins the fields with no separators and writes the integers as decimal text. Categories,
  ''' images and Key are not included.
  ''' </summary>
  Public Function GetRezeptInhalt() As String
    Return Name & Zutaten & Zubereitung & Schwierigkeitsgrad & Personenzahl & Zubereitungszeit & Kochzeit &
           Bewertung & Quelle & Anmerkung
  End Function

  ''' <summary>
  ''' Compares the backing fields and ignores Key, Uid and Modified. Categories are compared
  ''' regardless of order, but images must match in the same order. A value that is Nothing or not a
  ''' Rezept gives False.
  ''' </summary>
  Public Function IsContentEqual(obj As Object) As Boolean
    Dim vergleich As Rezept = TryCast(obj, Rezept)
    If vergleich Is Nothing OrElse
       vergleich.nName <> nName OrElse
       vergleich.zZutaten <> zZutaten OrElse
       vergleich.zZubereitung <> zZubereitung OrElse
       vergleich.aAnmerkung <> aAnmerkung OrElse
       vergleich.qQuelle <> qQuelle OrElse
       vergleich.pPersonenZahl <> pPersonenZahl OrElse
       vergleich.bBewertung <> bBewertung OrElse
       vergleich.sSchwierigkeitsgrad <> sSchwierigkeitsgrad OrElse
       vergleich.kKochzeit <> kKochzeit OrElse
       vergleich.vZubereitungszeit <> vZubereitungszeit Then

      Return False
    End If
    If Not vergleich.Kategorien.SetEquals(Me.Kategorien) Then
      Return False
    End If
    If vergleich.Bilder.Count <> Bilder.Count Then
      Return False
    End If
    For i As Integer = 0 To vergleich.Bilder.Count - 1
      If Bilder(i) <> vergleich.Bilder(i) Then
        Return False
      End If
    Next i
    Return True
  End Function

  ''' <summary>
  ''' Keeps Key, Uid and Modified. The copy gets its own image list and category set, so changing
  ''' them does not touch the original.
  ''' </summary>
  Public Shadows Function Clone() As Rezept
    Dim rez As New Rezept
    CopyContentTo(rez)
    Return rez
  End Function

  Private Function Clone1() As Object Implements ICloneable.Clone
    Return Clone()
  End Function

  Public Function cloneToRezeptUid() As RezeptUid
    Dim rez As New RezeptUid
    CopyContentTo(rez)
    Return rez
  End Function

  ''' <summary>
  ''' Lists are appended to rather than replaced, so the target must be new, as it is for both
  ''' callers.
  ''' </summary>
  Private Sub CopyContentTo(ziel As Rezept)
    ziel.Key = Key
    ziel.uUid = Uid
    ziel.Modified = Modified
    ziel.nName = nName
    ziel.zZutaten = zZutaten
    ziel.zZubereitung = zZubereitung
    ziel.aAnmerkung = aAnmerkung
    ziel.qQuelle = qQuelle
    ziel.pPersonenZahl = pPersonenZahl
    ziel.bBewertung = bBewertung
    ziel.sSchwierigkeitsgrad = sSchwierigkeitsgrad
    ziel.kKochzeit = kKochzeit
    ziel.vZubereitungszeit = vZubereitungszeit
    ziel.Bilder.AddRange(Bilder)
    ziel.Kategorien.UnionWith(Kategorien)
  End Sub

  Public Overrides Function ToString() As String
    Return nName
  End Function


  Public Modified As Boolean


  ''' <summary>
  ''' Converts each standalone CR or LF into CR+LF and leaves existing CR+LF pairs as they are. For
  ''' example, "a" CR "b" LF "c": at position 1, "a" and CR+LF are appended and start becomes 2; at
  ''' position 3, "b" and CR+LF are appended and start becomes 4; at the end, "c" is appended.
  ''' </summary>
  Private Shared Function NormalizeNewLine(text As String) As String
    Static sb As New StringBuilder
    Dim start As Integer
    Dim ret As String
    ' The Static builder lives on across calls, so it has to be emptied first.
    sb.Length = 0
    Static CR As Char = ChrW(13), LF As Char = ChrW(10)
    start = 0
    For pos = 0 To text.Length - 1
      Select Case text.Chars(pos)
        Case CR
          ' A standalone CR is changed into a CR + LF
          ' Existing CR+LF, on the other hand, is left unchanged. 
          If pos + 1 < text.Length AndAlso text.Chars(pos + 1) = LF Then
            ' Skipping the LF keeps the LF case from adding a second line break for the same pair.
            pos += 1
          Else
            sb.Append(text, start, pos - start)
            sb.Append(vbCrLf)
            start = pos + 1
          End If
        Case LF
          ' A standalone LF is changed into a CR + LF.
          sb.Append(text, start, pos - start)
          sb.Append(vbCrLf)
          start = pos + 1
      End Select
    Next
    ' start stays 0 only when no line break was converted, so the input is returned without
    ' building a new string.
    If start = 0 Then
      'Keine Änderung
      ret = text
    Else
      sb.Append(text, start, text.Length - start)
      ret = sb.ToString
    End If
    Return ret
  End Function

End Class
