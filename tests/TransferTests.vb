Imports System.Text.Json
Imports Xunit

<Collection("site")>
Public Class TransferTests
    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>Searches as the Transfer page does; "Tümü" is no filter.</summary>
    Private Function Search(Optional item As String = "Tümü", Optional source As String = "Tümü", Optional isyeri1 As String = "Tümü", Optional ambar2 As String = "Tümü",
                            Optional fromDate As String = "", Optional toDate As String = "") As List(Of JsonElement)
        ' Every list the test does not pass stays "Tümü", so only the given filters narrow the
        ' search.
        Dim answer = site.Call("Transfer.aspx", "girisyukleme", New With {.mlzlist = item, .kullist = "Tümü", .tarih1 = fromDate, .tarih2 = toDate, .isyerilist1 = isyeri1,
            .isyerilist2 = "Tümü", .ambarlist1 = "Tümü", .ambarlist2 = ambar2, .girisyeri = source, .cariref = "Tümü"})
        ' An empty answer means nothing matched; anything else must be a "<cok>" answer.
        Return If(answer = "", New List(Of JsonElement), Site.Rows(answer))
    End Function

    Private Function Transfer(kulyet As String) As String
        ' Each transfer gets a new session, so searches by source can single it out.
        Dim sesref = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Adds two lines of item 1, amounts 1 and 2; PostTransfer then logs in with kulyet and
        ' posts them from 001, ANA DEPO to 002, YEDEK DEPO.
        Site.Rows(site.Call("Default.aspx", "secilenurunyukleme", New With {.sesref = sesref, .user = "1-YÖNETİCİ", .secilenyukletex = "1<>1<>1,1<>1<>2"}))
        Assert.Equal("ok", site.PostTransfer(sesref, kulyet))
        Return sesref
    End Function

    <Fact>
    Public Sub PageFillsItemCustomerAndSourceLists()
        Dim page = site.Get("Transfer.aspx")
        Assert.Contains("1- DEMO TİCARET A.Ş.", page)
        Assert.Contains("<option value=""M002- BOYA"">M002- BOYA</option>", page)
        Assert.Contains("<option value=""2"">C002- XYZ A.Ş.</option>", page)
        Assert.Contains("<option value=""(LOGO)"">(LOGO)</option>", page)
    End Sub

    <Fact>
    Public Sub FiltersListBranchesWarehousesAndSalesmenByTheirNumbers()
        ' Each filter list starts with the "Tümü" option, followed by the branches that exist.
        Assert.Equal("<option value='Tümü'>Tümü</Option><option value='001, MERKEZ'>001, MERKEZ</Option><option value='002, ŞUBE'>002, ŞUBE</Option>",
            site.Call("Transfer.aspx", "isyeri1yukleme"))
        Assert.Equal("<option value='Tümü'>Tümü</Option><option value='003, ŞUBE DEPO'>003, ŞUBE DEPO</Option>", site.Call("Transfer.aspx", "ambaryukle", New With {.isyeri = "002, ŞUBE"}))
        ' A salesman's option value joins his number and code as "1-S01", but only the code is
        ' shown.
        Assert.Equal("<option value='Tümü'>Tümü</Option><option value='1-S01'>S01</Option>", site.Call("Transfer.aspx", "Satelyukleme"))
    End Sub

    <Fact>
    Public Sub SearchFindsTheProjectsAndTheErpsTransfers()
        Dim sesref = Transfer("110000")
        Dim today = Date.Today.ToString("dd.MM.yyyy")
        ' Filtering by the session as source plus today's date range leaves this transfer only;
        ' ISL "RST" marks it as one of the project's own transfers.
        Dim found = Search("M001- VİDA", sesref, "001, MERKEZ", "002, YEDEK DEPO", today, today).Single()
        Assert.Equal({"RST", "001, ANA DEPO", "C001", "deneme [1]"}, {found.GetProperty("ISL").GetString(), found.GetProperty("CAMBAR").GetString(), found.GetProperty("CRKOD").GetString(), found.GetProperty("ACK").GetString()})
        Assert.Contains("<td>M001</td>", found.GetProperty("DETAY").GetString())
        ' The same source with another branch matches nothing, so the branch filter is applied
        ' along with the source.
        Assert.Empty(Search(source:=sesref, isyeri1:="002, ŞUBE"))
        ' "(LOGO)" as source lists the ERP's own transfers instead, here one with ISL "LOGO".
        Dim erp = Search(source:="(LOGO)")
        Assert.Equal("00000001", erp.Single().GetProperty("FISNO").GetString())
        Assert.Equal("LOGO", erp.Single().GetProperty("ISL").GetString())
    End Sub

    <Fact>
    Public Sub DeletesChosenTransfersThatHaveNoErpSlip()
        Dim posted = Transfer("110000")
        Dim waiting As String = Nothing
        ' Under approval mode 4 with rights 100100, this transfer is saved without posting; the
        ' test expects it to be deleted, while the one posted above stays.
        site.WithApprovalMode("4", Sub() waiting = Transfer("100100"))
        ' Both slips' IDs, joined by commas, are sent in one delete call.
        Dim ids = site.Query("RSTDEPO", "SELECT ID FROM DEPOTRANSFIS WHERE SESREF IN ('" & posted & "','" & waiting & "') ORDER BY ID").Select(Function(r) r(0).ToString())
        ' Rights 101111 lack the delete right, so the first call is refused with the rights
        ' message and deletes nothing.
        site.LogIn("101111")
        Assert.Equal("<err>Kullanıcı Silme Yetkisi Bulunamadı.", site.Call("Transfer.aspx", "kayitsilme", New With {.secilenyukletex = String.Join(",", ids), .kulyet = "111111"}))
        site.LogIn("111111")
        Assert.Equal("ok", site.Call("Transfer.aspx", "kayitsilme", New With {.secilenyukletex = String.Join(",", ids), .kulyet = "111111"}))
        ' Only the posted transfer's slip remains, and the waiting transfer's DEPOTRANS lines are
        ' gone with its slip.
        Assert.Equal({posted}, site.Query("RSTDEPO", "SELECT SESREF FROM DEPOTRANSFIS WHERE SESREF IN ('" & posted & "','" & waiting & "')").Select(Function(r) r(0)))
        Assert.Empty(site.Query("RSTDEPO", "SELECT * FROM DEPOTRANS WHERE SESREF='" & waiting & "'"))
    End Sub

    <Fact>
    Public Sub CountsTransfersWaitingForApproval()
        ' Counts every transfer slip with ONAY 1, 2 or 3; the page answer must be that number as
        ' text.
        Dim waiting = site.Query("RSTDEPO", "SELECT COUNT(*) FROM DEPOTRANSFIS WHERE ONAY IN (1,2,3)").Single()(0)
        Assert.Equal(waiting.ToString(), site.Call("Transfer.aspx", "onaybekleyenyukleme", New With {.sesref = ""}))
    End Sub
End Class
