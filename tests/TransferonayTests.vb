Imports System.IO
Imports System.Text.Json
Imports Xunit

''' <summary>
''' Tests in the "site" collection share this class's Site and run one at a time, never in parallel
''' with each other.
''' </summary>
<Collection("site")>
Public Class TransferonayTests
    Private ReadOnly site As Site
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own eight-character sesref,
    ''' and the queries below filter by it to keep other tests' rows out.
    ''' </summary>
    Private ReadOnly sesref As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>A transfer of 2 M001 and 3 lot-tracked M002 made by a user whose rights ask for approval; its ID and its lines' IDs.</summary>
    Private Function Waiting(Optional ByRef lines As Dictionary(Of String, String) = Nothing) As String
        ' A lambda can't use a ByRef parameter, so the lambda fills this local and it is copied to
        ' lines once the approval-mode block has run.
        Dim added As Dictionary(Of String, String) = Nothing
        site.WithApprovalMode("4", Sub()
                                       added = site.AddLines(sesref, "1<>1<>2,2<>1<>3")
                                       Assert.Equal("ok", site.PostTransfer(sesref, "100100"))
                                   End Sub)
        lines = added
        ' Single throws unless exactly one transfer header carries this sesref.
        Return site.Query("RSTDEPO", "SELECT ID FROM DEPOTRANSFIS WHERE SESREF='" & sesref & "'").Single()(0).ToString()
    End Function

    ''' <summary>
    ''' Gives Nothing both when the page answers with an empty string and when no listed row has
    ''' this ID; callers take .Value only where they expect the row.
    ''' </summary>
    Private Function Listed(userid As String, id As String) As JsonElement?
        Dim answer = site.Call("Transferonay.aspx", "girisyukleme", New With {.userid = userid})
        If answer = "" Then Return Nothing
        ' Casting to the nullable type lets FirstOrDefault give Nothing, not a default
        ' JsonElement, when no row matches.
        Return Site.Rows(answer).Cast(Of JsonElement?).FirstOrDefault(Function(t) t.Value.GetProperty("ID").GetString() = id)
    End Function

    Private Function Approve(id As String, kulyet As String, tip As String) As String
        ' The body always sends kulyet "111111", so only the login set here changes between the
        ' rejected and the accepted approvals below.
        site.LogIn(kulyet)
        Return site.Call("Transferonay.aspx", "onaylama", New With {.sesref = sesref, .secilenyukletex = id, .kulyet = "111111", .onaytip = tip})
    End Function

    Private Sub GiveLot(line As String)
        ' Stores lot LOT-A on the given line, which clears the shortage that the listing reports
        ' for the lot-tracked line.
        Assert.Equal("ok", site.Call("Transferonay.aspx", "serilotkaydet", New With {.DTRANSREF = line, .datatex = "1<>" & line & "<>3<>10<>2<>1<>LOT-A"}))
    End Sub

    ''' <summary>
    ''' The tests compare this boxed value with Long literals, so ONAY must come back as a 64-bit
    ''' integer for them to match.
    ''' </summary>
    Private Function Onay(id As String) As Object
        Return site.Query("RSTDEPO", "SELECT ONAY FROM DEPOTRANSFIS WHERE ID=" & id).Single()(0)
    End Function

    <Fact>
    Public Sub PageShowsTheApproveButtonsOfTheApprovalMode()
        ' Under mode "2" the page shows company "1- DEMO TİCARET A.Ş." with the first approve
        ' button but not the second.
        site.WithApprovalMode("2", Sub()
                                       Dim page = site.Get("Transferonay.aspx")
                                       Assert.Contains("1- DEMO TİCARET A.Ş.", page)
                                       Assert.Contains("menubuttononayla('1')", page)
                                       Assert.DoesNotContain("menubuttononayla('2')", page)
                                   End Sub)
    End Sub

    <Fact>
    Public Sub ListsWaitingTransfersTheUserMaySeeWithTheirShortages()
        Dim id = Waiting()
        Dim transfer = Listed("1", id).Value
        ' ONAY and LOCK are "3" and ERR is "1", because the lot-tracked M002 line has no lot yet;
        ' DETAY holds the shortage text and the lot-pick button.
        Assert.Equal({"3", "3", "1"}, {transfer.GetProperty("ONAY").GetString(), transfer.GetProperty("LOCK").GetString(), transfer.GetProperty("ERR").GetString()})
        Assert.Contains("Rst Seri/Lot Miktarı Yetersiz.", transfer.GetProperty("DETAY").GetString())
        Assert.Contains("id='lotnosecbuton' value='", transfer.GetProperty("DETAY").GetString())
        ' User "3" is not given this transfer, so Listed returns Nothing.
        Assert.Null(Listed("3", id))
    End Sub

    <Fact>
    Public Sub WaitingLinesChangeAmountGetLotsAndAreDeleted()
        Dim lines As Dictionary(Of String, String) = Nothing
        Dim id = Waiting(lines)
        ' Before the change, the M001 line answers "<cok>2", the amount Waiting posted; after
        ' miktarkaydet stores 4, the same call answers "<cok>4".
        Assert.Equal("<cok>2", site.Call("Transferonay.aspx", "miktaryukleme", New With {.depotransref = lines("M001"), .tracktype = "0", .itemref = "1", .birimref = "1", .ambarno = "001, ANA DEPO"}))
        Assert.Equal("ok", site.Call("Transferonay.aspx", "miktarkaydet", New With {.DTRANSREF = lines("M001"), .miktartex = "4"}))
        Assert.Equal("<cok>4", site.Call("Transferonay.aspx", "miktaryukleme", New With {.depotransref = lines("M001"), .tracktype = "0", .itemref = "1", .birimref = "1", .ambarno = "001, ANA DEPO"}))
        Dim lots = Site.Rows(site.Call("Transferonay.aspx", "serilotyukleme", New With {.depotransref = lines("M002"), .tracktype = "1", .itemref = "2", .birimref = "1", .ambarno = "001, ANA DEPO"}))
        ' The lot list for M002 must hold exactly one row, LOT-A, which GiveLot then assigns.
        Assert.Equal("LOT-A", lots.Single().GetProperty("SERILOTNOCODE").GetString())
        GiveLot(lines("M002"))
        Assert.Equal("", Listed("1", id).Value.GetProperty("ERR").GetString())
        Assert.Equal("ok", site.Call("Transferonay.aspx", "satirsil", New With {.DTRANSREF = lines("M001")}))
        ' After satirsil, only the M002 line remains under this sesref.
        Assert.Equal({lines("M002")}, site.Query("RSTDEPO", "SELECT ID FROM DEPOTRANS WHERE SESREF='" & sesref & "'").Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub ApprovingExitThenEntryWritesTheErpSlipBySql()
        Dim lines As Dictionary(Of String, String) = Nothing
        Dim id = Waiting(lines)
        GiveLot(lines("M002"))
        ' Rights "110000" are refused with the count-rights error, while "111000" are accepted.
        Assert.Equal("<err>Kullanıcı Sayım Yetkisi Bulunamadı.", Approve(id, "110000", "1"))
        Assert.Equal("ok", Approve(id, "111000", "1"))
        ' Tip "1" takes ONAY from 3 to 2, and repeating it leaves 2; only tip "2" brings it to 0
        ' and writes the slip.
        Assert.Equal(2L, Onay(id))
        Assert.Equal("ok", Approve(id, "111000", "1"))
        Assert.Equal(2L, Onay(id))
        Assert.Equal("ok", Approve(id, "111000", "2"))
        Assert.Equal(0L, Onay(id))
        ' The slip is found by DOCODE equal to sesref; the two-line transfer gives it 4 STLINE
        ' rows and 2 SLTRANS rows.
        Dim slip = site.Query("LOGODB", "SELECT LOGICALREF FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "'").Single()(0)
        Assert.Equal(4L, site.Query("LOGODB", "SELECT COUNT(*) FROM LG_001_01_STLINE WHERE STFICHEREF=" & slip).Single()(0))
        Assert.Equal(2L, site.Query("LOGODB", "SELECT COUNT(*) FROM LG_001_01_SLTRANS WHERE STFICHEREF=" & slip).Single()(0))
    End Sub

    <Fact>
    Public Sub WithObjectsApprovalPostsThroughTheErpObjects()
        Dim lines As Dictionary(Of String, String) = Nothing
        Dim id = Waiting(lines)
        GiveLot(lines("M002"))
        ' With objects on, the same two approvals bring ONAY to 0 but write AmbarFisi.xml under
        ' site.Root, carrying the transfer's FISNO as NUMBER, and no STFICHE row with this sesref.
        site.WithObjects(Sub()
            Assert.Equal("ok", Approve(id, "111000", "1"))
            Assert.Equal("ok", Approve(id, "111000", "2"))
            Assert.Equal(0L, Onay(id))
            Dim fisno = site.Query("RSTDEPO", "SELECT FISNO FROM DEPOTRANSFIS WHERE ID=" & id).Single()(0)
            Assert.Contains("<NUMBER>" & fisno & "</NUMBER>", File.ReadAllText(Path.Combine(site.Root, "AmbarFisi.xml")))
            Assert.Empty(site.Query("LOGODB", "SELECT * FROM LG_001_01_STFICHE WHERE DOCODE='" & sesref & "'"))
        End Sub)
    End Sub

    <Fact>
    Public Sub ObjectsConnectionIsShownAndOpened()
        site.WithObjects(Sub()
            ' ConnectionFlag may answer either "ConnectionFlagok" or "Connectionok", so both are
            ' accepted.
            Assert.Contains(site.Call("Transferonay.aspx", "ObjectConnection", New With {.value = "ConnectionFlag"}), {"ConnectionFlagok", "Connectionok"})
            Assert.Equal("Connectionok", site.Call("Transferonay.aspx", "ObjectConnection", New With {.value = "Connect"}))
        End Sub)
    End Sub

    <Fact>
    Public Sub CountsTransfersWaitingForApproval()
        Waiting()
        ' The count covers every header with ONAY 1, 2 or 3, not just this transfer, and the page
        ' must return the same number as text.
        Dim waitingCount = site.Query("RSTDEPO", "SELECT COUNT(*) FROM DEPOTRANSFIS WHERE ONAY IN (1,2,3)").Single()(0)
        Assert.Equal(waitingCount.ToString(), site.Call("Transferonay.aspx", "onaybekleyenyukleme", New With {.sesref = sesref}))
    End Sub
End Class
