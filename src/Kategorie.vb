''' <summary>
''' Holds one recipe category: a cleaned name and description, an integer key, a server uid and a
''' modified flag. The setters are Friend, so code outside the assembly can read these values but
''' not change them. Clone copies the fields as they are, and IsContentEqual compares name and
''' description only, ignoring Key, Uid and Modified.
''' </summary>
Public Class Kategorie
    Implements ICloneable
    Private nName As String
    Private bBeschreibung As String = String.Empty
    Private kKey As Integer
    Friend Uid As Int64 = Nothing
    Friend Modified As Boolean

    Public Sub New()
    End Sub
    Public Sub New(Name As String, Beschreibung As String)
        Me.Name = Name
        Me.Beschreibung = Beschreibung
    End Sub

    ''' <summary>
    ''' Replaces every '|' with '/', strips what ModelHelper.RemoveIllegalXMLCharacters removes,
    ''' then trims, so "Soup|Stew " becomes "Soup/Stew". Kategorien.IndexOfName applies it too, so
    ''' lookups match stored names.
    ''' </summary>
    Public Shared Function NormalizeName(name As String) As String
        Return ModelHelper.RemoveIllegalXMLCharacters(name.Replace("|"c, "/"c)).Trim()
    End Function
    Public Property Name As String
        Get
            Return nName
        End Get
        Friend Set(value As String)
            nName = NormalizeName(value)
        End Set
    End Property
    Public Property Beschreibung As String
        Get
            Return bBeschreibung
        End Get
        Friend Set(value As String)
            bBeschreibung = ModelHelper.RemoveIllegalXMLCharacters(value).Trim()
        End Set
    End Property
    Public Property Key As Integer
        Get
            Return kKey
        End Get
        Friend Set(value As Integer)
            kKey = value
        End Set
    End Property
    Public Overrides Function toString() As String
        Return nName
    End Function
    Public Function Clone() As Kategorie
        ' Assigns the backing fields directly, bypassing the setters, so values are not normalized
        ' again.
        Return New Kategorie() With {.bBeschreibung = bBeschreibung, .kKey = kKey, .Modified = Modified, .nName = nName, .Uid = Uid}
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
    Public Function IsContentEqual(kategorie As Kategorie) As Boolean
        Return Me.Name = kategorie.Name AndAlso Me.Beschreibung = kategorie.Beschreibung
    End Function
End Class
