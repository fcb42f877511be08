Imports System.IO
Imports System.Text.Json
Imports Xunit

''' <summary>
''' Shares the single Site fixture with every other "site" collection class, so xUnit runs them one
''' after another and anything a test saves (users, ayar.ini) is seen by the next test; each test
''' that changes users restores the administrator in Finally.
''' </summary>
<Collection("site")>
Public Class ParametreTests
    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' The kullaniciyukleme answer is parsed as bare comma-joined JSON objects wrapped in brackets
    ''' here, not through Site.Rows, so it carries no "&lt;cok&gt;" prefix.
    ''' </summary>
    Private Function Users() As List(Of JsonElement)
        Return JsonSerializer.Deserialize(Of List(Of JsonElement))("[" & site.Call("parametre.aspx", "kullaniciyukleme") & "]")
    End Function

    <Fact>
    Public Sub PageOpensWithTheApprovalModeOfTheSettingsFile()
        ' The fixture saved Site.Administrator, whose last field is 1, so radio value 1 must be
        ' the checked approval mode.
        Assert.Matches("value=""1"" checked=""checked""", site.Get("parametre.aspx"))
    End Sub

    <Fact>
    Public Sub ListsTheErpUsers()
        Dim names = Users().Select(Function(u) u.GetProperty("KUL").GetString())
        Assert.Equal({"YÖNETİCİ", "DEPOCU", "SAYIMCI"}, names)
    End Sub

    <Fact>
    Public Sub SavesUsersRightsLocationsAndApprovalMode()
        Try
            ' Each user row is fields joined by "<1>", beginning with id, name, password and
            ' rights; the last field, 3, is the approval mode that the ayar.ini check below
            ' expects as onayparam=3.
            site.SaveUsers("2<1>DEPOCU<1>1234<1>101100<1>001, MERKEZ_001, ANA DEPO<1>002, ŞUBE_003, ŞUBE DEPO<1>-1_1--2_3-<1>-1_1-<1>-2_3-<1>-1_1-<1>-2_3-<1>3")
            ' Users come back in the order YÖNETİCİ, DEPOCU, SAYIMCI, so index 1 is DEPOCU.
            Dim depocu = Users()(1)
            Assert.Equal("1234", depocu.GetProperty("PASS").GetString())
            Assert.Contains("id=""y3a1""  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked", depocu.GetProperty("YETKI").GetString())
            Assert.Contains("<option selected value='002, ŞUBE_003, ŞUBE DEPO'>", depocu.GetProperty("GISAMB").GetString())
            Assert.Contains("value=-2_3- checked", depocu.GetProperty("TLGIROY").GetString())
            Assert.Contains("onayparam=3", File.ReadAllText(Path.Combine(site.Root, "ayar.ini")))
            ' A row list holding a short SAYIMCI row is refused with an "<err>" answer; the next
            ' check shows DEPOCU still stored with password 1234.
            Assert.StartsWith("<err>", site.Call("parametre.aspx", "kaydet", New With {.datatex = {Site.Administrator, "3<1>SAYIMCI<1>1234"}}))
            Assert.Equal("1234", Users()(1).GetProperty("PASS").GetString())
        Finally
            site.SaveUsers(Site.Administrator)
        End Try
    End Sub

    <Fact>
    Public Sub DeletingAllRightsEmptiesTheUsers()
        Try
            site.Call("parametre.aspx", "kulsil")
            ' After kulsil every listed user remains, but each has an empty PASS.
            Assert.All(Users(), Sub(u) Assert.Equal("", u.GetProperty("PASS").GetString()))
        Finally
            site.SaveUsers(Site.Administrator)
        End Try
    End Sub

    <Fact>
    Public Sub WrongMasterPasswordIsRefused()
        Assert.Equal("err", site.Call("parametre.aspx", "mastergiris", New With {.password = "yanlis"}))
        ' The current time as HHmm is refused as well; only the fixture's password opens the page.
        Assert.Equal("err", site.Call("parametre.aspx", "mastergiris", New With {.password = Date.Now.ToString("HHmm")}))
        ' alone:=True posts from a new HttpClient without the master login of the shared client,
        ' so kaydet answers with the no-master-password error.
        Assert.Equal("<err>Ana Şifre Girilmedi.", site.Call("parametre.aspx", "kaydet", New With {.datatex = {Site.Administrator}}, alone:=True))
    End Sub
End Class
