Imports System.IO
Imports Xunit

<Collection("site")>
Public Class SayimfisTests
    Private ReadOnly site As Site
    ''' <summary>
    ''' Also the DOCODE of the ERP slips that approval writes, which is how the approval test finds
    ''' them.
    ''' </summary>
    Private ReadOnly sesref As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>A count of 90 M001 (100 on hand) and 12 lot-tracked M002 (10 on hand) saved through the sayim page; its slip's ID.</summary>
    Private Function Count() As String
        Site.Rows(site.Call("sayim.aspx", "secilenurunyukleme", New With {.sesref = sesref, .user = "1-YÖNETİCİ", .secilenyukletex = "1<>1<>90,2<>1<>12", .cikisambarno = "001, ANA DEPO"}))
        ' Count adds one line per item, so the M002 line is the single row with ITEMREF 2.
        Dim lot = site.Query("RSTDEPO", "SELECT ID FROM DEPOSAYIMTRANS WHERE ITEMREF=2 AND SESREF='" & sesref & "'").Single()(0).ToString()
        Assert.Equal("ok", site.Call("sayim.aspx", "serilotkaydet", New With {.DTRANSREF = lot, .datatex = "1<>" & lot & "<>12<>31.12.2027<>LOT-A<>1<>2"}))
        Assert.Equal("ok", site.Call("sayim.aspx", "KayitYap", New With {.sesref = sesref, .isyeri1 = "001, MERKEZ", .ambar1 = "001, ANA DEPO",
            .transfertarihi = Date.Today.ToString("dd.MM.yyyy"), .aciklama = "sayım", .ted = "3-SAYIMCI", .kulyet = "111111"}))
        Return site.Query("RSTDEPO", "SELECT ID FROM DEPOSAYIMFIS WHERE SESREF='" & sesref & "'").Single()(0).ToString()
    End Function

    ''' <summary>
    ''' ONAY comes back from SQLite as Long, so checks compare with 1L.
    ''' </summary>
    Private Function Onay(id As String) As Object
        Return site.Query("RSTDEPO", "SELECT ONAY FROM DEPOSAYIMFIS WHERE ID=" & id).Single()(0)
    End Function

    <Fact>
    Public Sub PageShowsFirmAndPeriod()
        Assert.Contains("1- DEMO TİCARET A.Ş.   1- (01.01.2026-31.12.2026)", site.Get("sayimfis.aspx"))
    End Sub

    <Fact>
    Public Sub ListsWaitingCountSlipsWithTheirLines()
        Dim id = Count()
        ' girisyukleme lists every waiting slip, including ones left by other tests, so the one
        ' with this ID is picked.
        Dim slip = Site.Rows(site.Call("sayimfis.aspx", "girisyukleme", New With {.userid = "1"})).Single(Function(s) s.GetProperty("ID").GetString() = id)
        Assert.Equal({"001, ANA DEPO", "SAYIMCI", "0"}, {slip.GetProperty("AMBAR").GetString(), slip.GetProperty("KUL").GetString(), slip.GetProperty("ONAY").GetString()})
        ' DETAY is HTML whose cells may be written "<td >", so they are normalised before
        ' matching.
        Assert.Contains("<td>M002</td>", slip.GetProperty("DETAY").GetString().Replace("<td >", "<td>"))
    End Sub

    <Fact>
    Public Sub ApprovalWritesShortageAndSurplusSlipsBySql()
        Dim id = Count()
        ' secilenyukletex takes the slip IDs to approve; once approved, ONAY becomes 1.
        Assert.Equal("ok", site.Call("sayimfis.aspx", "onaylama", New With {.sesref = sesref, .secilenyukletex = id}))
        Assert.Equal(1L, Onay(id))
        ' Ordered by TRCODE, the slips come as 50 then 51.
        Dim slips = site.Query("LOGODB", "SELECT LOGICALREF, TRCODE FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "' ORDER BY TRCODE")
        Assert.Equal({50L, 51L}, slips.Select(Function(s) s(1)))
        ' M002 was counted 12 with 10 on hand, so slip 50 holds its 12 - 10 = 2; M001 was counted
        ' 90 with 100 on hand, so slip 51 holds 100 - 90 = 10.
        Assert.Equal(New Object() {2L, 2.0}, site.Query("LOGODB", "SELECT STOCKREF, AMOUNT FROM LG_001_01_STLINE WHERE STFICHEREF=" & slips(0)(0)).Single())
        Assert.Equal(New Object() {1L, 10.0}, site.Query("LOGODB", "SELECT STOCKREF, AMOUNT FROM LG_001_01_STLINE WHERE STFICHEREF=" & slips(1)(0)).Single())
        ' The two extra M002 units are booked to lot reference 1.
        Assert.Equal(New Object() {1L, 2.0}, site.Query("LOGODB", "SELECT SLREF, AMOUNT FROM LG_001_01_SLTRANS WHERE STFICHEREF=" & slips(0)(0)).Single())
    End Sub

    <Fact>
    Public Sub ApprovalOfAnItemWithNoStockTotalInTheWarehouse()
        ' Counts item 1 in 003, ŞUBE DEPO, where the item has no stock total; saving and approval
        ' must still answer ok.
        Site.Rows(site.Call("sayim.aspx", "secilenurunyukleme", New With {.sesref = sesref, .user = "1-YÖNETİCİ", .secilenyukletex = "1<>1<>5", .cikisambarno = "003, ŞUBE DEPO"}))
        Assert.Equal("ok", site.Call("sayim.aspx", "KayitYap", New With {.sesref = sesref, .isyeri1 = "002, ŞUBE", .ambar1 = "003, ŞUBE DEPO",
            .transfertarihi = Date.Today.ToString("dd.MM.yyyy"), .aciklama = "sayım", .ted = "3-SAYIMCI", .kulyet = "111111"}))
        Dim id = site.Query("RSTDEPO", "SELECT ID FROM DEPOSAYIMFIS WHERE SESREF='" & sesref & "'").Single()(0).ToString()
        Assert.Equal("ok", site.Call("sayimfis.aspx", "onaylama", New With {.sesref = sesref, .secilenyukletex = id}))
        Assert.Equal(1L, Onay(id))
    End Sub

    <Fact>
    Public Sub WithObjectsApprovalPostsThroughTheErpObjects()
        Dim id = Count()
        ' WithObjects sets objcek=True in ayar.ini and puts the file back afterwards; in that mode
        ' approval writes SayımFisi.xml with the slip's FISNO and TYPE 50 instead of SQL rows in
        ' LG_001_01_STFICHE.
        site.WithObjects(Sub()
            Assert.Equal("ok", site.Call("sayimfis.aspx", "onaylama", New With {.sesref = sesref, .secilenyukletex = id}))
            Assert.Equal(1L, Onay(id))
            Dim fisno = site.Query("RSTDEPO", "SELECT FISNO FROM DEPOSAYIMFIS WHERE ID=" & id).Single()(0)
            Dim xml = File.ReadAllText(Path.Combine(site.Root, "SayımFisi.xml"))
            Assert.Contains("<NUMBER>" & fisno & "</NUMBER>", xml)
            Assert.Contains("<TYPE>50</TYPE>", xml)
            Assert.Empty(site.Query("LOGODB", "SELECT * FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "'"))
        End Sub)
    End Sub

    <Fact>
    Public Sub ShowsObjectsStateAndWaitingCount()
        ' Accepts both "" and "Connectionok", since the answer depends on the ERP objects' state.
        Assert.Contains(site.Call("sayimfis.aspx", "ObjectConnection", New With {.value = "ConnectionFlag"}), {"", "Connectionok"})
        ' The page's waiting count covers transfer slips with ONAY 1 to 3.
        Dim waiting = site.Query("RSTDEPO", "SELECT COUNT(*) FROM DEPOTRANSFIS WHERE ONAY IN (1,2,3)").Single()(0)
        Assert.Equal(waiting.ToString(), site.Call("sayimfis.aspx", "onaybekleyenyukleme", New With {.sesref = sesref}))
    End Sub
End Class
