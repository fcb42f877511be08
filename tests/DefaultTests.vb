Imports System.IO
Imports System.Text.Json
Imports Xunit

<Collection("site")>
Public Class DefaultTests
    Private ReadOnly site As Site
    ''' <summary>
    ''' Each test gets a fresh eight-character key, because xUnit builds a new instance for each
    ''' test. The rows one test writes to the shared databases (DEPOTRANS, DEPOTRANSFIS, the slip's
    ''' DOCODE) can therefore be picked out by that key.
    ''' </summary>
    Private ReadOnly sesref As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    Private Function Lines() As List(Of JsonElement)
        Dim answer = site.Call("Default.aspx", "girisyukleme", New With {.sesref = sesref})
        ' An empty answer means there are no lines, and it is not handed to Site.Rows.
        Return If(answer = "", New List(Of JsonElement), Site.Rows(answer))
    End Function

    Private Function Add(entries As String) As Dictionary(Of String, String)
        Return site.AddLines(sesref, entries)
    End Function

    Private Sub GiveLot(id As String, amount As String)
        ' Saves one lot row for the line. The amount goes in the third <>-separated field, and the
        ' row always names lot LOT-A.
        Assert.Equal("ok", site.Call("Default.aspx", "serilotkaydet", New With {.DTRANSREF = id, .datatex = "1<>" & id & "<>" & amount & "<>10<>2<>1<>LOT-A"}))
    End Sub

    Private Function Post(kulyet As String) As String
        Return site.PostTransfer(sesref, kulyet)
    End Function

    Private Function Header() As Object()
        ' Single also checks that exactly one header exists for this key. Index 2, ONAY, is the
        ' field the posting tests compare.
        Return site.Query("RSTDEPO", "SELECT ID, FISNO, ONAY FROM DEPOTRANSFIS WHERE SESREF='" & sesref & "'").Single()
    End Function

    <Fact>
    Public Sub PageShowsFirmPeriodAndCustomers()
        Dim page = site.Get("Default.aspx")
        Assert.Contains("1- DEMO TİCARET A.Ş.   1- (01.01.2026-31.12.2026)", page)
        Assert.Contains("<option value=""1"">C001- ABC LTD.</option>", page)
    End Sub

    <Fact>
    Public Sub UserLogsInWithStoredPasswordAndGetsRightsAndDefaultLocations()
        site.SaveUsers(Site.Administrator)
        ' The answer is split at -#-. The assertion below reads field 5 as the outcome, field 3 as
        ' the rights and fields 6 to 9 as the default locations.
        Dim fields = site.Call("Default.aspx", "Satelyukleme", New With {.userid = "1", .pass = "1234"}).Split("-#-")
        Assert.Equal({"ok", "111111", "001, MERKEZ", "001, ANA DEPO", "001, MERKEZ", "002, YEDEK DEPO"}, {fields(5), fields(3), fields(6), fields(7), fields(8), fields(9)})
        Assert.Equal("err", site.Call("Default.aspx", "Satelyukleme", New With {.userid = "1", .pass = "yanlis"}).Split("-#-")(5))
    End Sub

    <Fact>
    Public Sub BranchesAndWarehousesFollowTheUsersWarehouseRights()
        Try
            ' Adds a second user for this test only. The Finally block saves the administrator
            ' alone again, so later tests do not see that user even if an assertion fails.
            site.SaveUsers(Site.Administrator, "2<1>DEPOCU<1>1<1>100000<1><1><1>-2_3-<1><1><1><1><1>1")
            Assert.Equal("<option value='002, ŞUBE'>002, ŞUBE</Option>-#-<option selected value='002, ŞUBE'>002, ŞUBE</Option>",
                site.Call("Default.aspx", "isyeri1yukleme", New With {.userid = "2", .isyeri1 = "", .isyeri2 = "002, ŞUBE"}))
            Assert.Equal("<option value='003, ŞUBE DEPO'>003, ŞUBE DEPO</Option>-#-<option value='003, ŞUBE DEPO'>003, ŞUBE DEPO</Option>",
                site.Call("Default.aspx", "ambaryukle", New With {.userid = "2", .isyeri = "002, ŞUBE", .ambar1 = "", .ambar2 = ""}))
            ' For a branch with none of the user's warehouses, both option lists are empty and
            ' only the separator is left.
            Assert.Equal("-#-", site.Call("Default.aspx", "ambaryukle", New With {.userid = "2", .isyeri = "001, MERKEZ", .ambar1 = "", .ambar2 = ""}))
        Finally
            site.SaveUsers(Site.Administrator)
        End Try
    End Sub

    <Fact>
    Public Sub FindsItemsByBarcodeScaleBarcodeSerialAndText()
        Dim find = Function(text As String) site.Call("Default.aspx", "Stokyukleme", New With {.barkodkodack = text, .cikisambarno = "001, ANA DEPO", .girisambarno = "002, YEDEK DEPO"})
        Assert.Equal("<barkod>1<>2<>1<>", find("8690000000011"))
        ' This scale barcode gives 1.25 as the third field, where the other barcode matches give
        ' 1.
        Assert.Equal("<barkod>2<>1<>1.25<>", find("270000101250"))
        Assert.Equal("<barkod>3<>0<>1<>", find("SN-002"))
        ' A text match answers with JSON rows rather than the <barkod> form, with the two
        ' warehouse amounts as strings.
        Dim found = Site.Rows(find("boy")).Single()
        Assert.Equal({"M002", "10", "0"}, {found.GetProperty("CODE").GetString(), found.GetProperty("CAMBARMIKTAR").GetString(), found.GetProperty("GAMBARMIKTAR").GetString()})
        Assert.Equal("", find("YOKBOYLE"))
    End Sub

    <Fact>
    Public Sub AddedItemsAreStoredAndReloaded()
        ' Entries are comma-separated, each item<>unit<>amount. For example, 1<>2<>1 gives M001
        ' with BIRIMREF 2 and MIKTAR 1.0. The answer is keyed by item code.
        Dim ids = Add("1<>2<>1,3<>1<>1")
        Assert.Equal({"M001", "M003"}, ids.Keys)
        Dim stored = site.Query("RSTDEPO", "SELECT CODE, BIRIMREF, MIKTAR, DRM, TRACKTYPE FROM DEPOTRANS WHERE SESREF='" & sesref & "' ORDER BY ID")
        ' Integer columns come back as Long and amounts as Double, so the expected values carry
        ' the L and .0 forms.
        Assert.Equal(New Object() {"M001", 2L, 1.0, 0L, 0L}, stored(0))
        Assert.Equal(New Object() {"M003", 1L, 1.0, 0L, 2L}, stored(1))
    End Sub

    <Fact>
    Public Sub LinesChangeAmountAndUnitAndAreDeleted()
        Dim ids = Add("1<>2<>1,2<>1<>1,3<>1<>1")
        Assert.Equal("ok", site.Call("Default.aspx", "miktarguncelle", New With {.secilenid = ids("M001"), .miktar = "2.5"}))
        Assert.Equal("ok", site.Call("Default.aspx", "birimguncelle", New With {.secilenid = ids("M001"), .birim = "ADET", .birimref = "1"}))
        Dim line = Lines().First()
        ' JSON carries the amount and unit as strings, so 2.5 and 1 are compared as text.
        Assert.Equal({"2.5", "1"}, {line.GetProperty("MIKTAR").GetString(), line.GetProperty("BIRIMREF").GetString()})
        Assert.Equal("ok", site.Call("Default.aspx", "secilenurunsil", New With {.secilenid = ids("M002")}))
        Assert.Equal({"M001", "M003"}, Lines().Select(Function(l) l.GetProperty("CODE").GetString()))
        Assert.Equal("ok", site.Call("Default.aspx", "tumurunsil", New With {.sesref = sesref}))
        Assert.Empty(Lines())
    End Sub

    <Fact>
    Public Sub TrackedLineGetsLotsOfTheSourceWarehouse()
        Dim ids = Add("2<>1<>3")
        Dim lots = Site.Rows(site.Call("Default.aspx", "serilotyukleme", New With {.depotransref = ids("M002"), .tracktype = "1", .itemref = "2", .birimref = "1", .ambarno = "001, ANA DEPO"}))
        Assert.Equal({"LOT-A", "31.12.2027"}, {lots.Single().GetProperty("SERILOTNOCODE").GetString(), lots.Single().GetProperty("EXPDATE").GetString()})
        ' A warehouse holding none of the item's lots answers with <serierr> instead of rows.
        Assert.StartsWith("<serierr>", site.Call("Default.aspx", "serilotyukleme", New With {.depotransref = ids("M002"), .tracktype = "1", .itemref = "2", .birimref = "1", .ambarno = "003, ŞUBE DEPO"}))
        GiveLot(ids("M002"), "3")
        ' A batch containing a non-numeric amount is refused. The query below shows the earlier
        ' lot of 3 is still the only row, so the failed save left nothing behind.
        Assert.StartsWith("<err>", site.Call("Default.aspx", "serilotkaydet", New With {.DTRANSREF = ids("M002"), .datatex = "1<>" & ids("M002") & "<>2<>10<>2<>1<>LOT-A,1<>" & ids("M002") & "<>x<>10<>2<>1<>LOT-A"}))
        Assert.Equal(New Object() {1L, 3.0, "LOT-A"}, site.Query("RSTDEPO", "SELECT SLTRANSREF, MIKTAR, SERILOT FROM DEPOSERILOT WHERE DTRANSREF=" & ids("M002")).Single())
        Assert.Equal("1", Lines().Single().GetProperty("SRLOK").GetString())
    End Sub

    <Fact>
    Public Sub PostingWritesTheErpSlipBySql()
        Dim ids = Add("1<>1<>4,2<>1<>3")
        ' Two lot rows of 1 and 2 cover the line's amount of 3.
        Assert.Equal("ok", site.Call("Default.aspx", "serilotkaydet", New With {.DTRANSREF = ids("M002"), .datatex = "1<>" & ids("M002") & "<>1<>10<>2<>1<>LOT-A,1<>" & ids("M002") & "<>2<>10<>2<>1<>LOT-A"}))
        Assert.Equal("ok", Post("110000"))
        Dim fis = Header()
        Assert.Equal(0L, fis(2))
        Dim slip = site.Query("LOGODB", "SELECT LOGICALREF, FICHENO, TRCODE, SOURCEINDEX, DESTINDEX, DOCTRACKINGNR FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "'").Single()
        ' The slip's FICHENO is the header's FISNO, so the ERP slip and the local header share one
        ' number.
        Assert.Equal(New Object() {fis(1), 25L, 1L, 2L, "RST"}, slip.Skip(1).ToArray())
        Dim lines = site.Query("LOGODB", "SELECT STOCKREF, IOCODE, SOURCEINDEX, DESTINDEX, AMOUNT FROM LG_001_01_STLINE WHERE STFICHEREF=" & slip(0) & " ORDER BY LOGICALREF")
        Assert.Equal(New Object() {1L, 3L, 1L, 2L, 4.0}, lines(0))
        Assert.Equal(New Object() {1L, 2L, 2L, 1L, 4.0}, lines(1))
        ' Each transfer line becomes a pair of rows, IOCODE 3 then 2, with source and destination
        ' swapped, so two lines give four.
        Assert.Equal(4, lines.Count)
        Dim lots = site.Query("LOGODB", "SELECT IOCODE, INVENNO, SLREF, AMOUNT FROM LG_001_01_SLTRANS WHERE STFICHEREF=" & slip(0) & " ORDER BY LOGICALREF")
        ' Lots follow the same pairing: each of the two lot rows gives a 3 and 2 pair, so the
        ' amounts run 1, 1, 2, 2.
        Assert.Equal({New Object() {3L, 1L, 1L, 1.0}, New Object() {2L, 2L, 1L, 1.0}, New Object() {3L, 1L, 1L, 2.0}, New Object() {2L, 2L, 1L, 2.0}}, lots)
        ' After posting, every line of this key is marked DRM 1 and points at the header's ID.
        Assert.All(site.Query("RSTDEPO", "SELECT DRM, FISREF FROM DEPOTRANS WHERE SESREF='" & sesref & "'"), Sub(r) Assert.Equal(New Object() {1L, fis(0)}, r))
        ' These two columns come back as text, hence the string values.
        Assert.All(site.Query("RSTDEPO", "SELECT OUTLFISREF, INLFISREF FROM DEPOSERILOT WHERE DTRANSREF=" & ids("M002")), Sub(r) Assert.Equal(New Object() {"1", "1"}, r))
    End Sub

    <Fact>
    Public Sub TransferOfAUserWhoseRightsAskForApprovalWaitsAndIsCounted()
        ' The count is read first and the later check expects it plus one, since other tests may
        ' leave waiting transfers in the shared database.
        Dim waiting = CInt(site.Call("Default.aspx", "onaybekleyenyukleme", New With {.sesref = sesref}))
        site.WithApprovalMode("4", Sub()
                                       Add("1<>1<>2")
                                       Assert.Equal("ok", Post("100100"))
                                   End Sub)
        ' The waiting transfer has ONAY 3, and no ERP slip was written for it.
        Assert.Equal(3L, Header()(2))
        Assert.Empty(site.Query("LOGODB", "SELECT * FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "'"))
        Assert.Equal(CStr(waiting + 1), site.Call("Default.aspx", "onaybekleyenyukleme", New With {.sesref = sesref}))
    End Sub

    <Fact>
    Public Sub PostingIsRefusedWithoutRightsOrWithZeroOrMissingLotAmounts()
        Dim ids = Add("2<>1<>0")
        ' Checks run in order: rights first, then zero amounts, then lot totals. The line's amount
        ' of 0 is reported only once the rights pass.
        Assert.Equal("<err>Kullanıcı Transfer Yetkisi Bulunamadı.", Post("011111"))
        Assert.Equal("<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu.", Post("110000"))
        site.Call("Default.aspx", "miktarguncelle", New With {.secilenid = ids("M002"), .miktar = "3"})
        GiveLot(ids("M002"), "2")
        ' A lot of 2 against an amount of 3 leaves the line short.
        Assert.Equal("<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu.", Post("110000"))
        ' None of the refused posts wrote a header.
        Assert.Empty(site.Query("RSTDEPO", "SELECT * FROM DEPOTRANSFIS WHERE SESREF='" & sesref & "'"))
    End Sub

    <Fact>
    Public Sub WithObjectsOnThePostGoesThroughTheErpObjects()
        site.WithObjects(Sub()
            Dim ids = Add("1<>1<>2,2<>1<>3")
            GiveLot(ids("M002"), "3")
            ' The slip count is taken before posting, so the equality below shows this post wrote
            ' no slip by SQL.
            Dim slips = site.Query("LOGODB", "SELECT COUNT(*) FROM LG_001_01_STFICHE").Single()(0)
            Assert.Equal("ok", Post("110000"))
            Dim fis = Header()
            Dim xml = File.ReadAllText(Path.Combine(site.Root, "AmbarFisi.xml"))
            Assert.Contains("<NUMBER>" & fis(1) & "</NUMBER>", xml)
            Assert.Contains("<SL_CODE>LOT-A</SL_CODE>", xml)
            Assert.Equal(0L, fis(2))
            Assert.Equal(slips, site.Query("LOGODB", "SELECT COUNT(*) FROM LG_001_01_STFICHE").Single()(0))
        End Sub)
    End Sub
End Class
