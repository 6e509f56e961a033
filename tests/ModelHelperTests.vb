Imports ValdaVio.KochbuchLib

Public Class ModelHelperTests
    Shared Sub New()
        TestBuch.SprachdateiLaden()
    End Sub

    <Theory>
    <InlineData("1 h 30 min", 5400)>
    <InlineData("1,5 Std", 5400)>
    <InlineData("1:30", 5400)>
    <InlineData("1 / 2 h", 1800)>
    <InlineData("bei 180° 20 min", 1200)>
    <InlineData("lange", -1)>
    Public Sub ZeitAuslesen(text As String, sekunden As Integer)
        Assert.Equal(sekunden, ModelHelper.ZeitAuslesen(text))
    End Sub

    <Fact>
    Public Sub ZeitAuslesenMeldetUnbekannteEinheiten()
        Dim unbekannt = ""
        ' The second argument is -1 here. Parts with an unknown unit are collected into the string
        ' as "3 Wochen; ", while the minutes still count: 10 min gives 600.
        Assert.Equal(600, ModelHelper.ZeitAuslesen("10 min 3 Wochen", -1, unbekannt))
        Assert.Equal("3 Wochen; ", unbekannt)
    End Sub

    <Fact>
    Public Sub ZeitToStringLiestSichZurück()
        ' 90061 = 86400 + 3600 + 60 + 1, one of each unit. Zero gives an empty string, and the
        ' output is expected to parse back to the same seconds.
        Assert.Equal("1d 1h 1min 1s", ModelHelper.ZeitToString(90061))
        Assert.Equal("", ModelHelper.ZeitToString(0))
        Assert.Equal(5400, ModelHelper.ZeitAuslesen(ModelHelper.ZeitToString(5400)))
    End Sub

    <Fact>
    Public Sub NurEinLeer()
        Assert.Equal("Was soll das?", ModelHelper.NurEinLeer("  Was  soll    das?  "))
    End Sub
End Class
