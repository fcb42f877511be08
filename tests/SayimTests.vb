Imports System.Text.Json
Imports Xunit

<Collection("site")>
Public Class SayimTests
    Private ReadOnly site As Site
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own eight-character session
    ''' and its count lines never mix with another test's.
    ''' </summary>
    Private ReadOnly sesref As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' An empty answer means the session has no lines; any other answer must start with
    ''' "&lt;cok&gt;", or Site.Rows fails the test.
    ''' </summary>
    Private Function Lines() As List(Of JsonElement)
        Dim answer = site.Call("sayim.aspx", "girisyukleme", New With {.sesref = sesref})
        Return If(answer = "", New List(Of JsonElement), Site.Rows(answer))
    End Function

    ''' <summary>
    ''' Entries are "itemref&lt;&gt;unitref&lt;&gt;amount" joined by commas and counted against 001,
    ''' ANA DEPO; the reloaded lines are mapped from item CODE to line ID, so two lines of one item
    ''' would make ToDictionary throw.
    ''' </summary>
    Private Function Add(entries As String) As Dictionary(Of String, String)
        Site.Rows(site.Call("sayim.aspx", "secilenurunyukleme", New With {.sesref = sesref, .user = "1-YÖNETİCİ", .secilenyukletex = entries, .cikisambarno = "001, ANA DEPO"}))
        Return Lines().ToDictionary(Function(l) l.GetProperty("CODE").GetString(), Function(l) l.GetProperty("ID").GetString())
    End Function

    Private Sub GiveLot(id As String, amount As String)
        ' The "<>"-joined datatex carries the line ID, the amount and LOT-A; the saved
        ' DEPOSAYIMSERILOT row later shows that amount as MIKTAR and LOT-A as SERILOT.
        Assert.Equal("ok", site.Call("sayim.aspx", "serilotkaydet", New With {.DTRANSREF = id, .datatex = "1<>" & id & "<>" & amount & "<>31.12.2027<>LOT-A<>1<>2"}))
    End Sub

    ''' <summary>
    ''' Saves the session as a count slip for 001, ANA DEPO under 3-SAYIMCI; the answer is "ok", a
    ''' "&lt;serierr&gt;" message, or "" when the session has no lines left to save.
    ''' </summary>
    Private Function Save() As String
        Return site.Call("sayim.aspx", "KayitYap", New With {.sesref = sesref, .isyeri1 = "001, MERKEZ", .ambar1 = "001, ANA DEPO",
            .transfertarihi = Date.Today.ToString("dd.MM.yyyy"), .aciklama = "sayım", .ted = "3-SAYIMCI", .kulyet = "111111"})
    End Function

    <Fact>
    Public Sub PageShowsFirmAndPeriod()
        Assert.Contains("1- DEMO TİCARET A.Ş.   1- (01.01.2026-31.12.2026)", site.Get("sayim.aspx"))
    End Sub

    <Fact>
    Public Sub CountingUserLogsInWithStoredPassword()
        ' The answer is split on "-#-", and its sixth field tells ok or err; password 1234 for
        ' user 1 comes from Site.Administrator, which the fixture saved.
        Assert.Equal("ok", site.Call("sayim.aspx", "Satelyukleme", New With {.userid = "1", .pass = "1234"}).Split("-#-")(5))
        Assert.Equal("err", site.Call("sayim.aspx", "Satelyukleme", New With {.userid = "1", .pass = "yanlis"}).Split("-#-")(5))
    End Sub

    <Fact>
    Public Sub BranchAndWarehouseFollowTheUsersWarehouseRights()
        Try
            ' DEPOCU gets the location field "-2_3-" and nothing else; the branch and warehouse
            ' lists for user 2 then offer only 002, ŞUBE and 003, ŞUBE DEPO.
            site.SaveUsers(Site.Administrator, "2<1>DEPOCU<1>1<1>000001<1><1><1>-2_3-<1><1><1><1><1>1")
            Assert.Equal("<option value='002, ŞUBE'>002, ŞUBE</Option>-#-", site.Call("sayim.aspx", "isyeri1yukleme", New With {.userid = "2", .isyeri1 = ""}))
            Assert.Equal("<option selected value='003, ŞUBE DEPO'>003, ŞUBE DEPO</Option>-#-", site.Call("sayim.aspx", "ambaryukle", New With {.userid = "2", .isyeri = "002, ŞUBE", .ambar1 = "003, ŞUBE DEPO"}))
        Finally
            site.SaveUsers(Site.Administrator)
        End Try
    End Sub

    <Fact>
    Public Sub FoundItemsAreAddedWithTheOnHandStock()
        ' A single match answers "<barkod>" and "<>"-joined fields, while a text search such as
        ' MATKAP answers "<cok>" rows that carry the on-hand AMBARMIKTAR.
        Dim find = Function(text As String) site.Call("sayim.aspx", "Stokyukleme", New With {.barkodkodack = text, .cikisambarno = "001, ANA DEPO"})
        Assert.Equal("<barkod>1<>2<>1<>", find("8690000000011"))
        Assert.Equal("<barkod>2<>1<>1.25<>", find("270000101250"))
        Assert.Equal("<barkod>3<>0<>1<>", find("SN-001"))
        Assert.Equal("2", Site.Rows(find("MATKAP")).Single().GetProperty("AMBARMIKTAR").GetString())
        ' Two entries, item 1 with unit 1 amount 90 and item 3 with unit 0 amount 1; each line
        ' keeps the count in MIKTAR and the stock on hand in DMIKTAR, e.g. M001 90 against 100.
        Add("1<>1<>90,3<>0<>1")
        Assert.Equal({"M001:90:100", "M003:1:2"}, Lines().Select(Function(l) l.GetProperty("CODE").GetString() & ":" & l.GetProperty("MIKTAR").GetString() & ":" & l.GetProperty("DMIKTAR").GetString()))
    End Sub

    <Fact>
    Public Sub CountLinesChangeAmountAndUnitAndAreDeleted()
        Dim ids = Add("1<>2<>1,2<>1<>5,3<>1<>1")
        Assert.Equal("ok", site.Call("sayim.aspx", "miktarguncelle", New With {.secilenid = ids("M001"), .miktar = "95"}))
        Assert.Equal("ok", site.Call("sayim.aspx", "birimguncelle", New With {.secilenid = ids("M001"), .birim = "ADET", .birimref = "1"}))
        ' Both changes land on the DEPOSAYIMTRANS row, and DMIKTAR stays at the on-hand 100; Query
        ' gives integers as Long and text as String, so it is compared as text here only where the
        ' column holds text.
        Assert.Equal(New Object() {"95", "100", "1"}, site.Query("RSTDEPO", "SELECT MIKTAR, DMIKTAR, BIRIMREF FROM DEPOSAYIMTRANS WHERE ID=" & ids("M001")).Single())
        Assert.Equal("ok", site.Call("sayim.aspx", "secilenurunsil", New With {.secilenid = ids("M002")}))
        Assert.Equal({"M001", "M003"}, Lines().Select(Function(l) l.GetProperty("CODE").GetString()))
        ' tumurunsil removes every line of the session, so Lines takes its empty-answer branch.
        Assert.Equal("ok", site.Call("sayim.aspx", "tumurunsil", New With {.sesref = sesref}))
        Assert.Empty(Lines())
    End Sub

    <Fact>
    Public Sub TrackedCountLinesGetLotsAndSerials()
        Dim ids = Add("2<>1<>12")
        ' With tracktype 1, LOT-A is the only lot listed for item 2 in 001, ANA DEPO.
        Dim lots = Site.Rows(site.Call("sayim.aspx", "serilotyukleme", New With {.depotransref = ids("M002"), .tracktype = "1", .itemref = "2", .birimref = "1", .ambarno = "001, ANA DEPO"}))
        Assert.Equal("LOT-A", lots.Single().GetProperty("SERILOTNOCODE").GetString())
        GiveLot(ids("M002"), "12")
        ' SQLite gives integers as Long and reals as Double, hence 1L and 12.0.
        Assert.Equal(New Object() {1L, 12.0, "LOT-A", 1L}, site.Query("RSTDEPO", "SELECT SLTRANSREF, MIKTAR, SERILOT, TIP FROM DEPOSAYIMSERILOT WHERE DTRANSREF=" & ids("M002")).Single())
        ' SRLOK becomes 1 once the lot amount, 12, covers the line's 12.
        Assert.Equal("1", Lines().Single().GetProperty("SRLOK").GetString())
    End Sub

    <Fact>
    Public Sub SavedCountWaitsForApprovalWithItsLines()
        Dim ids = Add("1<>1<>90,2<>1<>12")
        GiveLot(ids("M002"), "12")
        Assert.Equal("ok", Save())
        ' The slip is found by its session; ONAY 0 is the waiting state and KULREF 3 comes from
        ' "3-SAYIMCI".
        Dim fis = site.Query("RSTDEPO", "SELECT ID, AMBAR, KULREF, ONAY FROM DEPOSAYIMFIS WHERE SESREF='" & sesref & "'").Single()
        Assert.Equal(New Object() {"001, ANA DEPO", "3", 0L}, fis.Skip(1).ToArray())
        ' Every line of the session is marked DRM 1 and linked to the slip's ID.
        Assert.All(site.Query("RSTDEPO", "SELECT DRM, FISREF FROM DEPOSAYIMTRANS WHERE SESREF='" & sesref & "'"), Sub(r) Assert.Equal(New Object() {1L, fis(0)}, r))
        ' A second save finds no unsaved lines and answers "".
        Assert.Equal("", Save())
    End Sub

    <Fact>
    Public Sub SavingIsRefusedForZeroOrMissingLotAmounts()
        ' A line with amount 0 is refused first; after it is raised to 12, a lot of 10 leaves 2
        ' uncovered and the save is refused again, and no slip is written for the session.
        Dim ids = Add("2<>1<>0")
        Assert.Equal("<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu.", Save())
        site.Call("sayim.aspx", "miktarguncelle", New With {.secilenid = ids("M002"), .miktar = "12"})
        GiveLot(ids("M002"), "10")
        Assert.Equal("<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu.", Save())
        Assert.Empty(site.Query("RSTDEPO", "SELECT * FROM DEPOSAYIMFIS WHERE SESREF='" & sesref & "'"))
    End Sub

    <Fact>
    Public Sub ShowsObjectsStateAndWaitingCount()
        ' The flag answer is "" or "Connectionok", depending on whether the ERP objects are
        ' connected.
        Assert.Contains(site.Call("sayim.aspx", "ObjectConnection", New With {.value = "ConnectionFlag"}), {"", "Connectionok"})
        ' The waiting count is read from transfer slips (DEPOTRANSFIS) with ONAY 1 to 3, not from
        ' count slips, and the page must give the same number.
        Dim waiting = site.Query("RSTDEPO", "SELECT COUNT(*) FROM DEPOTRANSFIS WHERE ONAY IN (1,2,3)").Single()(0)
        Assert.Equal(waiting.ToString(), site.Call("sayim.aspx", "onaybekleyenyukleme", New With {.sesref = sesref}))
    End Sub
End Class
