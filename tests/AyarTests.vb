Imports System.IO
Imports Xunit

''' <summary>
''' xUnit runs the classes of one collection one after another, so the shared site and its settings
''' file are not changed by two tests of this collection at once.
''' </summary>
<Collection("site")>
Public Class AyarTests
    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    <Fact>
    Public Sub SettingsPageShowsTheSettingsFile()
        Dim page = site.Get("ayar.aspx")
        Assert.Contains("value=""127.0.0.1"" name=""sqlserver""", page)
        Assert.Contains("value=""LOGODB"" name=""logodatabase""", page)
    End Sub

    <Fact>
    Public Sub SavedSettingsAreWrittenAndShownAndGateTheMasterPassword()
        Dim values = New With {.sqlserver = "127.0.0.1", .sqlport = "14331", .sauser = "sa", .pasword = "sa", .rstdatabase = "RSTDEPO",
            .logodatabase = "LOGODB", .firmano = "1", .donemno = "1", .objuser = "LOGO", .objpasword = "", .objcek = "False",
            .masterpastextex = "gizli", .kulfirmatex = "", .kulgruptex1 = "", .kulgruptex2 = "", .kulgruptex3 = "", .kulgruptex4 = "", .kulgruptex5 = "7"}
        ' The same values are refused with the error text when alone is set, and the ordinary call
        ' that follows accepts them.
        Assert.Equal("<err>Ana Şifre Girilmedi.", site.Call("ayar.aspx", "kaydet", values, alone:=True))
        Assert.Equal("ok", site.Call("ayar.aspx", "kaydet", values))
        Dim ini = File.ReadAllText(Path.Combine(site.Root, "ayar.ini"))
        Assert.Contains("UserGroup5=7", ini)
        Assert.Contains("masterpassword=gizli", ini)
        Assert.Contains("value=""7"" name=""kulgrup5""", site.Get("ayar.aspx"))
        Assert.Equal("ok", site.Call("ayar.aspx", "mastergiris", New With {.password = "gizli"}))
        Assert.Equal("err", site.Call("ayar.aspx", "mastergiris", New With {.password = "yanlis"}))
        ' A password equal to the current hour and minute, such as 1432 at 14:32, is also refused.
        Assert.Equal("err", site.Call("ayar.aspx", "mastergiris", New With {.password = Date.Now.ToString("HHmm")}))
        ' Clearing the fifth user group and saving again leaves the shared settings file without
        ' it for the tests that follow.
        values.kulgruptex5 = ""
        Assert.Equal("ok", site.Call("ayar.aspx", "kaydet", values))
    End Sub
End Class
