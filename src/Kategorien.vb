' Keeps categories as an ordered list and adds lookup by key or by normalized name ignoring case,
' free-key assignment and generation of unused names. Add(Name, Beschreibung) combines FindFreeKey
' with the normalizing Name setter of Kategorie.
Imports System.Text.RegularExpressions

Public Class Kategorien
    Inherits List(Of Kategorie)
    Private previousFreeKey As Integer
    ''' <summary>
    ''' previousFreeKey only grows, so keys freed by removal are not handed out again by this
    ''' instance; with keys 1 and 2 present and the counter at 0, the result is 3.
    ''' </summary>
    Private Function FindFreeKey() As Integer
        Do
            previousFreeKey += 1
        Loop While Any(Function(c) c.Key = previousFreeKey)
        Return previousFreeKey
    End Function

    Public Function IndexOfKey(Key As Integer) As Integer
        Return FindIndex(Function(k) k.Key = Key)
    End Function
    Public Function IndexOfName(name As String) As Integer
        name = Kategorie.NormalizeName(name)
        Return FindIndex(Function(k) String.Compare(k.Name, name, StringComparison.OrdinalIgnoreCase) = 0)
    End Function
    ''' <summary>
    ''' A trailing "-number" is continued, so "Soup-3" tries "Soup-4" and upward; a name without one
    ''' gets a suffix, so "Soup" tries "Soup-2" first.
    ''' </summary>
    Public Function GetNotExistingName(name As String) As String
        Dim m As Match = Regex.Match(name, "(.*-)([0-9]+)$")
        Dim prefix As String, i As Integer
        If m.Success Then
            prefix = m.Groups(1).Value
            i = CInt(m.Groups(2).Value)
        Else
            prefix = name & "-"
            i = 1
        End If
        Do
            i += 1
        Loop While IndexOfName(prefix & CStr(i)) <> -1
        Return prefix & CStr(i)
    End Function
    Public Overloads Function Add(Name As String, Beschreibung As String) As Integer
        Dim newKey As Integer = FindFreeKey()
        MyBase.Add(New Kategorie() With {.Name = Name, .Key = newKey, .Beschreibung = Beschreibung})
        Return newKey
    End Function
End Class
