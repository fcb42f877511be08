Imports System.Data.SqlClient
Imports System.Web.Services
Partial Public Class _Default
    Inherits System.Web.UI.Page


    <WebMethod(EnableSession:=True)>
    Public Shared Function TransferYap(sesref As String, isyeri1 As String, ambar1 As String, isyeri2 As String, ambar2 As String, transfertarihi As String, aciklama As String, cariref As String, cari As String, ted As String, tal As String, kulyet As String) As String
        ' The caller's kulyet argument is ignored and replaced by the session value, so the rights
        ' checks below always use the signed-in session's string.
        kulyet = System.Web.HttpContext.Current.Session("kulyet")
        ' The first character of the rights string must be "1". Any other value, including an
        ' empty string, stops the call before any connection is opened.
        If Mid(kulyet, 1, 1) <> "1" Then

            Log_FisErrorYaz("Kullanıcı Transfer Yetkisi Bulunamadı.")
            Return "<err>Kullanıcı Transfer Yetkisi Bulunamadı."
        End If
        ' Objectkullan is called up to twice. A result of 1 hands the whole transfer, with the
        ' same arguments, to objectTransferYap. A result of 0 returns an error. Any other value
        ' falls through to the direct SQL path below.
        If Objectkullan() = 1 Then
            Return objectTransferYap(sesref, isyeri1, ambar1, isyeri2, ambar2, transfertarihi, aciklama, cariref, cari, ted, tal, kulyet)
        ElseIf Objectkullan() = 0 Then
            Log_FisErrorYaz("Object Bağlantısı Bulunamadı.")
            Return "<err>Object Bağlantısı Bulunamadı."
        End If

        ' Two connections are used throughout: sqlconn for the ERP company/period catalog and
        ' sqlconn1 for the staging catalog. Each has its own command object, so readers on one
        ' never block commands on the other.
        Dim sqlconn As New SqlConnection, sqlconn1 As New SqlConnection
        Dim mySqlDataReader As SqlDataReader
        Dim mySqlcommand As New SqlCommand, mySqlcommand1 As New SqlCommand
        ' CDate parses with the current culture. An unparsable date throws here, before either
        ' connection is opened.
        Dim transtar As Date = CDate(transfertarihi)
        ' Connection settings are loaded lazily; an empty server name is taken to mean they have
        ' not been read yet.
        If sqlserveradial = "" Then readsetting()
        'Firma/Dönem Veritabanı Bacaklama
        sqlconn.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""

        ' Open throws on failure, so the State check only guards the date setting. "dmy" matters
        ' because every date literal built below is written as day-month-year text.
        sqlconn.Open()
        If sqlconn.State = ConnectionState.Open Then
            mySqlcommand.Connection = sqlconn
            mySqlcommand.CommandText = "Set DateFormat dmy"
            mySqlcommand.ExecuteNonQuery()
        End If
        'Rest Veritabanına Bağlanma
        sqlconn1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconn1.Open()
        If sqlconn1.State = ConnectionState.Open Then
            mySqlcommand1.Connection = sqlconn1
            mySqlcommand1.CommandText = "Set DateFormat dmy"
            mySqlcommand1.ExecuteNonQuery()
        End If
        'Sıfır Miktarlı Satırları Tespit Ediyoruz!
        Dim sifirmiktar As Integer = 0
        mySqlcommand1.Connection = sqlconn1
        ' Null quantities are turned into 0 by ISNULL, so they count as zero rows. Only TRACKTYPE
        ' 1 and 2 rows that are still open (DRM=0) for this session are checked.
        mySqlcommand1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        mySqlcommand1.Parameters.Clear()
        mySqlcommand1.Parameters.AddWithValue("@sesref", If(sesref, ""))
        mySqlDataReader = mySqlcommand1.ExecuteReader()
        While mySqlDataReader.Read()
            ' A single row at or below zero is enough. For example, quantities 5 and 0 set the
            ' flag and stop the whole transfer before anything is written.
            If CDbl(mySqlDataReader("MIKTAR")) <= 0 Then sifirmiktar = 1
        End While
        mySqlDataReader.Close()
        mySqlcommand1.Parameters.Clear()
        If sifirmiktar = 1 Then
            Log_FisErrorYaz("Miktarı sıfır olan satırlar var. İşlem Durduruldu.")
            sqlconn.Close() : sqlconn1.Close() : Return "<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu."
        End If
        'Lot Kontrolü
        Dim lotkul As String = "0"
        ' The fourth character of the rights string picks the mode. "1" gives lotkul "3", which
        ' skips the lot check and the entire ERP slip section. Only the header row and the
        ' staged-row marks are then written.
        If Mid(kulyet, 4, 1) = "1" Then
            lotkul = "3"
        Else
            lotkul = "0"
        End If
        ' onayparam "1" overrides the user's right and always forces the full ERP path.
        If onayparam = "1" Then
            lotkul = "0"
        End If
        Dim lotdurum As Integer = 0
        Dim depomik As Double = 0, ambarmik As Double = 0
        Dim depofistakip As New List(Of String), depofisstokref As New List(Of String)
        Dim ambmik As Double = 0
        ' The lot check runs only in full mode. It compares three totals: depomik, the staged
        ' quantity; ambarmik, the quantity assigned to lots in DEPOSERILOT; and ambmik, the
        ' remaining lot amounts the ERP still holds in the source warehouse.
        If lotkul = "0" Then
            mySqlcommand1.Connection = sqlconn1
            mySqlcommand1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR,ITEMREF FROM DEPOTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
            mySqlcommand1.Parameters.Clear()
            mySqlcommand1.Parameters.AddWithValue("@sesref", If(sesref, ""))
            mySqlDataReader = mySqlcommand1.ExecuteReader()
            While mySqlDataReader.Read()
                depomik = depomik + mySqlDataReader("MIKTAR")
                depofistakip.Add(mySqlDataReader("ID"))
                depofisstokref.Add(mySqlDataReader("ITEMREF"))
                ' lotdurum becomes 1 only if at least one staged row exists. With no rows, all
                ' four checks below are skipped.
                lotdurum = 1
            End While
            mySqlDataReader.Close()
            mySqlcommand1.Parameters.Clear()
            ' Each staged row adds its lot assignments to ambarmik and its item's remaining
            ' amounts to ambmik. Two rows of the same item therefore add that item's remaining
            ' amounts twice.
            For i5 As Integer = 0 To depofistakip.Count - 1
                mySqlcommand1.Connection = sqlconn1
                mySqlcommand1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSERILOT WHERE DTRANSREF='" & depofistakip(i5).ToString & "'"
                mySqlDataReader = mySqlcommand1.ExecuteReader()
                While mySqlDataReader.Read()
                    ambarmik = ambarmik + mySqlDataReader("MIKTAR")
                End While
                mySqlDataReader.Close()
                mySqlcommand.Connection = sqlconn
                ' The query sums REMAMOUNT of open, uncancelled lot records (SLTYPE 1) for the
                ' item in the source warehouse dated up to today. Under the dmy setting, the date
                ' literal is read as day-month-year.
                mySqlcommand.CommandText = "SELECT ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR " & _
                "FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) " & _
                "WHERE " & _
                "(TRANS.ITEMREF = '" & depofisstokref(i5).ToString & "') AND (TRANS.SLTYPE = 1) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND " & _
                "(TRANS.INVENNO = @invenno) AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND " & _
                "(TRANS.DATE_ <= '" & DateTime.Now.Date & "') AND (TRANS.IOCODE IN (1,2))"
                mySqlcommand.Parameters.Clear()
                ' Only the text before the first comma of ambar1 is used as the warehouse number,
                ' e.g. "3,Main" gives "3".
                mySqlcommand.Parameters.AddWithValue("@invenno", Split(ambar1, ",")(0))
                mySqlDataReader = mySqlcommand.ExecuteReader()
                While mySqlDataReader.Read()
                    ambmik = ambmik + mySqlDataReader("KMIKTAR")
                End While
                mySqlDataReader.Close()
                mySqlcommand.Parameters.Clear()
            Next
            ' Worked case: staged 3 + 2 gives depomik 5, lots assigned give ambarmik 5, and the
            ' ERP holds 4. Then 5 > 4 stops with the first message. If lots summed to 4 against
            ' depomik 5, the second check would stop instead.
            If lotdurum = 1 And ambarmik > ambmik Then
                Log_FisErrorYaz("Logo Seri/Lot Miktarlarında eksikler var. İşlem Durduruldu.")
                sqlconn.Close() : sqlconn1.Close() : Return "<serierr>Logo Seri/Lot Miktarlarında eksikler var. İşlem Durduruldu."
            End If
            If lotdurum = 1 And ambarmik <> depomik Then
                Log_FisErrorYaz("Seri/Lot numaralarında eksikler var. İşlem Durduruldu.")
                sqlconn.Close() : sqlconn1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
            If lotdurum = 1 And ambarmik <= 0 Then
                Log_FisErrorYaz("Seri/Lot numaralarında eksikler var. İşlem Durduruldu.")
                sqlconn.Close() : sqlconn1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
            If lotdurum = 1 And depomik <= 0 Then
                Log_FisErrorYaz("Seri/Lot numaralarında eksikler var. İşlem Durduruldu.")
                sqlconn.Close() : sqlconn1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
        End If

        ' The columns are declared as String before loading, so TRACKTYPE and the refs arrive as
        ' text and the "1"/"2" comparisons below work. ID and MIKTAR are not declared and are
        ' added by Load from the reader's schema.
        Dim dt As New DataTable
        dt.Columns.Add("LOGICALREF", System.Type.GetType("System.String")).DefaultValue = "0"
        dt.Columns.Add("CODE", System.Type.GetType("System.String")).DefaultValue = ""
        dt.Columns.Add("NAME", System.Type.GetType("System.String")).DefaultValue = ""
        dt.Columns.Add("BIRIM", System.Type.GetType("System.String")).DefaultValue = ""
        dt.Columns.Add("BIRIMREF", System.Type.GetType("System.String")).DefaultValue = ""
        dt.Columns.Add("UNITSETREF", System.Type.GetType("System.String")).DefaultValue = "0"
        dt.Columns.Add("TRACKTYPE", System.Type.GetType("System.String")).DefaultValue = "0"
        mySqlcommand1.Connection = sqlconn1
        mySqlcommand1.CommandText = "Select " & _
                                    "ITEM.ITEMREF AS LOGICALREF, " & _
                                    "ITEM.CODE AS CODE, " & _
                                    "ITEM.NAME AS NAME, " & _
                                    "ITEM.BIRIM AS BIRIM, " & _
                                    "ITEM.BIRIMREF AS BIRIMREF, " & _
                                    "ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, " & _
                                    "ITEM.ID AS ID, " & _
                                    "ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, " & _
                                    "ITEM.TRACKTYPE AS TRACKTYPE " & _
                                    "FROM DEPOTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
        mySqlcommand1.Parameters.Clear()
        mySqlcommand1.Parameters.AddWithValue("@sesref", If(sesref, ""))
        mySqlDataReader = mySqlcommand1.ExecuteReader()
        dt.Load(mySqlDataReader)
        mySqlDataReader.Close()
        mySqlcommand1.Parameters.Clear()
        ' This query covers every track type, unlike the checks above. A session whose rows were
        ' all marked DRM=1 by an earlier successful call ends here with an empty result.
        If dt.Rows.Count = 0 Then
            Log_FisErrorYaz("Kayıt Yok")
            sqlconn.Close() : sqlconn1.Close() : Return ""
        End If

        Dim stokficheraf As String = ""
        Dim ambarficheraf As String = ""
        Dim slcikisref As String = ""
        Dim slgirisref As String = ""
        Dim slseririfref As String = ""
        Dim lotno As String = ""

        ' The slip number is "AT" followed by the last two digits of the year, month, day, hour,
        ' minute and second as two digits each, plus the first digit of the millisecond count.
        ' That makes 15 characters; 437 ms contributes "4" and 7 ms contributes "7".
        lotno = "AT" + Mid(Now.Year, 3, 2) + Format(Now.Month, "00") + Format(Now.Day, "00") + Format(Now.Hour, "00") + Format(Now.Minute, "00") + Format(Now.Second, "00") + Mid(Now.Millisecond, 1, 1)

        Dim strkpkadsoy As String = "1"
        Try
            ' The user number comes from the part of ted before the first "-", e.g. "12 - Store"
            ' gives "12". tamsayi returns "0" for non-numeric text, so "1" is used only when Split
            ' or the call throws.
            strkpkadsoy = tamsayi(Split(ted, "-")(0))
        Catch ex As Exception
            strkpkadsoy = "1"
        End Try
        ' The slip, its lines and lots and the marks on the project's rows are kept all or none.
        Dim islem As SqlTransaction = sqlconn.BeginTransaction(), islem1 As SqlTransaction = sqlconn1.BeginTransaction()
        ' A command on a connection with an open transaction must carry that transaction or
        ' execution throws. Both commands keep these transactions for every statement that
        ' follows.
        mySqlcommand.Transaction = islem : mySqlcommand1.Transaction = islem1
        'Ambar Fişi Oluştur
        If lotkul = "0" Then
            ' The slip SQL comes from a resource template whose placeholders are filled by plain
            ' text replacement. The template is expected to return the new slip's id in a
            ' SCOPE_ID_COLUMN column.
            ambarficheraf = My.Resources.AMBARFIS.ToString
            ambarficheraf = Replace(ambarficheraf, "<VERITABANI>", sqllogoveritabanial)
            ambarficheraf = Replace(ambarficheraf, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
            ambarficheraf = Replace(ambarficheraf, "<FISNO>", lotno)
            ' Day-month-year with zero padding, matching the dmy setting of this session.
            ambarficheraf = Replace(ambarficheraf, "<TARIH>", Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString)
            ambarficheraf = Replace(ambarficheraf, "<SAAT>", saathesaplama(Now))
            ' The document number is limited to the first 30 characters of the session reference,
            ' and the descriptions below to 50.
            ambarficheraf = Replace(ambarficheraf, "<BELGENO>", sqltirnak(Mid(sesref, 1, 30)))
            ambarficheraf = Replace(ambarficheraf, "<OZELKOD>", "")
            ambarficheraf = Replace(ambarficheraf, "<DOKIZNO>", "RST")
            ' Warehouse and workplace numbers take the part before the first comma and go through
            ' tamsayi, so any non-integer becomes "0".
            ambarficheraf = Replace(ambarficheraf, "<CIKISAMBARNO>", tamsayi(Split(ambar1, ",")(0)))
            ambarficheraf = Replace(ambarficheraf, "<CIKISISYERI>", tamsayi(Split(isyeri1, ",")(0)))
            ambarficheraf = Replace(ambarficheraf, "<CIKISFABRIKANO>", "0")
            ambarficheraf = Replace(ambarficheraf, "<GIRISAMBARNO>", tamsayi(Split(ambar2, ",")(0)))
            ambarficheraf = Replace(ambarficheraf, "<GIRISISYERI>", tamsayi(Split(isyeri2, ",")(0)))
            ambarficheraf = Replace(ambarficheraf, "<GIRISFABRIKA>", "0")
            ambarficheraf = Replace(ambarficheraf, "<KULLANICI>", strkpkadsoy)
            ambarficheraf = Replace(ambarficheraf, "<ACIKLAMA1>", sqltirnak(Mid(aciklama, 1, 50)))
            ambarficheraf = Replace(ambarficheraf, "<ACIKLAMA2>", sqltirnak(Mid(ted, 1, 50)))
            ambarficheraf = Replace(ambarficheraf, "<ACIKLAMA3>", sqltirnak(Mid(tal, 1, 50)))
            ambarficheraf = Replace(ambarficheraf, "<ACIKLAMA4>", "")
            ambarficheraf = Replace(ambarficheraf, "<CARIREF>", tamsayi(cariref))
            ambarficheraf = Replace(ambarficheraf, "<SATELREF>", "0")
            ambarficheraf = Replace(ambarficheraf, "<GENEXCTYP>", "3")
            ambarficheraf = Replace(ambarficheraf, "<LINEEXCTYP>", "0")
            ambarficheraf = Replace(ambarficheraf, "<GUID>", Guid.NewGuid.ToString)
            mySqlcommand.Connection = sqlconn
            mySqlcommand.CommandText = ambarficheraf
            Try
                ' If the reader yields several rows, the last value wins. If it yields none,
                ' slgirisref stays empty and the check after the Try rolls back.
                mySqlDataReader = mySqlcommand.ExecuteReader()
                While mySqlDataReader.Read()
                    slgirisref = mySqlDataReader("SCOPE_ID_COLUMN")
                End While
                mySqlDataReader.Close()
            Catch
                ' The reader variable still holds the previously closed reader when ExecuteReader
                ' itself threw, and closing it again does nothing. Err.Description carries the
                ' exception message into the log and the result.
                mySqlDataReader.Close()
                Log_FisErrorYaz("Fiş:  " + Err.Description)
                islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Fiş: " + Err.Description
            End Try
            ' Every later line and lot record is tied to slgirisref, so nothing more may be
            ' written without it.
            If slgirisref = "" Then
                Log_FisErrorYaz("Fiş:  " + "Fiş İşlenmedi")
                islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Fiş: " + "Fiş İşlenmedi"
            End If
            'Transferi işle
            Dim satirno As Integer = 0
            Dim seriliotlineno As Integer = 0
            Dim ambline As String = ""
            Dim carpan As Double = 1
            Dim carpan2 As Double = 1
            Dim satirmiktar As Double = 0
            Dim satiruinfo1 As Double = 0
            Dim satiruinfo2 As Double = 0
            ' These refs are declared once for the whole loop, not per staged row, so they keep
            ' the last value read until it is overwritten.
            Dim cikissatirref, yenisltransref, girissatirref, slttype As String
            cikissatirref = "" : yenisltransref = "" : girissatirref = "" : slttype = ""
            ' This is the fallback expiry date for the lot records. Each lot read below overwrites
            ' it, and the last read value carries over to later lots.
            Dim sonkgun As Date = "21-12-" & Now.Year
            Dim seriliotfili As New List(Of String), seriliotmiktar As New List(Of Double)
            For i12 As Integer = 0 To dt.Rows.Count - 1
                ' The factors are reset so that an item with no matching unit row uses 1 and 1.
                carpan = 1
                carpan2 = 1
                satirmiktar = 0
                mySqlcommand.Connection = sqlconn
                ' Item-specific conversion factors from ITMUNITA are preferred; ISNULL falls back
                ' to the unit line's own factors when no item row joins.
                mySqlcommand.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF='" & dt.Rows(i12)("LOGICALREF") & "') WHERE UNIT.LOGICALREF='" & dt.Rows(i12)("BIRIMREF") & "'"
                mySqlDataReader = mySqlcommand.ExecuteReader()
                While mySqlDataReader.Read()
                    carpan = CDbl(mySqlDataReader("ITMUCONVFACT1"))
                    carpan2 = CDbl(mySqlDataReader("ITMUCONVFACT2"))
                End While
                mySqlDataReader.Close()
                ' Worked cases with carpan 2 and carpan2 1. TRACKTYPE "1" with MIKTAR 10 gives
                ' amount 10, UINFO1 10, UINFO2 10 / 2 * 1 = 5. TRACKTYPE "2" with MIKTAR 3 gives
                ' amount 3 * 2 / 1 = 6, UINFO1 2, UINFO2 1. A zero factor makes the Double
                ' division yield Infinity or NaN rather than throw.
                If dt.Rows(i12)("TRACKTYPE") = "1" Then
                    satirmiktar = CDbl(dt.Rows(i12)("MIKTAR"))
                    satiruinfo1 = CDbl(dt.Rows(i12)("MIKTAR"))
                    satiruinfo2 = CDbl(dt.Rows(i12)("MIKTAR")) / carpan * carpan2
                ElseIf dt.Rows(i12)("TRACKTYPE") = "2" Then
                    satirmiktar = CDbl(dt.Rows(i12)("MIKTAR")) * carpan / carpan2
                    satiruinfo1 = carpan
                    satiruinfo2 = carpan2
                Else
                    satirmiktar = CDbl(dt.Rows(i12)("MIKTAR"))
                    satiruinfo1 = carpan
                    satiruinfo2 = carpan2
                End If

                ' One SIRANO per staged row, shared by its out line and its in line.
                satirno = satirno + 1
                ambline = My.Resources.AMBARLINE.ToString
                ambline = Replace(ambline, "<VERITABANI>", sqllogoveritabanial)
                ambline = Replace(ambline, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
                ambline = Replace(ambline, "<STOKREF>", dt.Rows(i12)("LOGICALREF"))
                ambline = Replace(ambline, "<TARIH>", Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString)
                ambline = Replace(ambline, "<SAAT>", saathesaplama(Now))
                ' The out line uses IOCODE 3 with ambar1 as the issuing warehouse.
                ambline = Replace(ambline, "<IOCODE>", "3")
                ambline = Replace(ambline, "<CIKISAMBAR>", tamsayi(Split(ambar1, ",")(0)))
                ambline = Replace(ambline, "<GIRISAMBAR>", tamsayi(Split(ambar2, ",")(0)))
                ambline = Replace(ambline, "<CIKISFABRIKANO>", "0")
                ' Both lines of every staged row hang off the single slip created above.
                ambline = Replace(ambline, "<STOKFISREF>", slgirisref)
                ambline = Replace(ambline, "<MIKTAR>", rakamvn(satirmiktar))
                ambline = Replace(ambline, "<BIRIMREF>", dt.Rows(i12)("BIRIMREF"))
                ambline = Replace(ambline, "<BIRIMSETREF>", dt.Rows(i12)("UNITSETREF"))
                ambline = Replace(ambline, "<UINFO1>", rakamvn(satiruinfo1))
                ambline = Replace(ambline, "<UINFO2>", rakamvn(satiruinfo2))
                ambline = Replace(ambline, "<CARIREF>", tamsayi(cariref))
                ambline = Replace(ambline, "<AY>", transtar.Month)
                ambline = Replace(ambline, "<YIL>", transtar.Year)
                ambline = Replace(ambline, "<SIRANO>", satirno)
                ambline = Replace(ambline, "<GUID>", Guid.NewGuid.ToString)

                mySqlcommand.Connection = sqlconn
                mySqlcommand.CommandText = ambline
                Try
                    mySqlDataReader = mySqlcommand.ExecuteReader()
                    While mySqlDataReader.Read()
                        cikissatirref = mySqlDataReader("SCOPE_ID_COLUMN")
                    End While
                    mySqlDataReader.Close()
                Catch
                    mySqlDataReader.Close()
                    Log_FisErrorYaz("Çıkış:  " + Err.Description)
                    islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Çıkış: " + Err.Description
                End Try
                If cikissatirref = "" Then
                    Log_FisErrorYaz("Çıkış:  " + "Fiş İşlenmedi")
                    islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Çıkış: " + "Fiş İşlenmedi"
                End If
                'GİRİŞ
                ambline = My.Resources.AMBARLINE.ToString
                ambline = Replace(ambline, "<VERITABANI>", sqllogoveritabanial)
                ambline = Replace(ambline, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
                ambline = Replace(ambline, "<STOKREF>", dt.Rows(i12)("LOGICALREF"))
                ambline = Replace(ambline, "<TARIH>", Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString)
                ambline = Replace(ambline, "<SAAT>", saathesaplama(Now))
                ambline = Replace(ambline, "<IOCODE>", "2")
                ambline = Replace(ambline, "<CIKISAMBAR>", tamsayi(Split(ambar2, ",")(0)))
                ambline = Replace(ambline, "<GIRISAMBAR>", tamsayi(Split(ambar1, ",")(0)))
                ambline = Replace(ambline, "<CIKISFABRIKANO>", "0")
                ambline = Replace(ambline, "<STOKFISREF>", slgirisref)
                ambline = Replace(ambline, "<MIKTAR>", rakamvn(satirmiktar))
                ambline = Replace(ambline, "<BIRIMREF>", dt.Rows(i12)("BIRIMREF"))
                ambline = Replace(ambline, "<BIRIMSETREF>", dt.Rows(i12)("UNITSETREF"))
                ambline = Replace(ambline, "<UINFO1>", rakamvn(satiruinfo1))
                ambline = Replace(ambline, "<UINFO2>", rakamvn(satiruinfo2))
                ambline = Replace(ambline, "<CARIREF>", tamsayi(cariref))
                ambline = Replace(ambline, "<AY>", transtar.Month)
                ambline = Replace(ambline, "<YIL>", transtar.Year)
                ambline = Replace(ambline, "<SIRANO>", satirno)
                ambline = Replace(ambline, "<GUID>", Guid.NewGuid.ToString)
                mySqlcommand.Connection = sqlconn
                mySqlcommand.CommandText = ambline
                Try
                    mySqlDataReader = mySqlcommand.ExecuteReader()
                    While mySqlDataReader.Read()
                        girissatirref = mySqlDataReader("SCOPE_ID_COLUMN")
                    End While
                    mySqlDataReader.Close()
                Catch
                    mySqlDataReader.Close()
                    Log_FisErrorYaz("Giriş:  " + Err.Description)
                    islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Giriş: " + Err.Description
                End Try
                If girissatirref = "" Then
                    Log_FisErrorYaz("Giriş:  " + "Fiş İşlenmedi")
                    islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>Giriş: " + "Fiş İşlenmedi"
                End If
                ' Lot lists are per staged row, so they are emptied before the row's own
                ' DEPOSERILOT entries are read.
                seriliotfili.Clear() : seriliotmiktar.Clear()
                'SLTRANS KAYITLARINI İŞLE DEPO-LOGO
                seriliotlineno = 0
                mySqlcommand1.Connection = sqlconn1
                ' Each entry links this staged row's ID to an existing ERP lot record (SLTRANSREF)
                ' with the quantity taken from it.
                mySqlcommand1.CommandText = "SELECT * FROM DEPOSERILOT WHERE DTRANSREF='" & dt.Rows(i12)("ID") & "'"
                mySqlDataReader = mySqlcommand1.ExecuteReader()
                While mySqlDataReader.Read()
                    seriliotfili.Add(mySqlDataReader("SLTRANSREF")) : seriliotmiktar.Add(mySqlDataReader("MIKTAR"))
                End While
                mySqlDataReader.Close()
                ' Each lot produces two ERP lot records: an out record bound to the out line in
                ' ambar1, then an in record bound to the in line in ambar2. Each record is
                ' followed by a flag in DEPOSERILOT and a call to Transferonay.sltransduzelt.
                For i8 As Integer = 0 To seriliotfili.Count - 1
                    ' These locals reset to "0" and 0 for every lot. slttype and sonkgun are
                    ' declared outside, so they keep the previous lot's values if the lookup finds
                    ' no row.
                    Dim insttline As String = "0", instranslog As String = "0", slref As String = "0"
                    Dim inslamount As Double = 0, mainamount As Double = 0
                    Dim lotmiktar As Double = 0, lotuinfo1 As Double = 0, lotuinfo2 As Double = 0
                    Dim lotremamount As Double = 0, lotremlnunitamnt As Double = 0
                    seriliotlineno = seriliotlineno + 1
                    mySqlcommand.Connection = sqlconn
                    ' The source lot record supplies the line and record references, the lot, the
                    ' expiry and the lot type that the new out record points back to.
                    mySqlcommand.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF='" & seriliotfili(i8).ToString & "'"
                    mySqlDataReader = mySqlcommand.ExecuteReader()
                    While mySqlDataReader.Read()
                        insttline = mySqlDataReader("STTRANSREF")
                        instranslog = mySqlDataReader("LOGICALREF")
                        slref = mySqlDataReader("SLREF")
                        sonkgun = mySqlDataReader("EXPDATE")
                        slttype = mySqlDataReader("SLTYPE")
                    End While
                    mySqlDataReader.Close()
                    ' Worked case with lot quantity 10, carpan 2, carpan2 1. Type "1" gives
                    ' amounts 5 in the second unit, quantity 10 and UINFO 10/5. Type "2" writes 1
                    ' everywhere. Any other type leaves all amounts at 0.
                    If slttype = "1" Then
                        inslamount = seriliotmiktar(i8) / carpan * carpan2
                        mainamount = seriliotmiktar(i8) / carpan * carpan2
                        lotmiktar = seriliotmiktar(i8)
                        lotremamount = 0
                        lotremlnunitamnt = 0
                        lotuinfo1 = seriliotmiktar(i8)
                        lotuinfo2 = seriliotmiktar(i8) / carpan * carpan2
                    ElseIf slttype = "2" Then
                        inslamount = 1
                        mainamount = 1
                        lotmiktar = 1
                        lotremamount = 0
                        lotremlnunitamnt = 0
                        lotuinfo1 = 1
                        lotuinfo2 = 1
                    End If
                    ' For the out record the remaining amounts are written as "0" whatever
                    ' lotremamount holds.
                    Dim inslog As String = My.Resources.SLTRANS
                    inslog = Replace(inslog, "<VERITABANI>", sqllogoveritabanial)
                    inslog = Replace(inslog, "<FIRMADONEM>", sorgufirmalıdonemlı)
                    inslog = Replace(inslog, "<STFISREF>", slgirisref)
                    inslog = Replace(inslog, "<STLINEREF>", cikissatirref)
                    inslog = Replace(inslog, "<INTRANSREF>", insttline)
                    inslog = Replace(inslog, "<INSLTRANSREF>", instranslog)
                    inslog = Replace(inslog, "<INSLAMOUNT>", rakamvn(inslamount))
                    inslog = Replace(inslog, "<SIRANO>", seriliotlineno)
                    inslog = Replace(inslog, "<STOKREF>", dt.Rows(i12)("LOGICALREF"))
                    inslog = Replace(inslog, "<TARIH>", Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString)
                    inslog = Replace(inslog, "<IOKOD>", "3")
                    inslog = Replace(inslog, "<AMBARNO>", tamsayi(Split(ambar1, ",")(0)))
                    inslog = Replace(inslog, "<FISTYPE>", "25")
                    inslog = Replace(inslog, "<SLTYPE>", slttype)
                    inslog = Replace(inslog, "<SLREF>", slref)
                    inslog = Replace(inslog, "<MAINAMOUNT>", rakamvn(mainamount))
                    inslog = Replace(inslog, "<BIRIMREF>", dt.Rows(i12)("BIRIMREF"))
                    inslog = Replace(inslog, "<MIKTAR>", rakamvn(lotmiktar))
                    inslog = Replace(inslog, "<REMAMOUNT>", "0")
                    inslog = Replace(inslog, "<REMLNUNITAMNT>", "0")
                    inslog = Replace(inslog, "<UINFO1>", rakamvn(lotuinfo1))
                    inslog = Replace(inslog, "<UINFO2>", rakamvn(lotuinfo2))
                    inslog = Replace(inslog, "<SONKULTARIH>", Format(sonkgun.Day, "00") + "-" + Format(sonkgun.Month, "00") + "-" + sonkgun.Year.ToString)
                    inslog = Replace(inslog, "<OUTCOST>", "0")
                    inslog = Replace(inslog, "<OUTCOSTCURR>", "0")
                    inslog = Replace(inslog, "<OUTCOSTUFRS>", "0")
                    inslog = Replace(inslog, "<OUTCOSTCURRUFRS>", "0")
                    inslog = Replace(inslog, "<GUID>", Guid.NewGuid.ToString)
                    mySqlcommand.Connection = sqlconn
                    mySqlcommand.CommandText = inslog
                    ' Because the id is preset to "0", the empty check below fires only when the
                    ' returned column itself converts to an empty string.
                    yenisltransref = "0"
                    Try
                        mySqlDataReader = mySqlcommand.ExecuteReader()
                        While mySqlDataReader.Read()
                            yenisltransref = mySqlDataReader("SCOPE_ID_COLUMN")
                        End While
                        mySqlDataReader.Close()
                    Catch
                        mySqlDataReader.Close()
                        Log_FisErrorYaz("SeriLot Çıkış:  " + Err.Description)
                        islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>SeriLot Çıkış: " + Err.Description
                    End Try

                    If yenisltransref = "" Then
                        Log_FisErrorYaz("SeriLot Çıkış:  " + "Serilot İşlenmedi")
                        islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>SeriLot Çıkış: " + "Serilot İşlenmedi"
                    End If
                    'SQLDEPO İŞLEME
                    mySqlcommand1.Connection = sqlconn1
                    ' The lot's out side is flagged on the staging connection inside islem1, so a
                    ' later rollback clears the flag too.
                    mySqlcommand1.CommandText = "UPDATE DEPOSERILOT SET OUTLFISREF='1' WHERE SLTRANSREF='" & seriliotfili(i8).ToString & "' AND DTRANSREF='" & dt.Rows(i12)("ID") & "'"
                    mySqlcommand1.ExecuteNonQuery()
                    'SLTRANS DÜZELTME-LOGO
                    Transferonay.sltransduzelt(yenisltransref, sqlconn, mySqlcommand)
                    'LOGO GİRİŞ EKLEME
                    insttline = "0" : instranslog = "0" : slref = "0"
                    ' The in record takes its back-references from the out record just inserted on
                    ' this same connection. Its reader therefore sees that uncommitted row and any
                    ' change sltransduzelt made to it.
                    mySqlcommand.Connection = sqlconn
                    mySqlcommand.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF='" & yenisltransref & "'"
                    mySqlDataReader = mySqlcommand.ExecuteReader()
                    While mySqlDataReader.Read()
                        insttline = mySqlDataReader("STTRANSREF")
                        instranslog = mySqlDataReader("LOGICALREF")
                        slref = mySqlDataReader("SLREF")
                        sonkgun = mySqlDataReader("EXPDATE")
                        slttype = mySqlDataReader("SLTYPE")
                    End While
                    mySqlDataReader.Close()
                    ' For the in record the remaining amounts equal the moved amount. With lot 10,
                    ' carpan 2 and carpan2 1, REMAMOUNT is 5 and REMLNUNITAMNT 10; type "2" writes
                    ' 1 for all of them.
                    If slttype = "1" Then
                        inslamount = seriliotmiktar(i8) / carpan * carpan2
                        mainamount = seriliotmiktar(i8) / carpan * carpan2
                        lotmiktar = seriliotmiktar(i8)
                        lotremamount = seriliotmiktar(i8) / carpan * carpan2
                        lotremlnunitamnt = seriliotmiktar(i8)
                        lotuinfo1 = seriliotmiktar(i8)
                        lotuinfo2 = seriliotmiktar(i8) / carpan * carpan2
                    ElseIf slttype = "2" Then
                        inslamount = 1
                        mainamount = 1
                        lotmiktar = 1
                        lotremamount = 1
                        lotremlnunitamnt = 1
                        lotuinfo1 = 1
                        lotuinfo2 = 1
                    End If
                    inslog = My.Resources.SLTRANS
                    inslog = Replace(inslog, "<VERITABANI>", sqllogoveritabanial)
                    inslog = Replace(inslog, "<FIRMADONEM>", sorgufirmalıdonemlı)
                    inslog = Replace(inslog, "<STFISREF>", slgirisref)
                    inslog = Replace(inslog, "<STLINEREF>", girissatirref)
                    inslog = Replace(inslog, "<INTRANSREF>", insttline)
                    inslog = Replace(inslog, "<INSLTRANSREF>", instranslog)
                    inslog = Replace(inslog, "<INSLAMOUNT>", rakamvn(inslamount))
                    inslog = Replace(inslog, "<SIRANO>", seriliotlineno)
                    inslog = Replace(inslog, "<STOKREF>", dt.Rows(i12)("LOGICALREF"))
                    inslog = Replace(inslog, "<TARIH>", Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString)
                    inslog = Replace(inslog, "<IOKOD>", "2")
                    inslog = Replace(inslog, "<AMBARNO>", tamsayi(Split(ambar2, ",")(0)))
                    inslog = Replace(inslog, "<FISTYPE>", "25")
                    inslog = Replace(inslog, "<SLTYPE>", slttype)
                    inslog = Replace(inslog, "<SLREF>", slref)
                    inslog = Replace(inslog, "<MAINAMOUNT>", rakamvn(mainamount))
                    inslog = Replace(inslog, "<BIRIMREF>", dt.Rows(i12)("BIRIMREF"))
                    inslog = Replace(inslog, "<MIKTAR>", rakamvn(lotmiktar))
                    inslog = Replace(inslog, "<REMAMOUNT>", rakamvn(lotremamount))
                    inslog = Replace(inslog, "<REMLNUNITAMNT>", rakamvn(lotremlnunitamnt))
                    inslog = Replace(inslog, "<UINFO1>", rakamvn(lotuinfo1))
                    inslog = Replace(inslog, "<UINFO2>", rakamvn(lotuinfo2))
                    inslog = Replace(inslog, "<SONKULTARIH>", Format(sonkgun.Day, "00") + "-" + Format(sonkgun.Month, "00") + "-" + sonkgun.Year.ToString)
                    inslog = Replace(inslog, "<OUTCOST>", "0")
                    inslog = Replace(inslog, "<OUTCOSTCURR>", "0")
                    inslog = Replace(inslog, "<OUTCOSTUFRS>", "0")
                    inslog = Replace(inslog, "<OUTCOSTCURRUFRS>", "0")
                    inslog = Replace(inslog, "<GUID>", Guid.NewGuid.ToString)
                    mySqlcommand.Connection = sqlconn
                    mySqlcommand.CommandText = inslog
                    yenisltransref = "0"
                    Try
                        mySqlDataReader = mySqlcommand.ExecuteReader()
                        While mySqlDataReader.Read()
                            yenisltransref = mySqlDataReader("SCOPE_ID_COLUMN")
                        End While
                        mySqlDataReader.Close()
                    Catch
                        mySqlDataReader.Close()
                        Log_FisErrorYaz("SeriLot Giriş:  " + Err.Description)
                        islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>SeriLot Giriş:" + Err.Description
                    End Try

                    If yenisltransref = "" Then
                        Log_FisErrorYaz("SeriLot Giriş:  " + "Serilot İşlenmedi")
                        islem.Rollback() : islem1.Rollback() : sqlconn.Close() : sqlconn1.Close() : Return "<err>SeriLot Giriş:" + "Serilot İşlenmedi"
                    End If
                    'SQLDEPO İŞLEME
                    mySqlcommand1.Connection = sqlconn1
                    ' INLFISREF is flagged only after the in record exists, so a lot with both
                    ' flags set has both ERP records in this transaction.
                    mySqlcommand1.CommandText = "UPDATE DEPOSERILOT SET INLFISREF='1'  WHERE SLTRANSREF='" & seriliotfili(i8).ToString & "' AND DTRANSREF='" & dt.Rows(i12)("ID") & "'"
                    mySqlcommand1.ExecuteNonQuery()
                    'SLTRANS DÜZELTME-LOGO
                    Transferonay.sltransduzelt(yenisltransref, sqlconn, mySqlcommand)
                Next
            Next

        End If

        ' cari is read as "code-name". With no "-", index 1 throws and fnm stays "".
        Dim cnm As String = "", fnm As String = ""
        Try
            cnm = Split(cari, "-")(0)
        Catch
        End Try

        Try
            fnm = Split(cari, "-")(1)
        Catch
        End Try
        Dim kntvar As String = "", kntvar2 As String = ""
        Try
            ' For example "12-Store" gives "12" and "Store". A ted without "-" sets kntvar first,
            ' then throws at index 1, and the Catch resets both values.
            kntvar = Split(ted, "-")(0) 'kod
            kntvar2 = Split(ted, "-")(1) 'aciklama
        Catch
            kntvar = "0"
            kntvar2 = ""
        End Try
        Dim fisrefdepo As String = "0"
        mySqlcommand1.Connection = sqlconn1
        ' VALUES is positional, so the order here must match the table's column order: slip
        ' number, target pair before source pair, then the rest. The date text is day-month-year
        ' plus the current hour and minute, and lotkul records which mode was used. This insert
        ' also runs in lotkul "3" mode, where no ERP slip exists.
        mySqlcommand1.CommandText = "INSERT INTO DEPOTRANSFIS VALUES('" & lotno & "',@isyeri2,@ambar2,@isyeri1,@ambar1,@kntvar,@kntvar2,'" & Format(transtar.Day, "00") + "-" + Format(transtar.Month, "00") + "-" + transtar.Year.ToString + " " + Format(Now.Hour, "00") + ":" + Format(Now.Minute, "00") & "',@cnm,@fnm,@cariref,@ted,@tal,@sesref,'" & lotkul & "','" & sqltirnak(Mid(aciklama, 1, 50)) & "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
        mySqlcommand1.Parameters.Clear()
        mySqlcommand1.Parameters.AddWithValue("@isyeri2", If(isyeri2, ""))
        mySqlcommand1.Parameters.AddWithValue("@ambar2", If(ambar2, ""))
        mySqlcommand1.Parameters.AddWithValue("@isyeri1", If(isyeri1, ""))
        mySqlcommand1.Parameters.AddWithValue("@ambar1", If(ambar1, ""))
        mySqlcommand1.Parameters.AddWithValue("@kntvar", If(Trim(kntvar), ""))
        mySqlcommand1.Parameters.AddWithValue("@kntvar2", If(Trim(kntvar2), ""))
        mySqlcommand1.Parameters.AddWithValue("@cnm", If(Trim(cnm), ""))
        mySqlcommand1.Parameters.AddWithValue("@fnm", If(Trim(fnm), ""))
        mySqlcommand1.Parameters.AddWithValue("@cariref", If(cariref, ""))
        mySqlcommand1.Parameters.AddWithValue("@ted", If(Mid(ted, 1, 250), ""))
        mySqlcommand1.Parameters.AddWithValue("@tal", If(Mid(tal, 1, 250), ""))
        mySqlcommand1.Parameters.AddWithValue("@sesref", If(sesref, ""))
        mySqlDataReader = mySqlcommand1.ExecuteReader()
        While mySqlDataReader.Read()
            fisrefdepo = mySqlDataReader("SCOPE_ID_COLUMN").ToString
        End While
        mySqlDataReader.Close()
        mySqlcommand1.Parameters.Clear()
        mySqlcommand1.Connection = sqlconn1
        ' Every open row of the session gets DRM 1 and the new header's id, so a repeated call for
        ' the same session finds nothing to transfer.
        mySqlcommand1.CommandText = "UPDATE DEPOTRANS SET DRM='1',FISREF='" & fisrefdepo & "' WHERE DRM='0' AND SESREF=@sesref"
        mySqlcommand1.Parameters.AddWithValue("@sesref", If(sesref, ""))
        mySqlcommand1.ExecuteNonQuery()
        mySqlcommand1.Parameters.Clear()

        ' The ERP transaction is committed before the staging one; the two are separate commits.
        islem.Commit() : islem1.Commit()
        sqlconn.Close()
        sqlconn1.Close()

        'POS Yenile
        For i As Integer = 1 To 50
            ' Keys POS1 through POS50 in the Data section of update.ini at the site root are all
            ' set to "1", and only after both commits succeed.
            WriteINI("Data", "POS" & CStr(i), "1", System.Web.HttpContext.Current.Server.MapPath("~") & "\update.ini")
        Next

        ' Both connections are already closed; closing a closed SqlConnection again does nothing.
        sqlconn.Close() : sqlconn1.Close() : Return "ok"

    End Function

    ''' <summary>
    ''' Parses the trimmed text as a whole number in the invariant culture and returns its canonical
    ''' form, or "0" when parsing fails. For example " 007 " gives "7", "-4" gives "-4", and "3.5",
    ''' an empty string or a value beyond Long's range gives "0".
    ''' </summary>
    Private Shared Function tamsayi(deger As String) As String
        Dim n As Long
        If Long.TryParse(Trim(deger), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then
            Return n.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function

End Class
