Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.IO

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the open lines of a session as one warehouse transfer. It first checks rights and zero
    ''' quantities, and users without the lot-skip right also get lot-total checks. It then builds a
    ''' MATERIAL_SLIPS XML document and hands it to Transferonay.ObjectDepoTransferYap. Finally it
    ''' records the slip in DEPOTRANSFIS and marks the lines and their lot rows as posted. Returns
    ''' "ok", "" when there are no open lines, or an "&lt;err&gt;"/"&lt;serierr&gt;" message.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Shared Function objectTransferYap(ByVal sesref As String, ByVal isyeri1 As String, ByVal ambar1 As String, ByVal isyeri2 As String, ByVal ambar2 As String, ByVal transfertarihi As String, ByVal aciklama As String, ByVal cariref As String, ByVal cari As String, ByVal ted As String, ByVal tal As String, ByVal kulyet As String) As String
        ' The kulyet argument is overwritten by the session value, so rights are taken from the
        ' session. Character 1 = "1" allows transfers; character 4 = "1" selects lotkul "3" below.
        kulyet = System.Web.HttpContext.Current.Session("kulyet")
        If Mid(kulyet, 1, 1) <> "1" Then Return "<err>Kullanıcı Transfer Yetkisi Bulunamadı."
        Dim mySqlConnectionLOGO As New SqlConnection
        Dim mySqlConnectionRST As New SqlConnection
        Dim myReader As SqlDataReader
        Dim mySqlCommandLogo As New SqlCommand
        Dim mySqlCommandRST As New SqlCommand
        Dim donusmesaj As String = ""
        ' transfertarihi is converted to a Date here, before any connection opens; text that is
        ' not a date throws out of the method.
        Dim tariht As Date = transfertarihi


        If sqlserveradial = "" Then
            readsetting()
        End If

        mySqlConnectionLOGO.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        mySqlConnectionLOGO.Open()

        ' DATEFORMAT dmy lets the day-first date text built into later statements parse correctly,
        ' such as the DATE_ filter and the DEPOTRANSFIS date.
        If mySqlConnectionLOGO.State = ConnectionState.Open Then
            mySqlCommandLogo.Connection = mySqlConnectionLOGO
            mySqlCommandLogo.CommandText = "Set DateFormat dmy"
            mySqlCommandLogo.ExecuteNonQuery()
        End If

        mySqlConnectionRST.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        mySqlConnectionRST.Open()

        If mySqlConnectionRST.State = ConnectionState.Open Then
            mySqlCommandRST.Connection = mySqlConnectionRST
            mySqlCommandRST.CommandText = "Set DateFormat dmy"
            mySqlCommandRST.ExecuteNonQuery()
        End If

        Dim sifirmiktar As Integer = 0
        mySqlCommandRST.Connection = mySqlConnectionRST
        ' Any tracked line (TRACKTYPE 1 or 2) with a quantity of 0 or less stops the whole
        ' transfer before anything is written.
        mySqlCommandRST.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        mySqlCommandRST.Parameters.Clear()
        mySqlCommandRST.Parameters.AddWithValue("@sesref", If(sesref, ""))
        myReader = mySqlCommandRST.ExecuteReader
        Do While myReader.Read
            If CDbl(myReader("MIKTAR")) <= 0 Then
                sifirmiktar = 1
            End If
        Loop
        myReader.Close()

        If sifirmiktar = 1 Then
            mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu."
        End If

        Dim lotdurum As Integer = 0
        Dim depomik As Double = 0
        Dim ambarmik As Double = 0
        Dim depofistakip As New List(Of String)
        Dim itemref As New List(Of String)
        Dim ambmik As Double = 0
        Dim lotkul As String = "0"
        ' lotkul "3" skips both the lot checks and the XML posting; only the local slip record and
        ' the posted flags are written, and "3" is stored in DEPOTRANSFIS.
        If Mid(kulyet, 4, 1) = "1" Then
            lotkul = "3"
        Else
            lotkul = "0"
        End If

        ' Builds three totals over the tracked lines. depomik is their quantities, ambarmik is the
        ' lot amounts assigned to them in DEPOSERILOT, and ambmik is the remaining amounts of
        ' matching SLTYPE 1 stock rows in the source warehouse, summed once per line. lotdurum
        ' becomes 1 only when at least one tracked line exists, so untracked sessions skip all
        ' four checks.
        If lotkul = "0" Then
            mySqlCommandRST.Connection = mySqlConnectionRST
            mySqlCommandRST.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR,ITEMREF FROM DEPOTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
            mySqlCommandRST.Parameters.Clear()
            mySqlCommandRST.Parameters.AddWithValue("@sesref", If(sesref, ""))
            myReader = mySqlCommandRST.ExecuteReader
            Do While myReader.Read
                depomik = depomik + myReader("MIKTAR")
                depofistakip.Add(myReader("ID"))
                itemref.Add(myReader("ITEMREF"))
                lotdurum = 1
            Loop
            myReader.Close()

            For b As Integer = 0 To depofistakip.Count - 1
                mySqlCommandRST.Connection = mySqlConnectionRST
                mySqlCommandRST.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                mySqlCommandRST.Parameters.Clear()
                mySqlCommandRST.Parameters.AddWithValue("@dtransref", depofistakip.Item(b).ToString())
                myReader = mySqlCommandRST.ExecuteReader
                Do While myReader.Read
                    ambarmik = ambarmik + myReader("MIKTAR")
                Loop
                myReader.Close()

                mySqlCommandLogo.Connection = mySqlConnectionLOGO
                ' Uses the same stock filter as serilotyukleme for tracktype "1", with the
                ' warehouse bound as @invenno from the first part of ambar1.
                mySqlCommandLogo.CommandText = "SELECT ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 1) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND (TRANS.INVENNO = @invenno) AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND (TRANS.DATE_ <= '" & DateTime.Now.Date & "') AND (TRANS.IOCODE IN (1,2))"
                mySqlCommandLogo.Parameters.Clear()
                mySqlCommandLogo.Parameters.AddWithValue("@itemref", itemref.Item(b).ToString())
                mySqlCommandLogo.Parameters.AddWithValue("@invenno", Split(ambar1, ",")(0))
                myReader = mySqlCommandLogo.ExecuteReader
                Do While myReader.Read
                    ambmik = ambmik + myReader("KMIKTAR")
                Loop
                myReader.Close()

            Next

            ' The checks run in order and the first match returns. They are: assigned more than
            ' stock (the only one logged), assigned not equal to the line total, then non-positive
            ' totals. For example, lines of 5 and 3 give depomik 8, and lot rows of 5 and 2 give
            ' ambarmik 7; with enough stock, the second message is returned.
            If lotdurum = 1 And ambarmik > ambmik Then
                Log_FisErrorYaz("Logo Seri/Lot Miktarlarında eksikler var. İşlem Durduruldu.")

                mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Logo Seri/Lot Miktarlarında eksikler var. İşlem Durduruldu."
            ElseIf lotdurum = 1 And ambarmik <> depomik Then
                mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            ElseIf lotdurum = 1 And ambarmik <= 0 Then
                mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            ElseIf lotdurum = 1 And depomik <= 0 Then
                mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
        End If


        ' Only the listed columns are predefined; Load adds ID and MIKTAR from the query as
        ' further columns.
        Dim fisDataTable = New DataTable
        fisDataTable.Columns.Add("LOGICALREF", System.Type.GetType("System.String")).DefaultValue = "0"
        fisDataTable.Columns.Add("CODE", System.Type.GetType("System.String")).DefaultValue = ""
        fisDataTable.Columns.Add("NAME", System.Type.GetType("System.String")).DefaultValue = ""
        fisDataTable.Columns.Add("BIRIM", System.Type.GetType("System.String")).DefaultValue = ""
        fisDataTable.Columns.Add("BIRIMREF", System.Type.GetType("System.String")).DefaultValue = ""
        fisDataTable.Columns.Add("UNITSETREF", System.Type.GetType("System.String")).DefaultValue = "0"
        fisDataTable.Columns.Add("TRACKTYPE", System.Type.GetType("System.String")).DefaultValue = "0"

        mySqlCommandRST.Connection = mySqlConnectionRST
        mySqlCommandRST.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
        mySqlCommandRST.Parameters.Clear()
        mySqlCommandRST.Parameters.AddWithValue("@sesref", If(sesref, ""))
        myReader = mySqlCommandRST.ExecuteReader
        fisDataTable.Load(myReader)
        myReader.Close()

        ' A session with no open lines returns "" and writes nothing.
        If fisDataTable.Rows.Count = 0 Then
            mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return ""
        End If
        Dim carikodu As String = ""
        Dim caricari As String = ""
        ' cari is read as "code-name". Each part is taken in its own Try, so a missing name leaves
        ' caricari "" while the code is kept.
        Try
            carikodu = Split(cari, "-")(0)
        Catch
        End Try

        Try
            caricari = Split(cari, "-")(1)
        Catch
        End Try
        Dim tedcode As String = ""
        Dim tedname As String = ""
        ' ted is split the same way, but here a missing name also resets tedcode to "0".
        Try

            tedcode = Split(ted, "-")(0)
            tedname = Split(ted, "-")(1)

        Catch
            tedcode = "0"
            tedname = ""
        End Try

        Dim talcode As String = ""
        Dim talname As String = ""
        Dim fistalepdepret As String = ""
        Dim fisaciklama As String = ""
        Dim fisnumarasi As String = ""
        ' The slip number is "AT" followed by a two-digit year, then month, day, hour, minute and
        ' second, then the first digit of the milliseconds: 15 characters. The same number is
        ' stored in DEPOTRANSFIS below.
        fisnumarasi = "AT" & Mid(Now.Year, 3, 2) & Format(Now.Month, "00") & Format(Now.Day, "00") & Format(Now.Hour, "00") & Format(Now.Minute, "00") & Format(Now.Second, "00") & Mid(Now.Millisecond, 1, 1)

        Dim userindexaylik As String = "1"
        Try
            ' CREATED_BY gets the first "-" part of ted and falls back to "1" only when the split
            ' throws.
            userindexaylik = Split(ted, "-")(0)
        Catch
            userindexaylik = "1"
        End Try

        If lotkul = "0" Then
            ' The XML is built in memory and sent only if writing succeeds; a failure inside is
            ' logged and returns "<serierr>" before anything is posted.
            Dim writer As New StringWriter(New System.Text.StringBuilder)
            Dim xmlWriter As New XmlTextWriter(writer)
            xmlWriter.WriteStartDocument(True)
            xmlWriter.Formatting = Formatting.Indented
            xmlWriter.Indentation = 2
            xmlWriter.WriteStartElement("MATERIAL_SLIPS")

            Try
                xmlWriter.WriteStartElement("SLIP")
                xmlWriter.WriteAttributeString("DBOP", "INS")
                xmlWriter.WriteElementString("GROUP", "3")
                xmlWriter.WriteElementString("TYPE", "25")
                xmlWriter.WriteElementString("NUMBER", fisnumarasi)
                ' DATE is the chosen transfer date as dd.MM.yyyy; DATE_CREATED and the
                ' HOUR/MIN/SEC fields use the server clock.
                xmlWriter.WriteElementString("DATE", Format(tariht.Day, "00") & "." & Format(tariht.Month, "00") & "." & tariht.Year)
                ' TIME is the packed integer from saathesaplama, not clock text.
                xmlWriter.WriteElementString("TIME", saathesaplama(Now))
                ' DOC_NUMBER carries the session reference, cut to its first 30 characters.
                xmlWriter.WriteElementString("DOC_NUMBER", Mid(sesref, 1, 30))
                xmlWriter.WriteElementString("DOC_TRACK_NR", "RST")
                xmlWriter.WriteElementString("AUXIL_CODE", "")
                xmlWriter.WriteElementString("AUTH_CODE", "")
                xmlWriter.WriteElementString("ARP_CODE", carikodu)
                ' Source and destination values are the integer first parts of ambar1/ambar2 and
                ' isyeri1/isyeri2. The warehouse number is also sent as the cost group.
                xmlWriter.WriteElementString("SOURCE_WH", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("SOURCE_COST_GRP", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("SOURCE_DIVISION_NR", CInt(Split(isyeri1, ",")(0)))
                xmlWriter.WriteElementString("DEST_WH", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("DEST_COST_GRP", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("DEST_DIVISION_NR", CInt(Split(isyeri2, ",")(0)))
                ' Footnotes are cut to 50 characters with Mid.
                xmlWriter.WriteElementString("FOOTNOTE1", Mid(aciklama, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE2", Mid(ted, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE3", Mid(tal, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE4", "")
                xmlWriter.WriteElementString("CREATED_BY", userindexaylik)
                xmlWriter.WriteElementString("DATE_CREATED", Format(Now.Day, "00") & "." & Format(Now.Month, "00") & "." & Now.Year)
                xmlWriter.WriteElementString("HOUR_CREATED", Format(Now.Hour, "00"))
                xmlWriter.WriteElementString("MIN_CREATED", Format(Now.Minute, "00"))
                xmlWriter.WriteElementString("SEC_CREATED", Format(Now.Second, "00"))
                xmlWriter.WriteElementString("CURRSEL_TOTALS", "1")
                xmlWriter.WriteElementString("RC_RATE", "0")
                Dim uniqueIDyaz As Integer = 0
                Dim uniquesatirardayaz As Integer = 0
                Dim sourceindex As String = ""
                Dim sourcecostgrp As String = ""
                Dim L_uconv1 As Double = 1
                Dim L_uconv2 As Double = 1
                Dim L_unitcur1 As Double = 0
                Dim L_unitqty As Double = 1
                Dim L_unitqty1 As Double = 0
                Dim L_unitqty2 As Double = 0
                Dim L_slunitqty1 As Double = 0
                Dim L_slunitqty2 As Double = 0
                Dim forunitqty As Double = 0
                Dim forunitqty1 As Double = 0
                Dim forunitqty2 As Double = 0
                Dim forunitqty3 As Double = 0
                Dim forunitqty4 As Double = 0
                Dim L_sourceref As String = ""
                Dim L_sltransref As String = ""
                Dim L_slref As String = ""
                Dim L_sltype As String = ""
                Dim L_dateexp As Date = "21-12-" & Now.Year
                Dim serilotrefler As New List(Of String)
                Dim serimiktar As New List(Of Double)
                xmlWriter.WriteStartElement("TRANSACTIONS")
                For a As Integer = 0 To fisDataTable.Rows.Count - 1

                    ' The factors are reset for each line, so a line with no matching unit row
                    ' uses 1 and 1 rather than the previous line's values.
                    L_uconv1 = 1
                    L_uconv2 = 1
                    L_unitcur1 = 0
                    mySqlCommandLogo.Connection = mySqlConnectionLOGO
                    ' The unit line's conversion factors apply unless the item has its own in
                    ' _ITMUNITA, which the ISNULL picks first.
                    mySqlCommandLogo.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF=@itemref) WHERE UNIT.LOGICALREF=@unitref"
                    mySqlCommandLogo.Parameters.Clear()
                    mySqlCommandLogo.Parameters.AddWithValue("@itemref", fisDataTable.Rows(a).Item("LOGICALREF"))
                    mySqlCommandLogo.Parameters.AddWithValue("@unitref", fisDataTable.Rows(a).Item("BIRIMREF"))
                    myReader = mySqlCommandLogo.ExecuteReader
                    Do While myReader.Read
                        L_uconv1 = myReader("ITMUCONVFACT1")
                        L_uconv2 = myReader("ITMUCONVFACT2")
                    Loop
                    myReader.Close()

                    ' TRACKTYPE "1" sends the quantity as QUANTITY and UNIT_CONV1, and
                    ' quantity/conv1*conv2 as UNIT_CONV2; 6 with factors 1 and 12 gives 6, 6, 72.
                    ' TRACKTYPE "2" sends quantity*conv1/conv2 with the plain factors. Untracked
                    ' lines send the quantity with the plain factors.
                    If fisDataTable.Rows(a).Item("TRACKTYPE") = "1" Then
                        L_unitqty = fisDataTable.Rows(a).Item("MIKTAR")
                        L_unitqty1 = fisDataTable.Rows(a).Item("MIKTAR")
                        L_unitqty2 = (CDbl(fisDataTable.Rows(a).Item("MIKTAR")) / L_uconv1) * L_uconv2
                    ElseIf fisDataTable.Rows(a).Item("TRACKTYPE") = "2" Then
                        L_unitqty = (CDbl(fisDataTable.Rows(a).Item("MIKTAR")) * L_uconv1) / L_uconv2
                        L_unitqty1 = L_uconv1
                        L_unitqty2 = L_uconv2
                    Else

                        L_unitqty = fisDataTable.Rows(a).Item("MIKTAR")
                        L_unitqty1 = L_uconv1
                        L_unitqty2 = L_uconv2
                    End If


                    ' Line numbers run 1, 2, 3 and so on, in table order.
                    uniquesatirardayaz = uniquesatirardayaz + 1


                    xmlWriter.WriteStartElement("TRANSACTION")
                    xmlWriter.WriteElementString("ITEM_CODE", fisDataTable.Rows(a).Item("CODE"))
                    xmlWriter.WriteElementString("LINE_TYPE", "0")
                    xmlWriter.WriteElementString("SOURCEINDEX", CInt(Split(ambar1, ",")(0)))
                    xmlWriter.WriteElementString("SOURCECOSTGRP", CInt(Split(ambar1, ",")(0)))
                    xmlWriter.WriteElementString("DESTINDEX", CInt(Split(ambar2, ",")(0)))
                    xmlWriter.WriteElementString("DESTCOSTGRP", CInt(Split(ambar2, ",")(0)))
                    xmlWriter.WriteElementString("LINE_NUMBER", uniquesatirardayaz)
                    ' rakamvn turns comma-decimal text such as 2,5 into 2.5 before it goes into
                    ' the XML.
                    xmlWriter.WriteElementString("QUANTITY", rakamvn(L_unitqty))
                    xmlWriter.WriteElementString("RC_XRATE", "1")
                    xmlWriter.WriteElementString("UNIT_CODE", fisDataTable.Rows(a).Item("BIRIM"))
                    xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(L_unitqty1))
                    xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(L_unitqty2))
                    xmlWriter.WriteElementString("EDT_CURR", "1")
                    ' The lot lists and uniqueIDyaz restart for each line, so each TRANSACTION
                    ' gets only its own SL_DETAILS.
                    serilotrefler.Clear()
                    serimiktar.Clear()
                    uniqueIDyaz = 0
                    mySqlCommandRST.Connection = mySqlConnectionRST
                    ' Reads the lot rows of this line, joined by DTRANSREF = DEPOTRANS ID; a line
                    ' without rows gets an empty SL_DETAILS element.
                    mySqlCommandRST.CommandText = "SELECT * FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                    mySqlCommandRST.Parameters.Clear()
                    mySqlCommandRST.Parameters.AddWithValue("@dtransref", fisDataTable.Rows(a).Item("ID"))
                    myReader = mySqlCommandRST.ExecuteReader
                    Do While myReader.Read
                        serilotrefler.Add(myReader("SLTRANSREF"))
                        serimiktar.Add(myReader("MIKTAR"))
                    Loop
                    myReader.Close()

                    xmlWriter.WriteStartElement("SL_DETAILS")

                    For s As Integer = 0 To serilotrefler.Count - 1
                        ' The values are reset for each lot, so an unmatched SLTRANS reference
                        ' sends "0" references and the fixed default expiry rather than the
                        ' previous lot's values.
                        L_sourceref = "0"
                        L_sltransref = "0"
                        L_slref = "0"
                        L_sltype = ""
                        L_dateexp = "21-12-" & Now.Year

                        L_slunitqty1 = 0
                        L_slunitqty2 = 0
                        forunitqty = 0
                        forunitqty1 = 0
                        forunitqty2 = 0
                        forunitqty3 = 0
                        forunitqty4 = 0

                        uniqueIDyaz = uniqueIDyaz + 1
                        mySqlCommandLogo.Connection = mySqlConnectionLOGO
                        ' DEPOSERILOT's SLTRANSREF is looked up as the _SLTRANS LOGICALREF to get
                        ' the stock line, lot reference, expiry and type.
                        mySqlCommandLogo.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@slref"
                        mySqlCommandLogo.Parameters.Clear()
                        mySqlCommandLogo.Parameters.AddWithValue("@slref", serilotrefler(s).ToString())
                        myReader = mySqlCommandLogo.ExecuteReader
                        Do While myReader.Read
                            L_sourceref = myReader("STTRANSREF")
                            L_sltransref = myReader("LOGICALREF")
                            L_slref = myReader("SLREF")
                            L_dateexp = myReader("EXPDATE")
                            L_sltype = myReader("SLTYPE")
                        Loop
                        myReader.Close()

                        ' Lot rows (SLTYPE 1) scale the assigned amount by conv2/conv1, so 4 with
                        ' factors 1 and 12 gives 48 for SOURCE_QUANTITY and MU_QUANTITY. Serial
                        ' rows (SLTYPE 2) always count 1. Any other type leaves every amount at 0.
                        If L_sltype = "1" Then
                            L_slunitqty1 = (serimiktar(s) / L_uconv1) * L_uconv2
                            L_slunitqty2 = (serimiktar(s) / L_uconv1) * L_uconv2
                            forunitqty = serimiktar(s)
                            forunitqty1 = 0
                            forunitqty2 = 0
                            forunitqty3 = serimiktar(s)
                            forunitqty4 = (serimiktar(s) / L_uconv1) * L_uconv2
                        ElseIf L_sltype = "2" Then
                            L_slunitqty1 = 1
                            L_slunitqty2 = 1
                            forunitqty = 1
                            forunitqty1 = 0
                            forunitqty2 = 0
                            forunitqty3 = 1
                            forunitqty4 = 1
                        End If

                        Dim serioku As String = ""
                        mySqlCommandRST.Connection = mySqlConnectionRST
                        ' The lot code is the SERILOT of the last DEPOSERILOT row with this
                        ' SLTRANSREF, whichever line that row belongs to.
                        mySqlCommandRST.CommandText = "SELECT SERILOT FROM DEPOSERILOT WHERE SLTRANSREF=@sltransref"
                        mySqlCommandRST.Parameters.Clear()
                        mySqlCommandRST.Parameters.AddWithValue("@sltransref", serilotrefler(s).ToString())
                        myReader = mySqlCommandRST.ExecuteReader
                        Do While myReader.Read
                            serioku = myReader("SERILOT")
                        Loop
                        myReader.Close()

                        ' Each SERIAL_LOT_TRN draws from the source warehouse with IOCODE 3,
                        ' referencing the source stock line and lot transaction read above.
                        xmlWriter.WriteStartElement("SERIAL_LOT_TRN")
                        xmlWriter.WriteElementString("SOURCE_MT_REFERENCE", L_sourceref)
                        xmlWriter.WriteElementString("SOURCE_SLT_REFERENCE", L_sltransref)
                        xmlWriter.WriteElementString("SOURCE_QUANTITY", rakamvn(L_slunitqty2))
                        xmlWriter.WriteElementString("IOCODE", "3")
                        xmlWriter.WriteElementString("SOURCE_WH", CInt(Split(ambar1, ",")(0)))
                        xmlWriter.WriteElementString("SL_TYPE", L_sltype)
                        xmlWriter.WriteElementString("SL_CODE", serioku)
                        xmlWriter.WriteElementString("MU_QUANTITY", rakamvn(L_slunitqty2))
                        xmlWriter.WriteElementString("UNIT_CODE", fisDataTable.Rows(a).Item("BIRIM"))
                        xmlWriter.WriteElementString("QUANTITY", rakamvn(forunitqty))
                        xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(forunitqty3))
                        xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(forunitqty4))
                        ' DATE_EXPIRED is the lot expiry as dd.MM.yyyy, or the fixed default when
                        ' no stock row matched.
                        xmlWriter.WriteElementString("DATE_EXPIRED", Format(L_dateexp.Day, "00") & "." & Format(L_dateexp.Month, "00") & "." & L_dateexp.Year)
                        xmlWriter.WriteEndElement()
                    Next

                    ' The first end closes SL_DETAILS and the second closes TRANSACTION; the ends
                    ' must mirror the order of the starts.
                    xmlWriter.WriteEndElement()
                    xmlWriter.WriteEndElement()
                Next
                ' These close TRANSACTIONS and SLIP, and WriteEndDocument then closes
                ' MATERIAL_SLIPS.
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndDocument()

            Catch
                Log_ObjectErrorYaz("writer Error: " & Err.Description)
                mySqlConnectionLOGO.Close() : mySqlConnectionRST.Close() : Return "<serierr>Object Yazılırken Hata Oluştu."
            End Try

            ' A copy of the slip XML is written to AmbarFisi.xml at the application root before
            ' sending; each call replaces it.
            IO.File.WriteAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\AmbarFisi.xml", writer.ToString)

            ' A non-empty reply counts as an error: it is logged and returned with "<serierr>",
            ' and no local record is changed.
            donusmesaj = Transferonay.ObjectDepoTransferYap(writer.ToString)

            If donusmesaj <> "" Then

                mySqlConnectionLOGO.Close()
                mySqlConnectionRST.Close()
                Log_ObjectErrorYaz("writer Error: " & donusmesaj)
                Return "<serierr>" & donusmesaj

            End If

        End If

        Dim fisref As String = "0"
        ' And binds before Or, so this reads as (lotkul "0" and no error reply) or lotkul "3".
        If lotkul = "0" And donusmesaj = "" Or lotkul = "3" Then
            mySqlCommandRST.Connection = mySqlConnectionRST
            ' This insert is positional, with the slip number and date text embedded. The
            ' destination (isyeri2, ambar2) comes before the source (isyeri1, ambar1). The date is
            ' written dd-MM-yyyy HH:mm and read under the DATEFORMAT dmy set earlier.
            mySqlCommandRST.CommandText = "INSERT INTO DEPOTRANSFIS VALUES('" & fisnumarasi & "',@isyeri2,@ambar2,@isyeri1,@ambar1,@tedcode,@tedname,'" & Format(tariht.Day, "00") & "-" & Format(tariht.Month, "00") & "-" & tariht.Year & " " & Format(Now.Hour, "00") & ":" & Format(Now.Minute, "00") & "',@carikodu,@caricari,@cariref,@ted,@tal,@sesref,'" & lotkul & "',@aciklama); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
            mySqlCommandRST.Parameters.Clear()
            mySqlCommandRST.Parameters.AddWithValue("@isyeri2", If(isyeri2, ""))
            mySqlCommandRST.Parameters.AddWithValue("@ambar2", If(ambar2, ""))
            mySqlCommandRST.Parameters.AddWithValue("@isyeri1", If(isyeri1, ""))
            mySqlCommandRST.Parameters.AddWithValue("@ambar1", If(ambar1, ""))
            mySqlCommandRST.Parameters.AddWithValue("@tedcode", Trim(tedcode))
            mySqlCommandRST.Parameters.AddWithValue("@tedname", Trim(tedname))
            mySqlCommandRST.Parameters.AddWithValue("@carikodu", Trim(carikodu))
            mySqlCommandRST.Parameters.AddWithValue("@caricari", Trim(caricari))
            mySqlCommandRST.Parameters.AddWithValue("@cariref", If(cariref, ""))
            mySqlCommandRST.Parameters.AddWithValue("@ted", Mid(ted, 1, 250))
            mySqlCommandRST.Parameters.AddWithValue("@tal", Mid(tal, 1, 250))
            mySqlCommandRST.Parameters.AddWithValue("@sesref", If(sesref, ""))
            mySqlCommandRST.Parameters.AddWithValue("@aciklama", If(Mid(aciklama, 1, 50), ""))
            ' fisref stays "0" when no identity comes back.
            myReader = mySqlCommandRST.ExecuteReader
            Do While myReader.Read
                fisref = myReader("SCOPE_ID_COLUMN").ToString
            Loop
            myReader.Close()

            mySqlCommandRST.Connection = mySqlConnectionRST
            ' Setting DRM to 1 removes the lines from girisyukleme, tumurunsil and later
            ' transfers, which all read only DRM=0. FISREF links the lines to the new slip.
            mySqlCommandRST.CommandText = "UPDATE DEPOTRANS SET DRM='1',FISREF=@fisref WHERE DRM='0' AND SESREF=@sesref"
            mySqlCommandRST.Parameters.Clear()
            mySqlCommandRST.Parameters.AddWithValue("@fisref", fisref)
            mySqlCommandRST.Parameters.AddWithValue("@sesref", If(sesref, ""))
            mySqlCommandRST.ExecuteNonQuery()


            ' Flagging OUTLFISREF and INLFISREF as '1' drops these lot rows from the held amount
            ' that serilotyukleme subtracts from free stock.
            For b As Integer = 0 To fisDataTable.Rows.Count - 1
                mySqlCommandRST.Connection = mySqlConnectionRST
                mySqlCommandRST.CommandText = "UPDATE DEPOSERILOT SET OUTLFISREF='1', INLFISREF='1' WHERE DTRANSREF=@dtransref"
                mySqlCommandRST.Parameters.Clear()
                mySqlCommandRST.Parameters.AddWithValue("@dtransref", fisDataTable.Rows(b).Item("ID"))
                mySqlCommandRST.ExecuteNonQuery()
            Next

            ' Calls WriteINI for keys POS1 through POS50 of section Data with value "1" in
            ' update.ini at the application root.
            For x2 As Integer = 1 To 50
                WriteINI("Data", "POS" & x2, "1", System.Web.HttpContext.Current.Server.MapPath("~") & "\update.ini")
            Next

        End If

        mySqlConnectionLOGO.Close()
        mySqlConnectionRST.Close()
        Return "ok"

    End Function

End Class
