Imports System.Web.Services
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
''' <summary>
''' Lists the DEPOSAYIMFIS slips with ONAY='0' for the browser and, when chosen slips are approved,
''' compares each slip line with the warehouse's on-hand total. The differences become material
''' slips in the catalog named by sqllogoveritabanial. Page_Load only fills a header label; the
''' shared methods marked WebMethod serve script calls and return plain strings prefixed with
''' "&lt;cok&gt;", "&lt;err&gt;", "&lt;serierr&gt;" or "ok". onaylama works out the shortage and
''' surplus tables. Depending on Objectkullan(), it passes them either to TransferYap, which runs
''' SQL templates from the resources, or to objectTransferYap, which builds XML and posts it through
''' ObjectDepoTransferYap. Every method loads the shared connection settings through readsetting
''' when the server name is still empty, then opens and closes its own connections to the two
''' catalogs.
''' </summary>
Public Class sayimfis
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set anew on every page load to the first eight characters of a fresh GUID, so each rendering
    ''' of the page gets its own short reference.
    ''' </summary>
    Public GuidRef As String = ""
    ''' <summary>
    ''' Shared, so a single value is held for the whole application domain rather than per request;
    ''' each page load overwrites it with the result of GetVersion().
    ''' </summary>
    Public Shared vers As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        vers = GetVersion()
        Dim sqlcon As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand

        ' The connection settings are shared values; readsetting runs only while the server name
        ' is still empty, so the first request loads them and later requests reuse them.
        If sqlserveradial = "" Then
            readsetting()
        End If
        ' Mid is 1-based, so Mid(s, 1, 8) keeps characters one to eight, which is the first
        ' hyphen-free block of the GUID's standard text form.
        GuidRef = Mid(Guid.NewGuid().ToString(), 1, 8)

        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        cmd.Connection = sqlcon
        ' Each period date comes from its own correlated subquery on L_CAPIPERIOD, matched by firm
        ' and period number and formatted dd.MM.yyyy. If no period matches, the date column is
        ' NULL and shows as an empty string in the label.
        cmd.CommandText = "Select FIRM.NR,FIRM.NAME,BEGDATE=(Select FORMAT(BEGDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donemsec),ENDDATE=(Select FORMAT(ENDDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donemsec) FROM L_CAPIFIRM  FIRM Where NR=@firmasec"
        cmd.Parameters.AddWithValue("@donemsec", CStr(donemsec))
        cmd.Parameters.AddWithValue("@firmasec", CStr(firmasec))
        sqlrd = cmd.ExecuteReader
        ' The firm number is the key, so at most one row is expected; if several came back the
        ' last one would win, and if none came back datatex would keep its markup text.
        While sqlrd.Read
            datatex.Text = firmasec & "- " & sqlrd.Item("NAME").ToString & "   " & donemsec & "- (" & sqlrd.Item("BEGDATE").ToString & "-" & sqlrd.Item("ENDDATE").ToString & ")   (" & sqllogoveritabanial & ")   (" & sqlrstveritabanial & ") - "
        End While
        sqlrd.Close()
        sqlcon.Close()


    End Sub

    ''' <summary>
    ''' Builds a sequence of JSON objects joined by commas, with no enclosing array brackets, from
    ''' whatever rows the reader still has. Every value is written as a quoted string through
    ''' ToString, so numbers, dates and NULLs all become strings. Any exception, including one from
    ''' reading the reader, yields an empty string rather than partial output.
    ''' </summary>
    Private Shared Function ConvertDataReaderToJSON(ByVal rdr As SqlDataReader) As String
        Try

            ' FieldCount - 1 is the upper bound, because VB array sizes are given as the last
            ' index. A reader with three columns gives columnCount 2 and arrays of length 3.
            Dim columnCount As Integer = rdr.FieldCount() - 1
            Dim columnNames As String() = New String(columnCount) {}
            For i As Integer = 0 To columnCount
                columnNames(i) = rdr.GetName(i)
            Next
            Dim startBracket As String = "{"
            Dim json As StringBuilder = New StringBuilder()
            While rdr.Read()
                Dim seperator As String = String.Empty
                Dim columnValues As Object() = New Object(columnCount) {}
                rdr.GetValues(columnValues)
                json.Append(startBracket)
                For i As Integer = 0 To columnCount
                    ' The separator is empty for the first column of a row and a comma for the
                    ' rest. Before quoting, any occurrence of the tirnak resource string in a
                    ' value is replaced with a single quote. Column names are not escaped.
                    json.AppendFormat("{0}""{1}"":""{2}""", seperator, columnNames(i).ToString(), Replace(columnValues(i).ToString, My.Resources.tirnak, "'"))

                    seperator = ","
                Next
                json.Append("}")
                ' After the first row, each further object is written with a leading comma, so two
                ' rows give {...},{...}.
                startBracket = ",{"
            End While
            Return json.ToString()

        Catch
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Serializes every row as a dictionary of column name to cell value, then strips the
    ''' surrounding array brackets so the caller gets comma-joined objects. For an empty table the
    ''' serializer gives "[]"; Mid drops the "[" and TrimEnd drops the "]", so the result is an
    ''' empty string, which girisyukleme treats as "nothing pending".
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal dt As DataTable) As String
        Dim rowFields As Dictionary(Of String, Object)

        Dim js = New JavaScriptSerializer()
        ' The serializer's default length limit is small, and a table carrying the HTML detail
        ' markup for many slips can exceed it; raising the limit to just under Int32.MaxValue
        ' avoids an exception on large lists.
        js.MaxJsonLength = Int32.MaxValue - 3

        ' row fields
        Dim rows = New List(Of Dictionary(Of String, Object))()

        For Each row As DataRow In dt.Rows
            rowFields = New Dictionary(Of String, Object)()

            For Each col As DataColumn In dt.Columns
                rowFields.Add(col.ColumnName, row(col))
            Next
            rows.Add(rowFields)
        Next
        ' Mid(..., 2) removes the leading "[" because Mid is 1-based. TrimEnd removes trailing "]"
        ' characters, and the serialized text ends with "}" followed by a single "]", so only the
        ' array bracket goes.
        Return Mid(js.Serialize(rows), 2).TrimEnd("]"c)

    End Function
    ''' <summary>
    ''' Counts the DEPOTRANSFIS rows whose ONAY is 1, 2 or 3 by reading every row and adding one for
    ''' each. The Integer count is converted to the declared String return type on return. The
    ''' sesref argument is not used.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function onaybekleyenyukleme(ByVal sesref As String) As String
        Dim sqlcon As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        Dim onaybekleyenfisadet = 0
        cmd.Connection = sqlcon
        cmd.CommandText = "Select * FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3)"
        sqlrd = cmd.ExecuteReader
        While sqlrd.Read
            onaybekleyenfisadet = onaybekleyenfisadet + 1
        End While
        sqlrd.Close()
        sqlcon.Close()
        Return onaybekleyenfisadet
    End Function
    ''' <summary>
    ''' Returns the slips awaiting approval (ONAY='0', oldest first) as "&lt;cok&gt;" followed by
    ''' comma-joined JSON objects, or "" when there are none, or "&lt;err&gt;" plus the error text.
    ''' Each object carries an HTML table of the slip's lines in DETAY. Only the sqlcon2 connection
    ''' is opened; sqlcon is only closed.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function girisyukleme(ByVal userid As String) As String
        Dim sqlcon As New SqlClient.SqlConnection, sqlcon2 As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand, cmd2 As New SqlClient.SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon2.Open()
        ' "Set DateFormat dmy" is a session setting, so it applies only to later commands on this
        ' same connection; every method here repeats it after opening its own connection.
        If sqlcon2.State = ConnectionState.Open Then
            cmd2.Connection = sqlcon2
            cmd2.CommandText = "Set DateFormat dmy" : cmd2.ExecuteNonQuery()
        End If
        Dim filtreliste(4) As String
        Dim ekleme As Integer = 0
        Dim yeni As String = "", yenilist As String = ""
        Dim logofisno As String = "", logofisyk As String = ""
        Dim detaylistele As String = ""
        Dim dttransfer As New DataTable()
        ' All columns are strings with an empty default, so every value read below is stored as
        ' its ToString form and serializes as a JSON string.
        dttransfer.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("TARIH", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("SAAT", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("FISNO", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("ISYERI", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("AMBAR", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("KULREF", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("KUL", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("ACK", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("ONAY", Type.GetType("System.String")).DefaultValue = ""
        dttransfer.Columns.Add("DETAY", Type.GetType("System.String")).DefaultValue = ""
        Dim fis As DataRow
        Try

            cmd2.Connection = sqlcon2
            ' DETAY is selected as an empty string only so the column exists in the result; the
            ' loop below replaces it with the HTML built from the slip's lines.
            cmd2.CommandText = "Select ID, FISNO, ISYERI, AMBAR, KULREF, KUL, DETAY='', FORMAT(TARIH,'dd.MM.yyyy') AS TARIH, FORMAT(TARIH,'HH:mm:ss') AS SAAT,ACK,ONAY FROM DEPOSAYIMFIS WHERE ONAY='0' ORDER BY TARIH ASC"
            sqlrd = cmd2.ExecuteReader
            While sqlrd.Read
                fis = dttransfer.NewRow()
                fis.Item("ID") = sqlrd.Item("ID").ToString
                fis.Item("TARIH") = sqlrd.Item("TARIH").ToString
                fis.Item("SAAT") = sqlrd.Item("SAAT").ToString
                fis.Item("FISNO") = sqlrd.Item("FISNO").ToString
                fis.Item("ISYERI") = sqlrd.Item("ISYERI").ToString
                fis.Item("AMBAR") = sqlrd.Item("AMBAR").ToString
                fis.Item("KULREF") = sqlrd.Item("KULREF").ToString
                fis.Item("KUL") = sqlrd.Item("KUL").ToString
                fis.Item("ACK") = sqlrd.Item("ACK").ToString
                fis.Item("ONAY") = sqlrd.Item("ONAY").ToString
                fis.Item("DETAY") = sqlrd.Item("DETAY").ToString
                dttransfer.Rows.Add(fis)
            End While
            ' The slips are buffered in dttransfer and this reader is closed first because
            ' SqlClient allows only one open reader per connection by default. The detail queries
            ' below reuse the same connection.
            sqlrd.Close()


            ' One detail query per slip. The parameters must be cleared each time because cmd2 is
            ' reused, and adding @fisref a second time would duplicate the parameter.
            For i As Integer = 0 To dttransfer.Rows.Count - 1

                detaylistele = "<table class=""table table-striped table-bordered display table-hover dataTableSylechild""><thead><tr style=""background-color: #CCCCCC;""><th style=""width:300px"">Kodu</th><th style=""width:300px"">Cinsi</th><th style=""width:100px"">Birim</th><th style=""width:100px"">Miktar</th><th style=""width:100px"">Ambar Miktarı</th></tr></thead><tbody> "
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                cmd2.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'1') AS MIKTAR, ISNULL(REPLACE(ITEM.DMIKTAR,',','.'),'1') AS DMIKTAR FROM DEPOSAYIMTRANS ITEM WHERE FISREF=@fisref"
                cmd2.Parameters.AddWithValue("@fisref", dttransfer.Rows(i)("ID"))
                sqlrd = cmd2.ExecuteReader
                While sqlrd.Read
                    ' CODE, NAME and BIRIM are HTML-encoded because they are free text placed
                    ' inside the markup. MIKTAR and DMIKTAR come from SQL with commas already
                    ' replaced by dots, or '1' when NULL, and are inserted as they are. DMIKTAR
                    ' appears under the "Ambar Miktarı" header.
                    detaylistele += "<tr style=""background-color: #FFFFFF;""><td>" & HttpUtility.HtmlEncode(sqlrd.Item("CODE")) & "</td><td>" & HttpUtility.HtmlEncode(sqlrd.Item("NAME")) & "</td><td>" & HttpUtility.HtmlEncode(sqlrd.Item("BIRIM")) & "</td><td >" & sqlrd.Item("MIKTAR") & "</td><td >" & sqlrd.Item("DMIKTAR") & "</td></tr>"
                End While
                sqlrd.Close()
                detaylistele += "</tbody></table>"
                dttransfer.Rows(i).Item("DETAY") = detaylistele

            Next
        Catch

            ' On any error both connections are closed and the text "<err>" plus Err.Description
            ' is returned, so the client can branch on the prefix. Detail tables built before the
            ' error are discarded.
            sqlcon.Close() : sqlcon2.Close() : Return "<err>" + Err.Description
        End Try
        dttransfer.AcceptChanges()
        ' An empty table becomes "" here, which makes the method return an empty string instead of
        ' "<cok>".
        yenilist = DataTableToJson(dttransfer)


        sqlcon.Close() : sqlcon2.Close()


        If yenilist <> "" Then
            Return "<cok>" & yenilist
        Else

            Return ""
        End If

    End Function
    ''' <summary>
    ''' Approves the slips whose IDs arrive in secilenyukletex as a comma-separated list. For each
    ''' slip it works out, line by line, how far the line's MIKTAR is from the warehouse on-hand
    ''' total, and posts the shortages and surpluses. If every posting so far returned "ok", it
    ''' marks the slip ONAY='1'. Error texts from all slips are joined with new lines after
    ''' "&lt;err&gt;"; otherwise "ok" is returned.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function onaylama(ByVal sesref As String, ByVal secilenyukletex As String) As String
        Dim sqlcon As New SqlClient.SqlConnection, sqlcon2 As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand, cmd2 As New SqlClient.SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            cmd.Connection = sqlcon
            cmd.CommandText = "Set DateFormat dmy" : cmd.ExecuteNonQuery()
        End If

        sqlcon2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon2.Open()
        If sqlcon2.State = ConnectionState.Open Then
            cmd2.Connection = sqlcon2
            cmd2.CommandText = "Set DateFormat dmy" : cmd2.ExecuteNonQuery()
        End If
        Dim hata As String = "", hatalar As String = ""
        ' Dtarih is taken once, so every on-hand query in this call uses the same cutoff time.
        ' hatavar is set to 1 on the first failed posting and is never reset, so after that no
        ' later slip in the list is marked approved.
        Dim hatavar = 0, Dtarih As Date = Now()
        Dim listele As List(Of String)
        ' Holds the lines of the slip being processed, loaded straight from a reader. AMBAR is
        ' kept as text because it may hold several comma-separated values, of which only the first
        ' is used.
        Dim sayimsatirlari As New DataTable() : sayimsatirlari.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0" : sayimsatirlari.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = "" : sayimsatirlari.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = "" : sayimsatirlari.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = "" : sayimsatirlari.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = "" : sayimsatirlari.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0" : sayimsatirlari.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = "0" : sayimsatirlari.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = "0" : sayimsatirlari.Columns.Add("DMIKTAR", Type.GetType("System.String")).DefaultValue = "0" : sayimsatirlari.Columns.Add("AMBAR", Type.GetType("System.String")).DefaultValue = "0"
        Dim ambar As Integer = 0 : Dim dmiktar As Double = 0, miktar As Double = 0, toplamambar As Double = 0, farklambar As Double = 0, transferedilenlerl As Double = 0
        ' Both tables hold the line ID in ITEMREF and a positive difference in MIKTAR. eksikler is
        ' posted with type 1 and fazlalar with type 2, and both are cleared for each slip.
        Dim eksikler As New DataTable() : eksikler.Columns.Add("ITEMREF", Type.GetType("System.Double")).DefaultValue = "0" : eksikler.Columns.Add("MIKTAR", Type.GetType("System.Double")).DefaultValue = "0"
        Dim fazlalar As New DataTable() : fazlalar.Columns.Add("ITEMREF", Type.GetType("System.Double")).DefaultValue = "0" : fazlalar.Columns.Add("MIKTAR", Type.GetType("System.Double")).DefaultValue = "0"

        Dim satir As DataRow
        ' An empty selection skips all work and returns "ok" without touching any slip.
        If secilenyukletex <> "" Then

            Dim dizi As String
            dizi = secilenyukletex
            Dim list() As String
            list = dizi.Split(",")
            listele = list.ToList
            For i As Integer = 0 To listele.Count - 1

                ' The working tables are shared across slips, so they are cleared at the top of
                ' each iteration; otherwise one slip's lines would be posted again with the next
                ' slip.
                sayimsatirlari.Rows.Clear()
                ambar = 0
                eksikler.Rows.Clear()
                fazlalar.Rows.Clear()
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                cmd2.CommandText = "Select ITEM.ITEMREF As LOGICALREF, ITEM.CODE As CODE, ITEM.NAME As NAME, ITEM.BIRIM As BIRIM, ITEM.BIRIMREF As BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'1') AS MIKTAR, ISNULL(REPLACE(ITEM.DMIKTAR,',','.'),'1') AS DMIKTAR, ITEM.AMBAR AS AMBAR FROM DEPOSAYIMTRANS ITEM WHERE ITEM.FISREF=@fisref"
                cmd2.Parameters.AddWithValue("@fisref", listele(i).ToString)
                sqlrd = cmd2.ExecuteReader
                ' DataTable.Load reads the reader to its end; the reader is then closed so the
                ' same connection can run the on-hand queries.
                sayimsatirlari.Load(sqlrd) : sqlrd.Close()
                For say As Integer = 0 To sayimsatirlari.Rows.Count - 1
                    ambar = 0 : dmiktar = 0 : miktar = 0 : toplamambar = 0 : farklambar = 0 : transferedilenlerl = 0
                    ' Only the part before the first comma is used as the warehouse number; for
                    ' "3,Main" ambar becomes 3. An empty AMBAR leaves it at 0.
                    If sayimsatirlari.Rows(say)("AMBAR") <> "" Then ambar = Split(sayimsatirlari.Rows(say)("AMBAR"), ",")(0)

                    cmd.Connection = sqlcon
                    cmd.Parameters.Clear()
                    ' Sums ONHAND for this warehouse and stock reference over dates after a fixed
                    ' lower bound and up to Dtarih. The date literal is read as day.month.year
                    ' because of the dmy setting on this connection. The table prefix comes from
                    ' sorgufirmalıdonemlıwiev and is concatenated rather than passed as a
                    ' parameter.
                    cmd.CommandText = "SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = @invenno) AND (STOCKREF = @stockref) AND (DATE_ > '19.05.1919') AND (DATE_ <= @tarih)"
                    cmd.Parameters.AddWithValue("@invenno", ambar)
                    cmd.Parameters.AddWithValue("@stockref", sayimsatirlari.Rows(say)("LOGICALREF"))
                    cmd.Parameters.AddWithValue("@tarih", Dtarih)
                    sqlrd = cmd.ExecuteReader
                    While sqlrd.Read
                        ' SUM returns a single row, with NULL when nothing matches; NULL becomes
                        ' 0, so a stock with no movements has an on-hand total of 0.
                        toplamambar = If(IsDBNull(sqlrd.Item("TOPLAM")), 0, sqlrd.Item("TOPLAM"))
                    End While
                    sqlrd.Close()
                    ' Both values were stored as strings with dot decimals; assigning them to
                    ' Double converts them through VB's implicit string-to-number conversion.
                    miktar = sayimsatirlari.Rows(say)("MIKTAR")
                    dmiktar = sayimsatirlari.Rows(say)("DMIKTAR")
                    ' The target quantity transferedilenlerl is built from three cases. If dmiktar
                    ' > on-hand, the difference is subtracted from a positive miktar: dmiktar 10,
                    ' on-hand 8, miktar 12 gives 12-2=10. If dmiktar < on-hand, the difference is
                    ' added: dmiktar 5, on-hand 8, miktar 4 gives 4+3=7. If they are equal, the
                    ' target is miktar itself. When miktar is 0, the first two cases use the
                    ' difference alone.
                    If dmiktar > toplamambar Then
                        farklambar = dmiktar - toplamambar
                        If farklambar <= 0 Then transferedilenlerl = miktar + farklambar
                        If farklambar > 0 Then
                            If miktar > 0 Then transferedilenlerl = miktar - farklambar
                            If miktar = 0 Then transferedilenlerl = farklambar
                        End If

                    ElseIf dmiktar < toplamambar Then
                        farklambar = toplamambar - dmiktar
                        If farklambar <= 0 Then transferedilenlerl = miktar + farklambar
                        If farklambar > 0 Then
                            If miktar > 0 Then transferedilenlerl = miktar + farklambar
                            If miktar = 0 Then transferedilenlerl = farklambar
                        End If
                    ElseIf dmiktar = toplamambar Then
                        ' With the difference forced to 0, only the first branch runs. Replace
                        ' turns the number into text without a minus sign and adds it back, so the
                        ' target equals miktar: dmiktar = on-hand = 8 with miktar 6 gives 6.
                        farklambar = 0

                        If farklambar <= 0 Then transferedilenlerl = miktar + Replace(farklambar, "-", "")
                        If farklambar > 0 Then
                            If miktar > 0 Then transferedilenlerl = miktar - farklambar
                            If miktar = 0 Then transferedilenlerl = farklambar
                        End If

                    End If


                    ' A target below on-hand becomes a shortage row: target 7 against on-hand 8
                    ' gives |7-8| = 1. A target equal to on-hand adds no row to either table.
                    If transferedilenlerl < toplamambar Then
                        satir = eksikler.NewRow()
                        satir.Item("ITEMREF") = sayimsatirlari.Rows(say)("ID")
                        ' Replace removes the minus sign from the textual form of a number, giving
                        ' its absolute value: |target| - on-hand, then made positive. For 7 and 8
                        ' that is "-1", stored as 1.
                        satir.Item("MIKTAR") = Replace(Replace(transferedilenlerl, "-", "") - toplamambar, "-", "")
                        eksikler.Rows.Add(satir)
                    End If

                    ' A target above on-hand becomes a surplus row: target 10 against on-hand 8
                    ' stores |8-10| = 2.
                    If transferedilenlerl > toplamambar Then
                        satir = fazlalar.NewRow()
                        satir.Item("ITEMREF") = sayimsatirlari.Rows(say)("ID")
                        satir.Item("MIKTAR") = Replace(toplamambar - Replace(transferedilenlerl, "-", ""), "-", "")
                        fazlalar.Rows.Add(satir)
                    End If

                Next


                ' Objectkullan() is evaluated again for each test, so it may run up to three times
                ' per slip. -1 selects the SQL template path and 1 selects the XML object path.
                ' Any result other than "ok", including an empty string, is collected as an error.
                If Objectkullan() = -1 Then
                    hata = TransferYap(sesref, 1, eksikler, listele(i).ToString)
                    If hata <> "ok" Then hatavar = 1 : hatalar = hatalar + vbNewLine + hata
                    hata = TransferYap(sesref, 2, fazlalar, listele(i).ToString)
                    If hata <> "ok" Then hatavar = 1 : hatalar = hatalar + vbNewLine + hata

                ElseIf Objectkullan() = 1 Then
                    hata = objectTransferYap(sesref, 1, eksikler, listele(i).ToString)
                    If hata <> "ok" Then hatavar = 1 : hatalar = hatalar + vbNewLine + hata

                    hata = objectTransferYap(sesref, 2, fazlalar, listele(i).ToString)
                    If hata <> "ok" Then hatavar = 1 : hatalar = hatalar + vbNewLine + hata

                ElseIf Objectkullan() = 0 Then
                    ' When Objectkullan() returns 0, the call stops at once with an error. Slips
                    ' earlier in the list that were already marked approved stay approved.
                    sqlcon.Close()
                    sqlcon2.Close()
                    onaylama = "<err>Object Bağlantısı Bulunamadı."
                    Exit Function
                End If

                ' The slip is marked approved only if no posting in this call has failed so far.
                If hatavar = 0 Then
                    cmd2.Connection = sqlcon2
                    cmd2.Parameters.Clear()
                    cmd2.CommandText = "UPDATE DEPOSAYIMFIS SET ONAY='1' WHERE ID=@id"
                    cmd2.Parameters.AddWithValue("@id", listele(i).ToString)
                    cmd2.ExecuteNonQuery()
                    cmd2.Connection = sqlcon2
                    cmd2.Parameters.Clear()
                    ' Lines of this session still open (DRM='0' for the given sesref) are closed
                    ' and reassigned to the approved slip's ID. A null sesref is sent as an empty
                    ' string so the parameter always has a value.
                    cmd2.CommandText = "UPDATE DEPOSAYIMTRANS SET DRM='1',FISREF=@fisref WHERE DRM='0' AND SESREF=@sesref"
                    cmd2.Parameters.AddWithValue("@fisref", listele(i).ToString)
                    cmd2.Parameters.AddWithValue("@sesref", If(sesref, ""))
                    cmd2.ExecuteNonQuery()
                End If
            Next

        End If

        sqlcon.Close() : sqlcon2.Close()
        ' hatalar starts with a new line before the first message, so the error text after "<err>"
        ' begins with a line break.
        If hatavar = 1 Then Return "<err>" & hatalar Else Return "ok"


    End Function
    ''' <summary>
    ''' Posts one table of differences as a stock slip through SQL templates. It inserts a header
    ''' from the SAYIMFIS resource, one line per item from SAYIMLINE, and one SLTRANS row per linked
    ''' serial/lot record. Each template returns the new row ID in SCOPE_ID_COLUMN, which links the
    ''' next level. It returns "ok", "" when none of the IDs match a line, or "&lt;err&gt;" with the
    ''' failing step.
    ''' </summary>
    Public Shared Function TransferYap(ByVal sesref As String, ByVal sayimfistipi As Integer, ByVal sayimitemlist As DataTable, ByVal kayitfisref As String) As String
        ' An empty difference table means nothing to post; returning before any connection is
        ' opened avoids creating an empty slip.
        If sayimitemlist.Rows.Count = 0 Then Return "ok"
        Dim sqlcon As New SqlClient.SqlConnection, sqlcon2 As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand, cmd2 As New SqlClient.SqlCommand
        Dim tarih As Date = Now()
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            cmd.Connection = sqlcon
            cmd.CommandText = "Set DateFormat dmy" : cmd.ExecuteNonQuery()
        End If

        sqlcon2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon2.Open()
        If sqlcon2.State = ConnectionState.Open Then
            cmd2.Connection = sqlcon2
            cmd2.CommandText = "Set DateFormat dmy" : cmd2.ExecuteNonQuery()
        End If
        Dim rowitems As New DataTable() : rowitems.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("DMIKTAR", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

        ' Each difference row is looked up by line ID. Its MIKTAR is replaced in the result by the
        ' difference passed in as @miktar, so rowitems holds the amount to post rather than the
        ' counted amount.
        For i As Integer = 0 To sayimitemlist.Rows.Count - 1
            cmd2.Connection = sqlcon2
            cmd2.Parameters.Clear()
            ' MIKTAR=@miktar returns the parameter as a column. The parameter is sent as CStr of
            ' the Double difference, so its text follows the current culture's number format.
            cmd2.CommandText = "Select ITEM.ITEMREF As LOGICALREF, ITEM.CODE As CODE, ITEM.NAME As NAME, ITEM.BIRIM As BIRIM, ITEM.BIRIMREF As BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, MIKTAR=@miktar, ISNULL(REPLACE(ITEM.DMIKTAR,',','.'),'1') AS DMIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOSAYIMTRANS ITEM WHERE ITEM.ID=@id"
            cmd2.Parameters.AddWithValue("@miktar", CStr(sayimitemlist.Rows(i)("MIKTAR")))
            cmd2.Parameters.AddWithValue("@id", sayimitemlist.Rows(i)("ITEMREF"))
            sqlrd = cmd2.ExecuteReader
            rowitems.Load(sqlrd) : sqlrd.Close()
        Next


        Dim Fisno As String = "", Isyeri As String = "", Ambar As String = "", Aciklama As String = "", Kulref As String = "", Fistarih As Date, logolineid As String = "", Onay As String = ""

        Try
            cmd2.Connection = sqlcon2
            cmd2.Parameters.Clear()
            cmd2.CommandText = "Select * FROM DEPOSAYIMFIS WHERE ID=@id"
            cmd2.Parameters.AddWithValue("@id", If(kayitfisref, ""))
            sqlrd = cmd2.ExecuteReader
            While sqlrd.Read
                Fisno = sqlrd.Item("FISNO").ToString
                Isyeri = sqlrd.Item("ISYERI").ToString
                Ambar = sqlrd.Item("AMBAR").ToString
                Kulref = sqlrd.Item("KULREF").ToString
                Aciklama = sqlrd.Item("ACK").ToString
                Fistarih = sqlrd.Item("TARIH").ToString
                Onay = sqlrd.Item("ONAY").ToString
            End While
            sqlrd.Close()
        Catch
            sqlcon.Close() : sqlcon2.Close() : Return "<err>ReadFiş:" + Err.Description
        End Try
        ' When none of the IDs matched a line, the method returns an empty string. onaylama treats
        ' anything other than "ok" as a failure.
        If rowitems.Rows.Count = 0 Then sqlcon.Close() : sqlcon2.Close() : Return ""
        Dim fissorgu As String = "", logoid As String = ""
        Dim trcode As String = "0", iocode As String = "0", iocode2 As String = "0"

        ' The slip type passed in picks the transaction code and the two IO codes: type 1 uses
        ' 51/3/4 and type 2 uses 50/1/1. Any other type leaves all three at "0".
        If sayimfistipi = 1 Then trcode = "51" : iocode = "3" : iocode2 = "4"
        If sayimfistipi = 2 Then trcode = "50" : iocode = "1" : iocode2 = "1"

        ' The header SQL comes from a resource with angle-bracket placeholders. Values from the
        ' slip record go in as parameters; text values are escaped with sqltirnak; fixed codes and
        ' names are placed directly into the text.
        fissorgu = My.Resources.SAYIMFIS.ToString
        fissorgu = Replace(fissorgu, "<VERITABANI>", sqllogoveritabanial)
        fissorgu = Replace(fissorgu, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
        ' The placeholder is replaced together with its surrounding quotes, so the SQL ends up
        ' with a bare @fisno parameter instead of a quoted literal.
        fissorgu = Replace(fissorgu, "'<FISNO>'", "@fisno")
        ' The date is written as dd-MM-yyyy. Both the day and the month are zero-padded with
        ' Format "00", so 5 March gives "05-03-" followed by the year.
        fissorgu = Replace(fissorgu, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
        ' The time is packed into one integer by saathesaplama rather than written as text.
        fissorgu = Replace(fissorgu, "<SAAT>", saathesaplama(Now))
        fissorgu = Replace(fissorgu, "<BELGENO>", sqltirnak(Mid(sesref, 1, 30)))
        fissorgu = Replace(fissorgu, "<OZELKOD>", "")
        fissorgu = Replace(fissorgu, "<DOKIZNO>", "RST")
        fissorgu = Replace(fissorgu, "<AMBARNO>", "@ambarno")
        fissorgu = Replace(fissorgu, "<ISYERI>", "@isyeri")
        fissorgu = Replace(fissorgu, "<FABRIKANO>", "0")
        fissorgu = Replace(fissorgu, "<KULLANICI>", "1")
        fissorgu = Replace(fissorgu, "<ACIKLAMA1>", sqltirnak(Mid(Aciklama, 1, 50)))
        fissorgu = Replace(fissorgu, "<ACIKLAMA2>", "")
        fissorgu = Replace(fissorgu, "<ACIKLAMA3>", "")
        fissorgu = Replace(fissorgu, "<ACIKLAMA4>", "")
        fissorgu = Replace(fissorgu, "<SATELREF>", "@satelref")
        fissorgu = Replace(fissorgu, "<GENEXCTYP>", "2")
        fissorgu = Replace(fissorgu, "<LINEEXCTYP>", "0")
        fissorgu = Replace(fissorgu, "<TRCODE>", trcode)
        fissorgu = Replace(fissorgu, "<IOCODE>", iocode)
        cmd.Connection = sqlcon
        cmd.Parameters.Clear()
        cmd.CommandText = fissorgu
        ' For AMBAR and ISYERI, only the value before the first comma is sent. KULREF is passed as
        ' @satelref.
        cmd.Parameters.AddWithValue("@fisno", Fisno) : cmd.Parameters.AddWithValue("@ambarno", Split(Ambar, ",")(0)) : cmd.Parameters.AddWithValue("@isyeri", Split(Isyeri, ",")(0)) : cmd.Parameters.AddWithValue("@satelref", Kulref)
        Try
            sqlrd = cmd.ExecuteReader
            While sqlrd.Read
                ' The template is expected to return the new header's ID in SCOPE_ID_COLUMN. If
                ' several rows come back, the last one wins.
                logoid = sqlrd.Item("SCOPE_ID_COLUMN")
            End While
            sqlrd.Close()
        Catch
            sqlrd.Close() : sqlcon.Close() : sqlcon2.Close() : Return "<err>Fiş:" + Err.Description
        End Try
        ' If no row came back, logoid is still empty and nothing more is posted. No header is
        ' reported as created.
        If logoid = "" Then
            sqlcon.Close() : sqlcon2.Close() : Return "<err>Fiş:Fiş İşlenmedi"
        End If

        Dim seritransid As String = ""
        Dim id As Integer = 0, satirsorgu As String = ""
        Dim idsl As Integer = 0, slsorgu As String = ""
        Dim logobirimfactor1 As Double = 1, logobirimfactor2 As Double = 1, fmiktar As Double = 0, fmiktar1 As Double = 1, fmiktar2 As Double = 0, itmemiktar As Double = 0, itmemiktar1 As Double = 0, itmemiktar2 As Double = 0, UINFO1 As Double = 0, UINFO2 As Double = 0
        Dim STNUM As String = "", SLTYPE As String = "", SERILOT As String = ""
        Dim SLREF As String = "", EXPDATE As Date = "21-12-" & Now.Year
        Dim listslroot As New List(Of String)
        For i As Integer = 0 To rowitems.Rows.Count - 1

            ' The conversion factors reset to 1 for each line, so a unit with no row in the lookup
            ' below is treated as 1:1 rather than reusing the previous line's factors.
            logobirimfactor1 = 1 : logobirimfactor2 = 1 : fmiktar2 = 0

            cmd.Connection = sqlcon
            cmd.Parameters.Clear()
            ' Conversion factors come from the item-specific unit row when one exists, and
            ' otherwise from the unit set line itself, through ISNULL over the LEFT OUTER JOIN.
            cmd.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF=@itemref) WHERE UNIT.LOGICALREF=@birimref"
            cmd.Parameters.AddWithValue("@itemref", rowitems.Rows(i)("LOGICALREF"))
            cmd.Parameters.AddWithValue("@birimref", rowitems.Rows(i)("BIRIMREF"))
            sqlrd = cmd.ExecuteReader
            While sqlrd.Read
                logobirimfactor1 = sqlrd.Item("ITMUCONVFACT1")
                logobirimfactor2 = sqlrd.Item("ITMUCONVFACT2")
            End While
            sqlrd.Close()
            ' TRACKTYPE chooses the amounts. "1" keeps MIKTAR and sets the second factor to
            ' MIKTAR/f1*f2, so MIKTAR 12 with f1 12 and f2 1 gives 1. "2" scales the quantity to
            ' MIKTAR*f1/f2, so MIKTAR 3 with f1 12 and f2 1 gives 36, with factors 12 and 1.
            ' Otherwise MIKTAR and the unit's own factors are used.
            If rowitems.Rows(i)("TRACKTYPE") = "1" Then
                fmiktar = rowitems.Rows(i)("MIKTAR") : fmiktar1 = rowitems.Rows(i)("MIKTAR") : fmiktar2 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2
            ElseIf rowitems.Rows(i)("TRACKTYPE") = "2" Then
                fmiktar = CDbl(rowitems.Rows(i)("MIKTAR") * logobirimfactor1) / logobirimfactor2 : fmiktar1 = logobirimfactor1 : fmiktar2 = logobirimfactor2
            Else
                fmiktar = rowitems.Rows(i)("MIKTAR") : fmiktar1 = logobirimfactor1 : fmiktar2 = logobirimfactor2
            End If

            ' Line numbers are 1-based and increase only for lines that reach this point, so they
            ' follow the order of rowitems.
            id = id + 1

            satirsorgu = My.Resources.SAYIMLINE.ToString
            satirsorgu = Replace(satirsorgu, "<VERITABANI>", sqllogoveritabanial)
            satirsorgu = Replace(satirsorgu, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
            satirsorgu = Replace(satirsorgu, "<STOKREF>", rowitems.Rows(i)("LOGICALREF"))
            satirsorgu = Replace(satirsorgu, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
            satirsorgu = Replace(satirsorgu, "<SAAT>", saathesaplama(Now))
            satirsorgu = Replace(satirsorgu, "<TRCODE>", trcode)
            satirsorgu = Replace(satirsorgu, "<IOCODE>", iocode2)
            satirsorgu = Replace(satirsorgu, "<AMBAR>", "@ambar")
            satirsorgu = Replace(satirsorgu, "<FABRIKANO>", "0")
            ' The header ID from the first insert goes into each line so the lines attach to that
            ' header.
            satirsorgu = Replace(satirsorgu, "<STOKFISREF>", logoid)
            satirsorgu = Replace(satirsorgu, "<MIKTAR>", rakamvn(fmiktar))
            satirsorgu = Replace(satirsorgu, "<BIRIMREF>", "@birimref")
            satirsorgu = Replace(satirsorgu, "<BIRIMSETREF>", rowitems.Rows(i)("UNITSETREF"))
            satirsorgu = Replace(satirsorgu, "<UINFO1>", rakamvn(fmiktar1))
            satirsorgu = Replace(satirsorgu, "<UINFO2>", rakamvn(fmiktar2))
            satirsorgu = Replace(satirsorgu, "<AY>", tarih.Month)
            satirsorgu = Replace(satirsorgu, "<YIL>", tarih.Year)
            satirsorgu = Replace(satirsorgu, "<SIRANO>", id)
            cmd.Connection = sqlcon
            cmd.Parameters.Clear()
            cmd.CommandText = satirsorgu
            ' Each insert runs as its own statement. An early return after this point leaves the
            ' header and the lines already inserted in the database.
            cmd.Parameters.AddWithValue("@ambar", Split(Ambar, ",")(0)) : cmd.Parameters.AddWithValue("@birimref", rowitems.Rows(i)("BIRIMREF"))
            Try
                sqlrd = cmd.ExecuteReader
                While sqlrd.Read
                    logolineid = sqlrd.Item("SCOPE_ID_COLUMN")
                End While
                sqlrd.Close()
            Catch
                sqlrd.Close() : sqlcon.Close() : sqlcon2.Close() : Return "<err>Çıkış: " + Err.Description
            End Try
            If logolineid = "" Then
                sqlcon.Close() : sqlcon2.Close() : Return "<err>Çıkış: Fiş İşlenmedi"
            End If

            ' The serial/lot list and its counter restart for each line, so the SLTRANS row
            ' numbers begin at 1 within every line.
            listslroot.Clear()
            idsl = 0
            cmd2.Connection = sqlcon2
            cmd2.Parameters.Clear()
            cmd2.CommandText = "SELECT * FROM DEPOSAYIMSERILOT WHERE DTRANSREF=@dtransref"
            cmd2.Parameters.AddWithValue("@dtransref", rowitems.Rows(i)("ID"))
            sqlrd = cmd2.ExecuteReader
            While sqlrd.Read
                listslroot.Add(sqlrd.Item("SLTRANSREF"))
            End While
            sqlrd.Close()

            For sl As Integer = 0 To listslroot.Count - 1
                ' STNUM, SLREF and SERILOT reset to "0" so a missing SLTRANS row does not carry
                ' over the previous record's references. SLTYPE and EXPDATE are not reset here and
                ' keep their previous values.
                STNUM = "0" : SLREF = "0" : SERILOT = "0"
                itmemiktar = 0 : itmemiktar1 = 0 : itmemiktar2 = 0 : UINFO1 = 0 : UINFO2 = 0 : fmiktar2 = 0 : fmiktar1 = 0

                idsl = idsl + 1
                cmd.Connection = sqlcon
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@sltransref"
                cmd.Parameters.AddWithValue("@sltransref", listslroot(sl).ToString)
                sqlrd = cmd.ExecuteReader
                While sqlrd.Read
                    STNUM = sqlrd.Item("STTRANSREF") : SLREF = sqlrd.Item("LOGICALREF") : SERILOT = sqlrd.Item("SLREF") : EXPDATE = sqlrd.Item("EXPDATE") : SLTYPE = sqlrd.Item("SLTYPE")
                End While
                sqlrd.Close()
                ' Lot-type records ("1") take the whole line quantity, converted by the line's
                ' factors. Serial-type records ("2") take exactly one unit each. Any other type
                ' leaves the amounts at 0.
                If SLTYPE = "1" Then
                    itmemiktar = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2 : itmemiktar1 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2 : itmemiktar2 = rowitems.Rows(i)("MIKTAR") : fmiktar2 = 0 : fmiktar1 = 0 : UINFO1 = rowitems.Rows(i)("MIKTAR") : UINFO2 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2
                ElseIf SLTYPE = "2" Then

                    itmemiktar = 1 : itmemiktar1 = 1 : itmemiktar2 = 1 : fmiktar2 = 0 : fmiktar1 = 0 : UINFO1 = 1 : UINFO2 = 1

                End If

                ' The SLTRANS template gets the new header and line IDs plus the source record's
                ' references. IO code 3 and slip type 25 are written into the text as fixed
                ' values, not taken from trcode or iocode.
                slsorgu = My.Resources.SLTRANS
                slsorgu = Replace(slsorgu, "<VERITABANI>", sqllogoveritabanial)
                slsorgu = Replace(slsorgu, "<FIRMADONEM>", sorgufirmalıdonemlı)
                slsorgu = Replace(slsorgu, "<STFISREF>", logoid)
                slsorgu = Replace(slsorgu, "<STLINEREF>", logolineid)
                slsorgu = Replace(slsorgu, "<INTRANSREF>", STNUM)
                slsorgu = Replace(slsorgu, "<INSLTRANSREF>", SLREF)
                slsorgu = Replace(slsorgu, "<INSLAMOUNT>", rakamvn(itmemiktar))
                slsorgu = Replace(slsorgu, "<SIRANO>", idsl)
                slsorgu = Replace(slsorgu, "<STOKREF>", rowitems.Rows(i)("LOGICALREF"))
                slsorgu = Replace(slsorgu, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                slsorgu = Replace(slsorgu, "<IOKOD>", "3")
                slsorgu = Replace(slsorgu, "<AMBARNO>", Split(Ambar, ",")(0))
                slsorgu = Replace(slsorgu, "<FISTYPE>", "25")
                slsorgu = Replace(slsorgu, "<SLTYPE>", SLTYPE)
                slsorgu = Replace(slsorgu, "<SLREF>", SERILOT)
                slsorgu = Replace(slsorgu, "<MAINAMOUNT>", rakamvn(itmemiktar1))
                slsorgu = Replace(slsorgu, "<BIRIMREF>", rowitems.Rows(i)("BIRIMREF"))
                slsorgu = Replace(slsorgu, "<MIKTAR>", rakamvn(itmemiktar2))
                slsorgu = Replace(slsorgu, "<REMAMOUNT>", "0")
                slsorgu = Replace(slsorgu, "<REMLNUNITAMNT>", "0")
                slsorgu = Replace(slsorgu, "<UINFO1>", rakamvn(UINFO1))
                slsorgu = Replace(slsorgu, "<UINFO2>", rakamvn(UINFO2))
                slsorgu = Replace(slsorgu, "<SONKULTARIH>", Format(EXPDATE.Day, "00") & "-" & Format(EXPDATE.Month, "00") & "-" & EXPDATE.Year)
                slsorgu = Replace(slsorgu, "<OUTCOST>", "0")
                slsorgu = Replace(slsorgu, "<OUTCOSTCURR>", "0")
                slsorgu = Replace(slsorgu, "<OUTCOSTUFRS>", "0")
                slsorgu = Replace(slsorgu, "<OUTCOSTCURRUFRS>", "0")
                cmd.Connection = sqlcon
                cmd.Parameters.Clear()
                cmd.CommandText = slsorgu
                ' seritransid starts at "0", so the empty check below only catches a returned
                ' value that converts to an empty string; a template that returns no row leaves
                ' "0".
                seritransid = "0"
                Try
                    sqlrd = cmd.ExecuteReader
                    While sqlrd.Read
                        seritransid = sqlrd.Item("SCOPE_ID_COLUMN")
                    End While
                    sqlrd.Close()
                Catch
                    sqlrd.Close() : sqlcon.Close() : sqlcon2.Close() : Return "<err>SeriLot Çıkış: " + Err.Description
                End Try
                If seritransid = "" Then
                    sqlcon.Close() : sqlcon2.Close() : Return "<err>SeriLot Çıkış: Serilot İşlenmedi"
                End If
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                ' The new SLTRANS ID is written back to the source serial/lot record, matched by
                ' both its SLTRANS reference and its line ID.
                cmd2.CommandText = "UPDATE DEPOSAYIMSERILOT SET OUTLFISREF=@outlfisref WHERE SLTRANSREF=@sltransref AND DTRANSREF=@dtransref"
                cmd2.Parameters.AddWithValue("@outlfisref", seritransid)
                cmd2.Parameters.AddWithValue("@sltransref", listslroot(sl).ToString)
                cmd2.Parameters.AddWithValue("@dtransref", rowitems.Rows(i)("ID"))
                cmd2.ExecuteNonQuery()
                ' sltransduzelt reuses cmd and clears its parameters; the next pass sets up cmd
                ' from scratch, so nothing leaks between records.
                sltransduzelt(seritransid, sqlcon, cmd)
            Next
        Next

        sqlcon.Close() : sqlcon2.Close()


        Return "ok"

    End Function
    ''' <summary>
    ''' Posts the same kind of slip as TransferYap, but as one XML document handed to
    ''' ObjectDepoTransferYap. It first checks that the serial/lot quantities recorded for the
    ''' slip's tracked lines add up to those lines' quantities. Errors from the check, the XML
    ''' writing or the posting return "&lt;serierr&gt;" texts. A failure while reading the slip
    ''' record returns "&lt;err&gt;ReadFiş:", and "" is returned when no line IDs match.
    ''' </summary>
    Public Shared Function objectTransferYap(ByVal sesref As String, ByVal sayimfistipi As Integer, ByVal sayimitemlist As DataTable, ByVal kayitfisref As String) As String
        If sayimitemlist.Rows.Count = 0 Then Return "ok"
        Dim sqlcon As New SqlClient.SqlConnection, sqlcon2 As New SqlClient.SqlConnection, sqlrd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand, cmd2 As New SqlClient.SqlCommand
        Dim tarih As Date = Now()
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            cmd.Connection = sqlcon
            cmd.CommandText = "Set DateFormat dmy" : cmd.ExecuteNonQuery()
        End If

        sqlcon2.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon2.Open()
        If sqlcon2.State = ConnectionState.Open Then
            cmd2.Connection = sqlcon2
            cmd2.CommandText = "Set DateFormat dmy" : cmd2.ExecuteNonQuery()
        End If
        Try
            Dim serikntrl As Integer = 0 : Dim sayimmik As Double = 0, seriyetoplam As Double = 0
            Dim listslid As New List(Of String)

            ' The check covers every tracked line of the whole slip (FISREF), not just the lines
            ' in the difference table. serikntrl becomes 1 only if at least one such line exists.
            cmd2.Connection = sqlcon2
            cmd2.Parameters.Clear()
            cmd2.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOSAYIMTRANS WHERE TRACKTYPE IN(1,2) AND FISREF=@fisref"
            cmd2.Parameters.AddWithValue("@fisref", If(kayitfisref, ""))
            sqlrd = cmd2.ExecuteReader
            While sqlrd.Read
                sayimmik = sayimmik + sqlrd.Item("MIKTAR")
                listslid.Add(sqlrd.Item("ID"))
                serikntrl = 1
            End While
            sqlrd.Close()

            ' Serial/lot quantities are summed across all tracked lines. For example, lines of 5
            ' and 3 give sayimmik 8; serial/lot rows totalling 7 stop the posting.
            For s As Integer = 0 To listslid.Count - 1
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                cmd2.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSAYIMSERILOT WHERE DTRANSREF=@dtransref"
                cmd2.Parameters.AddWithValue("@dtransref", listslid(s).ToString)
                sqlrd = cmd2.ExecuteReader
                While sqlrd.Read
                    seriyetoplam = seriyetoplam + sqlrd.Item("MIKTAR")
                End While
                sqlrd.Close()
            Next
            ' The three checks apply only when tracked lines exist. The totals must match, and
            ' both must be above zero, or the posting stops before anything is written.
            If serikntrl = 1 And seriyetoplam <> sayimmik Then
                sqlcon.Close() : sqlcon2.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
            If serikntrl = 1 And seriyetoplam <= 0 Then
                sqlcon.Close() : sqlcon2.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
            If serikntrl = 1 And sayimmik <= 0 Then
                sqlcon.Close() : sqlcon2.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
            End If
            Dim rowitems As New DataTable() : rowitems.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = "" : rowitems.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0" : rowitems.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

            For i As Integer = 0 To sayimitemlist.Rows.Count - 1

                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                ' As in TransferYap, the line is fetched by ID with MIKTAR replaced by the
                ' difference being posted.
                cmd2.CommandText = "Select ITEM.ITEMREF As LOGICALREF, ITEM.CODE As CODE, ITEM.NAME As NAME, ITEM.BIRIM As BIRIM, ITEM.BIRIMREF As BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, MIKTAR=@miktar, ISNULL(REPLACE(ITEM.DMIKTAR,',','.'),'1') AS DMIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOSAYIMTRANS ITEM WHERE ITEM.ID=@id"
                cmd2.Parameters.AddWithValue("@miktar", CStr(sayimitemlist.Rows(i)("MIKTAR")))
                cmd2.Parameters.AddWithValue("@id", sayimitemlist.Rows(i)("ITEMREF"))
                sqlrd = cmd2.ExecuteReader
                rowitems.Load(sqlrd) : sqlrd.Close()
            Next


            Dim Fisno As String = "", Isyeri As String = "", Ambar As String = "", Aciklama As String = "", Kulref As String = "", Fistarih As Date, Onay As String = ""

            Try
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                cmd2.CommandText = "Select * FROM DEPOSAYIMFIS WHERE ID=@id"
                cmd2.Parameters.AddWithValue("@id", If(kayitfisref, ""))
                sqlrd = cmd2.ExecuteReader
                While sqlrd.Read
                    Fisno = sqlrd.Item("FISNO").ToString
                    Isyeri = sqlrd.Item("ISYERI").ToString
                    Ambar = sqlrd.Item("AMBAR").ToString
                    Kulref = sqlrd.Item("KULREF").ToString
                    Aciklama = sqlrd.Item("ACK").ToString
                    Fistarih = sqlrd.Item("TARIH").ToString
                    Onay = sqlrd.Item("ONAY").ToString
                End While
                sqlrd.Close()
            Catch
                sqlcon.Close() : sqlcon2.Close() : Return "<err>ReadFiş:" + Err.Description
            End Try

            ' When none of the IDs match a line, an empty string is returned after both
            ' connections are closed.
            If rowitems.Rows.Count = 0 Then sqlcon.Close() : sqlcon2.Close() : Return ""
            Dim slformadi As String = "", slsiratanimi As String = "", slnoformadi As String = ""
            Dim trcode As String = "0", iocode As String = "0", iocode2 As String = "0"

            If sayimfistipi = 1 Then trcode = "51" : iocode = "3" : iocode2 = "4"
            If sayimfistipi = 2 Then trcode = "50" : iocode = "1" : iocode2 = "1"

            ' The XML goes into an in-memory StringWriter, so writer.ToString yields the whole
            ' document after WriteEndDocument.
            Dim writer = New IO.StringWriter(New StringBuilder())
            Dim xmlWrite = New XmlTextWriter(writer)

            xmlWrite.WriteStartDocument(True)
            xmlWrite.Formatting = Formatting.Indented
            xmlWrite.Indentation = 2
            ' Nesting is MATERIAL_SLIPS > SLIP > TRANSACTIONS > TRANSACTION > SL_DETAILS >
            ' SERIAL_LOT_TRN. Each WriteEndElement below closes the innermost open element, so the
            ' order of the calls must match this nesting.
            xmlWrite.WriteStartElement("MATERIAL_SLIPS")
            xmlWrite.WriteStartElement("SLIP")
            xmlWrite.WriteAttributeString("DBOP", "INS")
            xmlWrite.WriteElementString("GROUP", "3")
            xmlWrite.WriteElementString("TYPE", trcode.ToString)
            xmlWrite.WriteElementString("NUMBER", Fisno.ToString)
            xmlWrite.WriteElementString("DATE", Format(tarih.Day, "00") & "." & Format(tarih.Month, "00") & "." & tarih.Year)
            xmlWrite.WriteElementString("TIME", saathesaplama(Now))
            xmlWrite.WriteElementString("DOC_NUMBER", Mid(sesref, 1, 30))
            xmlWrite.WriteElementString("DOC_TRACK_NR", "RST")
            xmlWrite.WriteElementString("AUXIL_CODE", "")
            xmlWrite.WriteElementString("AUTH_CODE", "")
            ' CInt on the first comma-separated part of AMBAR throws for non-numeric text. The
            ' outer catch then returns "<serierr>".
            xmlWrite.WriteElementString("SOURCE_WH", CInt(Split(Ambar, ",")(0)))
            xmlWrite.WriteElementString("SOURCE_COST_GRP", CInt(Split(Ambar, ",")(0)))
            xmlWrite.WriteElementString("SOURCE_DIVISION_NR", CInt(Split(Isyeri, ",")(0)))


            xmlWrite.WriteElementString("FOOTNOTE1", Mid(Aciklama, 1, 50))
            xmlWrite.WriteElementString("CREATED_BY", "1")
            ' Creation date and time come from separate reads of Now. The date is written with
            ' dots, unlike the dashes used in the SQL templates.
            xmlWrite.WriteElementString("DATE_CREATED", Format(Now.Day, "00") & "." & Format(Now.Month, "00") & "." & Now.Year)
            xmlWrite.WriteElementString("HOUR_CREATED", Format(Now.Hour, "00"))
            xmlWrite.WriteElementString("MIN_CREATED", Format(Now.Minute, "00"))
            xmlWrite.WriteElementString("SEC_CREATED", Format(Now.Second, "00"))
            xmlWrite.WriteElementString("CURRSEL_TOTALS", "3")
            xmlWrite.WriteElementString("RC_RATE", "1")

            Dim id As Integer = 0, idsl As Integer = 0, kod As String = ""
            Dim logobirimfactor1 As Double = 1, logobirimfactor2 As Double = 1, fmiktar As Double = 0, fmiktar1 As Double = 1, fmiktar2 As Double = 0, itmemiktar As Double = 0, itmemiktar1 As Double = 0, itmemiktar2 As Double = 0, UINFO1 As Double = 0, UINFO2 As Double = 0
            Dim STNUM As String = "", SLTYPE As String = "", SERILOT As String = ""
            Dim SLREF As String = "", EXPDATE As Date = "21-12-" & Now.Year
            Dim listslroot As New List(Of String)


            xmlWrite.WriteStartElement("TRANSACTIONS")
            For i As Integer = 0 To rowitems.Rows.Count - 1

                logobirimfactor1 = 1 : logobirimfactor2 = 1 : fmiktar2 = 0

                cmd.Connection = sqlcon
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF=@itemref) WHERE UNIT.LOGICALREF=@birimref"
                cmd.Parameters.AddWithValue("@itemref", rowitems.Rows(i)("LOGICALREF"))
                cmd.Parameters.AddWithValue("@birimref", rowitems.Rows(i)("BIRIMREF"))
                sqlrd = cmd.ExecuteReader
                While sqlrd.Read
                    logobirimfactor1 = sqlrd.Item("ITMUCONVFACT1")
                    logobirimfactor2 = sqlrd.Item("ITMUCONVFACT2")
                End While
                sqlrd.Close()
                If rowitems.Rows(i)("TRACKTYPE") = "1" Then
                    fmiktar = rowitems.Rows(i)("MIKTAR") : fmiktar1 = rowitems.Rows(i)("MIKTAR") : fmiktar2 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2
                ElseIf rowitems.Rows(i)("TRACKTYPE") = "2" Then
                    fmiktar = CDbl(rowitems.Rows(i)("MIKTAR") * logobirimfactor1) / logobirimfactor2 : fmiktar1 = logobirimfactor1 : fmiktar2 = logobirimfactor2
                Else
                    fmiktar = rowitems.Rows(i)("MIKTAR") : fmiktar1 = logobirimfactor1 : fmiktar2 = logobirimfactor2
                End If

                id = id + 1

                ' One TRANSACTION per line, with quantities run through rakamvn so they are
                ' written with a dot as the decimal separator.
                xmlWrite.WriteStartElement("TRANSACTION")
                xmlWrite.WriteElementString("ITEM_CODE", rowitems.Rows(i)("CODE"))
                xmlWrite.WriteElementString("LINE_TYPE", "0")
                xmlWrite.WriteElementString("SOURCEINDEX", CInt(Split(Ambar, ",")(0)))
                xmlWrite.WriteElementString("SOURCECOSTGRP", CInt(Split(Ambar, ",")(0)))
                xmlWrite.WriteElementString("LINE_NUMBER", CInt(id))
                xmlWrite.WriteElementString("QUANTITY", rakamvn(fmiktar))
                xmlWrite.WriteElementString("RC_XRATE", "1")
                xmlWrite.WriteElementString("UNIT_CODE", rowitems.Rows(i)("BIRIM"))
                xmlWrite.WriteElementString("UNIT_CONV1", rakamvn(fmiktar1))
                xmlWrite.WriteElementString("UNIT_CONV2", rakamvn(fmiktar2))
                xmlWrite.WriteElementString("EU_VAT_STATUS", "4")
                xmlWrite.WriteElementString("EDT_CURR", "160")

                ' The serial/lot references for the line come from DEPOSAYIMSERILOT. An SL_DETAILS
                ' element is written even when the list is empty.
                listslroot.Clear()
                idsl = 0
                cmd2.Connection = sqlcon2
                cmd2.Parameters.Clear()
                cmd2.CommandText = "SELECT * FROM DEPOSAYIMSERILOT WHERE DTRANSREF=@dtransref"
                cmd2.Parameters.AddWithValue("@dtransref", rowitems.Rows(i)("ID"))
                sqlrd = cmd2.ExecuteReader
                While sqlrd.Read
                    listslroot.Add(sqlrd.Item("SLTRANSREF"))
                End While
                sqlrd.Close()

                ' SL_DETAILS stays open across the inner loop; it is closed after the last
                ' SERIAL_LOT_TRN.
                xmlWrite.WriteStartElement("SL_DETAILS")

                For sl As Integer = 0 To listslroot.Count - 1
                    STNUM = "0" : SLREF = "0" : SERILOT = "0"
                    itmemiktar = 0 : itmemiktar1 = 0 : itmemiktar2 = 0 : UINFO1 = 0 : UINFO2 = 0 : fmiktar2 = 0 : fmiktar1 = 0

                    idsl = idsl + 1

                    cmd.Connection = sqlcon
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@sltransref"
                    cmd.Parameters.AddWithValue("@sltransref", listslroot(sl).ToString)
                    sqlrd = cmd.ExecuteReader
                    While sqlrd.Read
                        STNUM = sqlrd.Item("STTRANSREF") : SLREF = sqlrd.Item("LOGICALREF") : SERILOT = sqlrd.Item("SLREF") : EXPDATE = sqlrd.Item("EXPDATE") : SLTYPE = sqlrd.Item("SLTYPE")
                    End While
                    sqlrd.Close()
                    If SLTYPE = "1" Then
                        itmemiktar = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2 : itmemiktar1 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2 : itmemiktar2 = rowitems.Rows(i)("MIKTAR") : fmiktar2 = 0 : fmiktar1 = 0 : UINFO1 = rowitems.Rows(i)("MIKTAR") : UINFO2 = (rowitems.Rows(i)("MIKTAR") / logobirimfactor1) * logobirimfactor2
                    ElseIf SLTYPE = "2" Then

                        itmemiktar = 1 : itmemiktar1 = 1 : itmemiktar2 = 1 : fmiktar2 = 0 : fmiktar1 = 0 : UINFO1 = 1 : UINFO2 = 1

                    End If
                    ' The serial/lot code written to SL_CODE is read again from DEPOSAYIMSERILOT
                    ' by its SLTRANS reference. If several rows share it, the last one wins.
                    Dim SLCODE2 As String = ""
                    cmd2.Connection = sqlcon2
                    cmd2.Parameters.Clear()
                    cmd2.CommandText = "SELECT SERILOT FROM DEPOSAYIMSERILOT WHERE SLTRANSREF=@sltransref"
                    cmd2.Parameters.AddWithValue("@sltransref", listslroot(sl).ToString)
                    sqlrd = cmd2.ExecuteReader
                    While sqlrd.Read
                        SLCODE2 = sqlrd.Item("SERILOT")
                    End While
                    sqlrd.Close()

                    ' Serial-type records send 1 for each quantity field. Lot-type records send
                    ' the whole line quantity converted by the unit factors, as in TransferYap.
                    xmlWrite.WriteStartElement("SERIAL_LOT_TRN")
                    xmlWrite.WriteElementString("SOURCE_MT_REFERENCE", STNUM)
                    xmlWrite.WriteElementString("SOURCE_SLT_REFERENCE", SLREF)
                    xmlWrite.WriteElementString("SOURCE_QUANTITY", rakamvn(itmemiktar1))
                    xmlWrite.WriteElementString("IOCODE", "3")
                    xmlWrite.WriteElementString("SOURCE_WH", CInt(Split(Ambar, ",")(0)))
                    xmlWrite.WriteElementString("SL_TYPE", SLTYPE)
                    xmlWrite.WriteElementString("SL_CODE", SLCODE2)
                    xmlWrite.WriteElementString("MU_QUANTITY", rakamvn(itmemiktar1))
                    xmlWrite.WriteElementString("UNIT_CODE", rowitems.Rows(i)("BIRIM"))
                    xmlWrite.WriteElementString("QUANTITY", rakamvn(itmemiktar2))
                    xmlWrite.WriteElementString("UNIT_CONV1", rakamvn(UINFO1))
                    xmlWrite.WriteElementString("UNIT_CONV2", rakamvn(UINFO2))

                    xmlWrite.WriteElementString("DATE_EXPIRED", Format(EXPDATE.Day, "00") & "." & Format(EXPDATE.Month, "00") & "." & EXPDATE.Year)
                    xmlWrite.WriteEndElement()
                Next
                ' The first call closes SL_DETAILS and the second closes TRANSACTION, finishing
                ' the line.
                xmlWrite.WriteEndElement()

                xmlWrite.WriteEndElement()
            Next
            ' These close TRANSACTIONS and SLIP. WriteEndDocument then closes the remaining
            ' MATERIAL_SLIPS root.
            xmlWrite.WriteEndElement()
            xmlWrite.WriteEndElement()
            xmlWrite.WriteEndDocument()

            ' A copy of the XML is written to the application root under a fixed file name, so
            ' each call overwrites the previous copy.
            System.IO.File.WriteAllText(System.Web.HttpContext.Current.Server.MapPath("~") + "\SayımFisi.xml", writer.ToString)
            ' Only a True result from the posting counts as success; anything else returns
            ' "<serierr>" after closing both connections.
            If Not ObjectDepoTransferYap(writer.ToString) Then sqlcon.Close() : sqlcon2.Close() : Return "<serierr>Object Yazılırken Hata Oluştu."

        Catch
            ' Any exception in the block, including database errors during the checks, is logged
            ' and reported with the same "<serierr>" message as a failed posting.
            sqlcon.Close() : sqlcon2.Close() : Log_ObjectErrorYaz("writer Error: " + Err.Description) : Return "<serierr>Object Yazılırken Hata Oluştu."
        End Try

        sqlcon.Close() : sqlcon2.Close()

        Return "ok"
    End Function
    ''' <summary>
    ''' Creates a material slip object through lg, imports the XML under the MATERIAL_SLIPS root and
    ''' calls Post. It returns True only when Post succeeds. Failures are logged through
    ''' Log_ObjectErrorYaz, with either the error code and descriptions or each validation error,
    ''' and the method returns False.
    ''' </summary>
    Public Shared Function ObjectDepoTransferYap(ByVal Xmldata As String) As Boolean

        ' newObj has no declared type, so its members such as ImportFromXmlStr, Post and ErrorCode
        ' are resolved at run time.
        Dim newObj

        Try
            'CREATE NEW OBJECT INSTANCE
            newObj = lg.NewDataObject(UnityObjects.DataObjectType.doMaterialSlip)
            ' Surrounding whitespace is trimmed before the import. A failure to create the object
            ' or to import the XML returns False before any post is tried.
            newObj.ImportFromXmlStr("MATERIAL_SLIPS", Trim(Xmldata))
        Catch
            Log_ObjectErrorYaz("Error NewDataObject: " + Err.Description)
            Return False
        End Try


        Try

            Dim success As Boolean
            Dim hata As String = ""

            success = newObj.Post()

            ' A nonzero ErrorCode is reported on its own. Validation errors are read only when the
            ' code is "0", using zero-based Item indexes from a loop that counts 1 to Count.
            If success = False Then
                If (newObj.ErrorCode <> "0") Then
                    hata = newObj.ErrorCode & "- " & newObj.ErrorDesc & "- " & newObj.DBErrorDesc & vbNewLine
                    Log_ObjectErrorYaz("Error: " & newObj.ErrorCode & "- " & newObj.ErrorDesc & "- " & newObj.DBErrorDesc & vbNewLine)
                Else
                    If newObj.ValidateErrors.Count > 0 Then
                        For i As Integer = 1 To newObj.ValidateErrors.Count
                            hata = hata & newObj.ValidateErrors.Item(i - 1).ID.ToString() & "- " & newObj.ValidateErrors.Item(i - 1).Error & vbNewLine
                            Log_ObjectErrorYaz("Error ValidateErrors: " + newObj.ValidateErrors.Item(i - 1).ID.ToString() & "- " & newObj.ValidateErrors.Item(i - 1).Error & vbNewLine)
                        Next
                    End If
                End If
                Return False
            ElseIf success = True Then
                Return True
            End If


        Catch
            Log_ObjectErrorYaz("Error Try: " + Err.Description)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Reports the object connection state to the page. "Connectionok" is returned as soon as
    ''' lg.Connected is true, and an exception from that check is ignored. Otherwise
    ''' "ConnectionFlag" checks whether object_cek is the text "True", and "Connect" calls
    ''' Objectkullan(). Any other case returns "".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function ObjectConnection(ByVal value As String) As String

        Try
            If lg.Connected Then
                Return "Connectionok"
            End If
        Catch

        End Try

        If value = "ConnectionFlag" Then
            If object_cek <> "True" Then
                Return ""
            Else
                Return "ConnectionFlagok"
            End If

        ElseIf value = "Connect" Then
            ' Objectkullan() runs again for the ElseIf test. A result other than 1 or 0, such as
            ' -1, falls through to the empty return.
            If Objectkullan() = 1 Then
                Return "Connectionok"
            ElseIf Objectkullan() = 0 Then
                Return "Connectionerror"
            End If
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Doubles single quotes and removes CR+LF pairs, so text can sit inside a quoted SQL literal
    ''' in the templates: it's becomes it''s. A lone CR or LF is kept.
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        Dim duzelt As String = Replace(Replace(data, "'", "''"), vbNewLine, "")

        Return duzelt
    End Function
    ''' <summary>
    ''' Turns a number into text with a dot as the decimal separator, assuming the incoming text
    ''' uses a comma for decimals and a dot for grouping. "1.234,5" becomes "1234.5". Double
    ''' arguments are converted to String by the current culture when the method is called.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim rakamdegeri As String = "0"

        Try
            rakamdegeri = rakam
        Catch

        End Try
        Try
            ' The grouping dots are removed first, then the decimal comma becomes a dot; swapping
            ' the order would delete the new decimal point.
            rakamdegeri = Replace(rakamdegeri, ".", "")
            rakamdegeri = Replace(rakamdegeri, ",", ".")
        Catch
            rakamdegeri = "0"
        End Try

        Try
            ' The string is converted to Double implicitly for these checks. Text that cannot be
            ' converted, such as an empty string, throws and becomes "0", and NaN or infinity also
            ' becomes 0.
            If Double.IsNaN(rakamdegeri) = True Or Double.IsInfinity(rakamdegeri) = True Then
                rakamdegeri = 0
            End If
        Catch

            rakamdegeri = "0"

        End Try
        Return rakamdegeri
    End Function
    ''' <summary>
    ''' Packs a time into one integer, with hours times 16777216, minutes times 65536 and seconds
    ''' times 256. For 10:30:15 that gives 167772160 + 1966080 + 3840 = 169742080. Input that Hour,
    ''' Minute or Second cannot read gives "0".
    ''' </summary>
    Public Shared Function saathesaplama(ByVal saatdegeri) As String
        Dim saatdegeri2 As String = "0"
        Try
            Dim saat, dakika, saniye As Integer

            saat = Hour(saatdegeri) : dakika = Minute(saatdegeri) : saniye = Second(saatdegeri)

            ' With hours at most 23, the largest result, 23:59:59, stays below Integer.MaxValue,
            ' so the sum cannot overflow.
            saat = saat * 16777216 : dakika = dakika * 65536 : saniye = saniye * 256

            Dim toplam As Integer = saat + dakika + saniye

            saatdegeri2 = toplam.ToString

        Catch

            saatdegeri2 = "0"

        End Try
        saathesaplama = saatdegeri2
    End Function
    ''' <summary>
    ''' Sets four fields of one SLTRANS row to '0', using the caller's open connection and command.
    ''' The command's parameters are cleared each time, so the caller must set up the command again
    ''' before reusing it.
    ''' </summary>
    Public Shared Sub sltransduzelt(ByVal sltransref As String, ByVal con As SqlClient.SqlConnection, ByVal cmd As SqlClient.SqlCommand)

        ' Each update has its own Try with an empty Catch, so one failing update does not stop the
        ' rest, and no error reaches the caller.
        Try

            cmd.Connection = con
            cmd.Parameters.Clear()
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDREF='0' WHERE LOGICALREF=@sltransref" : cmd.Parameters.AddWithValue("@sltransref", If(sltransref, "")) : cmd.ExecuteNonQuery()

        Catch

        End Try
        Try

            cmd.Connection = con
            cmd.Parameters.Clear()
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDSLPLNRESERVE='0' WHERE LOGICALREF=@sltransref" : cmd.Parameters.AddWithValue("@sltransref", If(sltransref, "")) : cmd.ExecuteNonQuery()

        Catch

        End Try
        Try

            cmd.Connection = con
            cmd.Parameters.Clear()
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET INPLNSLTRANSREF='0' WHERE LOGICALREF=@sltransref" : cmd.Parameters.AddWithValue("@sltransref", If(sltransref, "")) : cmd.ExecuteNonQuery()

        Catch

        End Try
        Try
            cmd.Connection = con
            cmd.Parameters.Clear()
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET NOTSHIPPED='0' WHERE LOGICALREF=@sltransref" : cmd.Parameters.AddWithValue("@sltransref", If(sltransref, "")) : cmd.ExecuteNonQuery()

        Catch

        End Try

    End Sub
End Class
