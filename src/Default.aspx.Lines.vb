Imports System.Data.SqlClient
Imports System.Web.Services

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reloads the open lines (DRM=0) of one session for display. Each DEPOTRANS row gets an HTML
    ''' option list built from its unit set, plus an SRLOK flag saying whether its lot amounts add
    ''' up to its quantity. Returns "&lt;cok&gt;" plus JSON, "" when the JSON is empty, or
    ''' "&lt;err&gt;" plus the message.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function girisyukleme(sesref As String) As String
        Dim sqlconnection1 As New SqlConnection
        Dim sqlconnection2 As New SqlConnection
        Dim dr As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd2 As New SqlCommand
        Dim tablolar(4) As String
        Dim sayac As Integer = 0
        Dim irsaliyetablenames As String = ""
        Dim depotransfertablenames As String = ""
        Dim tabloadlari As String = ""
        Dim birimselect As String = ""

        ' The connection settings are shared fields; readsetting is called first whenever the
        ' server name is still empty.
        If sqlserveradial = "" Then
            readsetting()
        End If

        ' sqlconnection1 reads the item and unit tables of the catalog named by
        ' sqllogoveritabanial. sqlconnection2 holds the DEPOTRANS and DEPOSERILOT tables that the
        ' other web methods write. Both stay open through the whole loop below.
        sqlconnection1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & _
            ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection1.Open()

        sqlconnection2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & _
            ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection2.Open()

        ' Every column is a string with a default, so DataTable.Load fills them by name and
        ' converts each value to text.
        Dim dataload As New DataTable
        dataload.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("BARCODE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("SRLOK", Type.GetType("System.String")).DefaultValue = "0"

        Dim datajson As String = ""

        Try
            sqlcmd2.Connection = sqlconnection2
            ' MIKTAR comes back with "," replaced by "." and NULL turned into '0'. BSETREF,
            ' renamed UNITSETREF, falls back to '0' so the unit lookup below always has a key.
            sqlcmd2.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'0') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE, ITEM.BARCODE AS BARCODE, ITEM.TRACKTYPE AS TRACKTYPE, SRLOK='0' FROM DEPOTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
            sqlcmd2.Parameters.AddWithValue("@sesref", If(sesref, ""))
            dr = sqlcmd2.ExecuteReader
            dataload.Load(dr)
            dr.Close()

            ' Each line costs one more query on each connection. Every reader is closed before the
            ' next command runs on the same connection, because a connection carries one open
            ' reader at a time.
            For clm As Integer = 0 To dataload.Rows.Count - 1
                birimselect = ""
                sqlcmd.Connection = sqlconnection1
                sqlcmd.Parameters.Clear()
                ' The table name is built from the sorgufirmalı prefix because table names cannot
                ' be parameters; only the unit set reference is bound.
                sqlcmd.CommandText = "SELECT * FROM " & sorgufirmalı & "_UNITSETL WHERE UNITSETREF=@unitsetref"
                sqlcmd.Parameters.AddWithValue("@unitsetref", dataload.Rows(clm).Item("UNITSETREF").ToString())
                dr = sqlcmd.ExecuteReader

                While dr.Read
                    ' The option whose LOGICALREF equals the line's stored BIRIMREF is marked
                    ' selected, so the page shows the unit chosen earlier.
                    If dataload.Rows(clm).Item("BIRIMREF") = dr("LOGICALREF") Then
                        birimselect &= "<option selected='selected' value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                    Else
                        birimselect &= "<option value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                    End If
                End While
                dr.Close()

                ' From here on BIRIM holds option markup rather than the unit code, and the JSON
                ' carries it in that form.
                dataload.Rows(clm).Item("BIRIM") = birimselect

                Dim miktar As Double = 0

                sqlcmd2.Connection = sqlconnection2
                sqlcmd2.Parameters.Clear()
                ' Totals the lot/serial amount already assigned to this line, matched through
                ' DTRANSREF = DEPOTRANS ID. ISNULL makes the total 0 when no rows exist.
                sqlcmd2.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                sqlcmd2.Parameters.AddWithValue("@dtransref", dataload.Rows(clm).Item("ID").ToString())
                dr = sqlcmd2.ExecuteReader
                While dr.Read
                    miktar = dr("MIKTAR")
                End While
                dr.Close()

                ' SRLOK ends as "1" only when the line quantity equals the assigned total and both
                ' are above zero. A quantity of 5 with lot rows of 3 and 2 gives "1"; with only
                ' the 3 it stays "0".
                If CDbl(Replace(dataload.Rows(clm).Item("MIKTAR"), ".", ",")) = miktar Then
                    dataload.Rows(clm).Item("SRLOK") = "1" '' Seri lot var'
                End If
                If CDbl(dataload.Rows(clm).Item("MIKTAR")) <= 0 Then
                    dataload.Rows(clm).Item("SRLOK") = "0"
                End If
                If miktar <= 0 Then
                    dataload.Rows(clm).Item("SRLOK") = "0"
                End If
                dr.Close()
            Next
            dataload.AcceptChanges()

            ' The "<cok>" prefix lets the receiver tell data apart from the "<err>" form.
            datajson = DataTableToJson(dataload)

            sqlconnection1.Close()
            sqlconnection2.Close()

            If datajson <> "" Then
                Return "<cok>" & datajson
            Else
                Return ""
            End If
        Catch
            ' Any failure closes both connections and returns "<err>" with the exception message.
            sqlconnection1.Close()
            sqlconnection2.Close()
            Return "<err>" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Adds picked items to a session. Each "itemref&lt;&gt;unitref&lt;&gt;quantity" record of
    ''' secilenyukletex is looked up in the catalog and inserted into DEPOTRANS as an open line. The
    ''' rows come back like girisyukleme rows, with unit options and SRLOK. An empty secilenyukletex
    ''' returns "" and touches neither database.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function secilenurunyukleme(sesref As String, user As String, secilenyukletex As String) As String
        Dim sqlconnection1 As New SqlConnection
        Dim sqlconnection2 As New SqlConnection
        Dim dr As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd2 As New SqlCommand
        Dim tablolar(4) As String
        Dim sayac As Integer = 0
        Dim irsaliyetablenames As String = ""
        Dim depotransfertablenames As String = ""
        Dim tabloadlari As String = ""
        Dim birimselect As String = ""

        If sqlserveradial = "" Then
            readsetting()
        End If

        sqlconnection1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & _
           ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection1.Open()

        sqlconnection2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & _
           ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection2.Open()

        Dim dataload As New DataTable
        dataload.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("BARCODE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = "1"
        dataload.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("SRLOK", Type.GetType("System.String")).DefaultValue = "0"

        Dim iDateTimeNow As String = ""
        iDateTimeNow = Format(Now.Day, "00") & "." & Format(Now.Month, "00") & "." & Now.Year

        Dim datajson As String = ""

        Dim lst As List(Of String)
        Try
            If secilenyukletex <> "" Then

                ' Records are split on ","; each record needs at least three "<>" fields,
                ' otherwise the indexing throws and the call returns "<err>".
                Dim plybil() As String = secilenyukletex.Split(","c)
                lst = plybil.ToList()
                'olacak malz bilgisi'
                For g As Integer = 0 To lst.Count - 1
                    sqlcmd.Connection = sqlconnection1
                    sqlcmd.Parameters.Clear()
                    ' Builds one row per record. The unit code and reference come from the unit
                    ' line named in the record, BARCODE is the first barcode for that item and
                    ' unit, ID starts at 0 and MIKTAR is the quantity as sent. An item reference
                    ' that matches no _ITEMS row adds no row.
                    sqlcmd.CommandText = "Select ITEM.LOGICALREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, BIRIM=ISNULL((SELECT CODE FROM " & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=@birimref),'')," & _
                                          " BIRIMREF=ISNULL((SELECT LOGICALREF FROM " & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=@birimref),'')," & _
                                          " BARCODE=ISNULL((SELECT TOP 1 BARCODE FROM " & sorgufirmalı & "_UNITBARCODE WHERE ITEMREF=@itemref AND UNITLINEREF=@birimref),'')," & _
                                          " ISNULL(UNITSETREF,'0') AS UNITSETREF, ID=0, MIKTAR=@miktar, ITEM.TRACKTYPE AS TRACKTYPE, SRLOK='0' FROM " & sorgufirmalı & "_ITEMS ITEM WHERE ITEM.LOGICALREF=@itemref"
                    sqlcmd.Parameters.AddWithValue("@birimref", Split(lst(g), "<>")(1))
                    sqlcmd.Parameters.AddWithValue("@itemref", Split(lst(g), "<>")(0))
                    sqlcmd.Parameters.AddWithValue("@miktar", Split(lst(g), "<>")(2))

                    dr = sqlcmd.ExecuteReader
                    ' Load appends, so dataload collects the rows of all records in their input
                    ' order.
                    dataload.Load(dr)
                    dr.Close()

                Next

                Dim kulref As String = ""
                Dim kuladi As String = ""
                Try
                    ' user is read as "ref-name". Without a "-", index 1 throws and both values
                    ' fall back to "0" and "".
                    kulref = Split(user, "-")(0)
                    kuladi = Split(user, "-")(1)

                Catch
                    kulref = "0"
                    kuladi = ""
                End Try

                ' The second pass handles every collected row in a fixed order: insert, unit
                ' options, then SRLOK. The SRLOK query needs the ID returned by the insert.
                For clm As Integer = 0 To dataload.Rows.Count - 1
                    birimselect = ""

                    sqlcmd2.Connection = sqlconnection2
                    sqlcmd2.Parameters.Clear()
                    ' This insert is positional, so the values must follow the DEPOTRANS column
                    ' order. The name is embedded through sqltirnak; everything else is a
                    ' parameter. SCOPE_IDENTITY returns the new ID in the same round trip.
                    sqlcmd2.CommandText = "INSERT INTO DEPOTRANS VALUES(@sesref,@logicalref,@code,'" & sqltirnak(dataload.Rows(clm).Item("NAME")) & "',@birim,@birimref,@unitsetref,@miktar,'0',@userabi,@userref,'0',@tracktype,@barcode); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
                    sqlcmd2.Parameters.AddWithValue("@sesref", If(sesref, ""))
                    sqlcmd2.Parameters.AddWithValue("@logicalref", dataload.Rows(clm).Item("LOGICALREF").ToString())
                    sqlcmd2.Parameters.AddWithValue("@code", dataload.Rows(clm).Item("CODE").ToString())
                    sqlcmd2.Parameters.AddWithValue("@birim", dataload.Rows(clm).Item("BIRIM").ToString())
                    sqlcmd2.Parameters.AddWithValue("@birimref", dataload.Rows(clm).Item("BIRIMREF").ToString())
                    sqlcmd2.Parameters.AddWithValue("@unitsetref", dataload.Rows(clm).Item("UNITSETREF").ToString())
                    sqlcmd2.Parameters.AddWithValue("@miktar", dataload.Rows(clm).Item("MIKTAR").ToString())
                    sqlcmd2.Parameters.AddWithValue("@userabi", Trim(kulref))
                    sqlcmd2.Parameters.AddWithValue("@userref", Trim(kuladi))
                    sqlcmd2.Parameters.AddWithValue("@tracktype", dataload.Rows(clm).Item("TRACKTYPE").ToString())
                    sqlcmd2.Parameters.AddWithValue("@barcode", dataload.Rows(clm).Item("BARCODE").ToString())
                    ' No transaction spans this loop, so rows inserted before a later failure stay
                    ' in DEPOTRANS.
                    dr = sqlcmd2.ExecuteReader
                    While dr.Read
                        ' The new ID replaces the 0 from the lookup; it is the DTRANSREF that
                        ' serilotkaydet and serilotyukleme use for this line's lot rows.
                        dataload.Rows(clm).Item("ID") = dr("SCOPE_ID_COLUMN").ToString()
                    End While
                    dr.Close()

                    sqlcmd.Connection = sqlconnection1
                    sqlcmd.Parameters.Clear()
                    sqlcmd.CommandText = "SELECT * FROM " & sorgufirmalı & "_UNITSETL WHERE UNITSETREF=@unitsetref"
                    sqlcmd.Parameters.AddWithValue("@unitsetref", dataload.Rows(clm).Item("UNITSETREF").ToString())
                    dr = sqlcmd.ExecuteReader

                    While dr.Read
                        ' Builds the same options as girisyukleme, with the bare selected
                        ' attribute on the line's unit.
                        If dr("LOGICALREF") = dataload.Rows(clm).Item("BIRIMREF") Then
                            birimselect &= "<option value ='" & dr("LOGICALREF") & "' selected>" & dr("CODE") & "</option>"
                        Else
                            birimselect &= "<option value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                        End If
                    End While
                    dr.Close()

                    dataload.Rows(clm).Item("BIRIM") = birimselect

                    Dim miktar As Double = 0

                    sqlcmd2.Connection = sqlconnection2
                    sqlcmd2.Parameters.Clear()
                    ' SRLOK is derived from this sum by equality alone: a quantity equal to the
                    ' assigned total gives "1".
                    sqlcmd2.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                    sqlcmd2.Parameters.AddWithValue("@dtransref", dataload.Rows(clm).Item("ID").ToString())
                    dr = sqlcmd2.ExecuteReader
                    While dr.Read
                        miktar = dr("MIKTAR")
                    End While
                    dr.Close()

                    If CDbl(dataload.Rows(clm).Item("MIKTAR")) = miktar Then
                        dataload.Rows(clm).Item("SRLOK") = "1" '' Seri lot var'
                    End If

                Next
                dataload.AcceptChanges()

                datajson = DataTableToJson(dataload)

                sqlconnection1.Close()
                sqlconnection2.Close()

                If datajson <> "" Then
                    Return "<cok>" & datajson
                Else
                    Return ""
                End If
            End If
        Catch
            sqlconnection1.Close()
            sqlconnection2.Close()
            Return "<err>" & Err.Description
        End Try
        ' Reached only when secilenyukletex is empty.
        sqlconnection1.Close() : sqlconnection2.Close() : Return ""
    End Function

    ''' <summary>
    ''' Lists the stock transactions of one item in one warehouse, dated today or earlier: lot rows
    ''' for tracktype "1", serial rows for "2". Each row shows what this line has assigned
    ''' (TMIKTAR), what unposted lines hold (RMIKTAR) and what is still free (KMIKTAR). Returns
    ''' "&lt;cok&gt;" plus JSON, "&lt;serierr&gt;" when the JSON is empty, or "&lt;err&gt;" on
    ''' failure.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function serilotyukleme(depotransref As String, tracktype As String, itemref As String, birimref As String, ambarno As String) As String
        Dim sqlconnection1 As New SqlConnection
        Dim sqlconnection2 As New SqlConnection
        Dim dr As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd2 As New SqlCommand

        If sqlserveradial = "" Then
            readsetting()
        End If

        sqlconnection1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & _
            ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection1.Open()
        If sqlconnection1.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlconnection1
            ' DATEFORMAT dmy is set per connection so that day-first date text concatenated into
            ' later queries on that connection is read correctly.
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If

        sqlconnection2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & _
            ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlconnection2.Open()
        If sqlconnection2.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlconnection2
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If

        Dim iDateTimeNow As String = ""
        Dim datajson As String = ""

        Dim dataload As New DataTable
        dataload.Columns.Add("SLTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("DTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("EXPDATE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("SERILOTNOCODE", Type.GetType("System.String")).DefaultValue = ""
        dataload.Columns.Add("KMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("RMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("TMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("TIP", Type.GetType("System.String")).DefaultValue = "0"
        dataload.Columns.Add("ITEMREF", Type.GetType("System.String")).DefaultValue = "0"

        Try

            Dim Logoambar As Integer = 0
            Dim Logolokasyon As Integer = 0

            ' Only the first comma-separated part of ambarno is used as the warehouse number. An
            ' empty ambarno gives 0, and non-numeric text throws into the Catch.
            If ambarno <> "" Then
                Logoambar = (Split(ambarno, ",")(0))
            End If

            ' sqlcmd served both DATEFORMAT calls, so it is pointed back at the catalog connection
            ' before the item query.
            sqlcmd.Connection = sqlconnection1
            sqlcmd.Parameters.AddWithValue("@itemref", If(itemref, ""))
            ' The two queries differ only in SLTYPE and the TIP value. Both keep rows that are not
            ' cancelled, with STATUS 0, LPRODSTAT 0, IOCODE 1 or 2 and EXIMFCTYPE 0, 4 or 7.
            ' KMIKTAR starts as the row's REMAMOUNT.
            If tracktype = "1" Then
                sqlcmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, " & _
                                         "SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), " & _
                                         "ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='1', TMIKTAR='0', TRANS.SLREF AS SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & _
                                         "" & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) " & _
                                         "WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 1) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) " & _
                                         "AND (TRANS.INVENNO = '" & Logoambar & "') AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) " & _
                                         "AND (TRANS.DATE_ <= '" & DateTime.Now.Date & "') " & _
                                         "AND (TRANS.IOCODE IN (1,2))"
            End If
            If tracktype = "2" Then
                sqlcmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, " & _
                                         "SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), " & _
                                         "ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='2', TMIKTAR='0', TRANS.SLREF AS SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & _
                                         "" & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) " & _
                                         "WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 2) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) " & _
                                         "AND (TRANS.INVENNO = '" & Logoambar & "') AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) " & _
                                         "AND (TRANS.DATE_ <= '" & DateTime.Now.Date & "') " & _
                                         "AND (TRANS.IOCODE IN (1,2))"
            End If
            dr = sqlcmd.ExecuteReader
            dataload.Load(dr)
            dr.Close()

            For sl As Integer = 0 To dataload.Rows.Count - 1
                sqlcmd2.Connection = sqlconnection2
                sqlcmd2.Parameters.Clear()
                ' Reads the amount this line already assigned to this stock transaction; when no
                ' row exists, TMIKTAR keeps its default "0".
                sqlcmd2.CommandText = "SELECT ISNULL(MIKTAR,'0') AS MIKTAR  FROM DEPOSERILOT WHERE DTRANSREF=@dtransref AND SLTRANSREF=@sltransref"
                sqlcmd2.Parameters.AddWithValue("@dtransref", If(depotransref, ""))
                sqlcmd2.Parameters.AddWithValue("@sltransref", dataload.Rows(sl).Item("SLTRANSREF").ToString())
                dr = sqlcmd2.ExecuteReader
                While dr.Read
                    'balikan miktar'
                    'seri lot transref itemımızın txtMiktarprop değerinde yazılacak...'
                    dataload.Rows(sl).Item("TMIKTAR") = rakamvn(dr("MIKTAR"))
                End While
                dr.Close()
                ' DTRANSREF is filled in so each returned row carries the line it was listed for.
                dataload.Rows(sl).Item("DTRANSREF") = depotransref

                sqlcmd2.Connection = sqlconnection2
                sqlcmd2.Parameters.Clear()
                ' Rows with OUTLFISREF or INLFISREF still '0' belong to lines not yet posted;
                ' objectTransferYap sets both to '1' after posting. The sum covers every line,
                ' this one included.
                sqlcmd2.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSERILOT WHERE SLREF=@slref AND (OUTLFISREF='0' OR INLFISREF='0')"
                sqlcmd2.Parameters.AddWithValue("@slref", dataload.Rows(sl).Item("SLREF").ToString())
                dr = sqlcmd2.ExecuteReader
                While dr.Read
                    dataload.Rows(sl).Item("RMIKTAR") = rakamvn(dr("MIKTAR"))
                    'kalan miktar'
                    'seri lot transref itemımızın useramount değerinde yazılacak'
                End While
                dr.Close()
                ' Free amount is remaining stock minus the held amount, so REMAMOUNT 10 with 4
                ' held gives KMIKTAR 6. The held part includes this line's own TMIKTAR.
                dataload.Rows(sl).Item("KMIKTAR") = CDbl(dataload.Rows(sl).Item("KMIKTAR")) - CDbl(dataload.Rows(sl).Item("RMIKTAR"))

            Next

            dataload.AcceptChanges()
            datajson = DataTableToJson(dataload)
            sqlconnection1.Close()
            sqlconnection2.Close()

            If datajson <> "" Then
                Return "<cok>" & datajson
            Else
                Return "<serierr>Seri/Lot Giriş Haraketi Bulunamadı."
            End If
        Catch
            sqlconnection1.Close()
            sqlconnection2.Close()
            Return "<err>" & Err.Description
        End Try
    End Function

End Class
