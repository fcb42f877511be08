Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class Transferonay
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set on every Load to the first eight characters of a new GUID. In the standard hyphenated
    ''' form those are always eight hex digits, so the value never contains a hyphen. It is an
    ''' instance field, so each request's page object holds its own value.
    ''' </summary>
    Public GuidRef As String = ""
    ''' <summary>
    ''' This is Shared, so one value is held for the whole application domain. Every request that
    ''' runs Page_Load overwrites it with the result of GetVersion, and all users read the same
    ''' value.
    ''' </summary>
    Public Shared vers As String = ""

    ''' <summary>
    ''' Settings are read only while sqlserveradial is still empty, so the first request in the
    ''' application domain fills the shared connection values and later requests reuse them. The
    ''' method then reads the selected firm and its period from the catalog in sqllogoveritabanial
    ''' and writes a one-line summary into the datatex label.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        vers = GetVersion()
        Dim sqlcon As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        ' Most methods below repeat this emptiness check. They are Shared page methods and can be
        ' called without Page_Load having run in that request, so each one loads the settings
        ' itself when nothing is loaded yet.
        If sqlserveradial = "" Then
            readsetting()
        End If
        GuidRef = Mid(Guid.NewGuid().ToString(), 1, 8)
        ' Server, login and password come from the shared settings. Only the catalog differs
        ' between the two kinds of connection in this class: this one uses sqllogoveritabanial,
        ' and the DEPO tables are reached through sqlrstveritabanial.
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        sqlcmd.Connection = sqlcon
        ' Both subqueries read the same L_CAPIPERIOD row for the firm and the @donem period,
        ' formatted as day.month.year. If no period row matches, they return NULL and the label
        ' gets empty date parts between the parentheses.
        sqlcmd.CommandText = "Select FIRM.NR,FIRM.NAME,BEGDATE=(Select FORMAT(BEGDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donem),ENDDATE=(Select FORMAT(ENDDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donem) FROM L_CAPIFIRM  FIRM Where NR=@firma"
        ' donemsec and firmasec are turned into text with CStr before they are bound, so both
        ' parameters go to the server as strings.
        sqlcmd.Parameters.AddWithValue("@donem", CStr(donemsec))
        sqlcmd.Parameters.AddWithValue("@firma", CStr(firmasec))

        sqlrd = sqlcmd.ExecuteReader()
        ' If several rows match, only the last one remains in the label. If none match, the
        ' label's Text is not assigned here at all.
        Do While sqlrd.Read()
            ' The label shows the firm number and name, then the period number with its start and
            ' end dates, then the names of both catalogs in parentheses, and it ends with " - ".
            datatex.Text = firmasec & "- " & sqlrd.Item("NAME").ToString & "   " & donemsec & "- (" & sqlrd.Item("BEGDATE").ToString & "-" & sqlrd.Item("ENDDATE").ToString & ")   (" & sqllogoveritabanial & ")   (" & sqlrstveritabanial & ") - "
        Loop
        sqlrd.Close()
        sqlcon.Close()
    End Sub

    ''' <summary>
    ''' The buttons are chosen from onayparam. "2" yields only the exit approval button, "3" only
    ''' the entry approval button, "4" both in exit-then-entry order, and any other value an empty
    ''' string. The argument passed to menubuttononayla is '1' for exit and '2' for entry, the same
    ''' pair of values that TransferYap compares with onaytip.
    ''' </summary>
    Function OnayButtonayarla() As String
        Dim onaybuton As String = ""
        If onayparam = "2" Then
            onaybuton = onaybuton & "<div onclick = ""menubuttononayla('1')"" Class=""btn btn-info"" style=""margin: 2px;""><i Class=""fa fa-long-arrow-up pull-left"" style=""font-size: large;""></i>&nbsp;&nbsp; Çıkış Onayı&nbsp;&nbsp;</div>"
        End If
        If onayparam = "3" Then
            onaybuton = onaybuton & "<div onclick=""menubuttononayla('2')"" class=""btn btn-info"" style=""margin: 2px;""><i class=""fa fa-long-arrow-down pull-left"" style=""font-size: large;""></i>&nbsp;&nbsp; Giriş Onayı&nbsp;&nbsp;</div>"
        End If
        If onayparam = "4" Then
            onaybuton = onaybuton & "<div onclick = ""menubuttononayla('1')"" Class=""btn btn-info"" style=""margin: 2px;""><i Class=""fa fa-long-arrow-up pull-left"" style=""font-size: large;""></i>&nbsp;&nbsp; Çıkış Onayı&nbsp;&nbsp;</div>"
            onaybuton = onaybuton & "<div onclick = ""menubuttononayla('2')"" class=""btn btn-info"" style=""margin: 2px;""><i class=""fa fa-long-arrow-down pull-left"" style=""font-size: large;""></i>&nbsp;&nbsp; Giriş Onayı&nbsp;&nbsp;</div>"
        End If
        Return onaybuton
    End Function

    ''' <summary>
    ''' Builds JSON-like text by hand. Each row becomes {"column":"value",...}, the objects are
    ''' joined by commas, and there are no enclosing brackets, the same outer shape that
    ''' DataTableToJson returns. Every value is written as a quoted string via ToString. Any
    ''' exception, including one raised by Read, returns "", so a caller cannot tell a failure from
    ''' an empty result.
    ''' </summary>
    Private Shared Function ConvertDataReaderToJSON(ByVal rdr As SqlDataReader) As String
        Try
            ' colCount is the last index, not the count. For three columns it is 2, and New
            ' String(2) still has three slots because VB array bounds give the upper limit.
            Dim colCount As Integer = rdr.FieldCount - 1
            Dim colNames As String() = New String(colCount) {}
            For i As Integer = 0 To colCount
                colNames(i) = rdr.GetName(i)
            Next
            ' The first row opens with "{" and every later row with ",{", so separators come out
            ' right without trimming. With two rows and one column A the output is
            ' {"A":"1"},{"A":"2"}.
            Dim sRows As String = "{"
            Dim sb As New System.Text.StringBuilder()
            Dim sep As String
            While rdr.Read()
                sep = String.Empty
                Dim rowValues As Object() = New Object(colCount) {}
                ' GetValues fills the array in column order. DBNull values become empty strings
                ' through ToString. Each value has My.Resources.tirnak replaced by a single quote
                ' before it is placed between double quotes.
                rdr.GetValues(rowValues)
                sb.Append(sRows)
                For i As Integer = 0 To colCount
                    sb.AppendFormat("{0}""{1}"":""{2}""", sep, colNames(i).ToString(), Replace(rowValues(i).ToString(), My.Resources.tirnak, "'"))
                    sep = ","
                Next
                sb.Append("}")
                sRows = ",{"
            End While
            Return sb.ToString()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each row is serialized as a dictionary from column name to value, and the outer array
    ''' brackets are then removed. Two rows with an ID column give {"ID":"1"},{"ID":"2"}. An empty
    ''' table serializes to "[]": Mid from position 2 leaves "]" and TrimEnd removes it, so an empty
    ''' table yields "". girisyukleme and serilotyukleme test for exactly that empty string to
    ''' detect no rows.
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal dt As DataTable) As String
        Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer()
        ' The limit is raised to nearly Int32.MaxValue because Serialize throws once the output
        ' passes MaxJsonLength. The default is far lower, and the slip list from girisyukleme
        ' carries a whole HTML table in each DETAY value.
        jsSerializer.MaxJsonLength = Int32.MaxValue - 3
        Dim rowsList As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        For Each dr As DataRow In dt.Rows
            Dim row As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            For Each dc As DataColumn In dt.Columns
                row.Add(dc.ColumnName, dr(dc))
            Next
            rowsList.Add(row)
        Next
        ' A non-empty result always ends in "}]", so TrimEnd removes only the array bracket and
        ' leaves the closing brace of the last object.
        Return Mid(jsSerializer.Serialize(rowsList), 2).TrimEnd("]"c)
    End Function

    ''' <summary>
    ''' Counts the DEPOTRANSFIS rows whose ONAY is 1, 2 or 3 by reading each row, which is the same
    ''' set girisyukleme starts from. No per-user permission filter is applied here, so the count
    ''' can be higher than the number of slips girisyukleme shows to a given user. The Integer is
    ''' converted to the declared String return type.
    ''' </summary>
    <WebMethod()>
    Public Shared Function onaybekleyenyukleme(ByVal sesref As String) As String
        Dim sqlcon As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        Dim kayitsayisi As Integer = 0
        sqlcmd.Connection = sqlcon
        sqlcmd.CommandText = "Select * FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3)"
        sqlrd = sqlcmd.ExecuteReader()
        Do While sqlrd.Read()
            kayitsayisi += 1
        Loop
        sqlrd.Close()
        sqlcon.Close()
        Return kayitsayisi
    End Function

    ''' <summary>
    ''' Returns "&lt;cok&gt;" followed by JSON for the slips awaiting approval that the user may
    ''' see. Each slip carries its line table as HTML in DETAY, its approval rights in LOCK and a
    ''' warning marker in ERR. The method returns "&lt;err&gt;" plus the message on an exception
    ''' inside the main block, and "" when no slip is visible. The steps are: read the user's
    ''' location lists from DEPOUSER, filter the pending slips against them, then check every kept
    ''' slip's lines against lot movements in the other catalog.
    ''' </summary>
    <WebMethod()>
    Public Shared Function girisyukleme(ByVal userid As String) As String
        ' Four connections are needed because readers nest. sqlcon1 keeps the line reader open
        ' while sqlcon11 reads that line's lots, and for each lot sqlcon and sqlcon111 run further
        ' readers. A SqlConnection allows only one open reader at a time unless multiple active
        ' result sets are enabled, which these connection strings do not do, so sharing a
        ' connection would throw.
        Dim sqlcon As New SqlConnection
        Dim sqlcon1 As New SqlConnection
        Dim sqlcon11 As New SqlConnection
        Dim sqlcon111 As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlogocmd As New SqlCommand
        Dim sqlcmd1 As New SqlCommand
        Dim sqlcmd11 As New SqlCommand
        Dim sqlcmd111 As New SqlCommand
        Dim rddetaylslot As SqlDataReader
        Dim rdlogokayitmiktar As SqlDataReader
        Dim rdrstkayitmiktar As SqlDataReader


        Dim tumtext As String = ""
        Dim detaytext As String = ""
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            sqlogocmd.Connection = sqlcon
            ' SET DATEFORMAT is a session setting, so it has to be sent separately on each
            ' connection. It makes SQL Server read date strings as day-month-year on that
            ' connection only.
            sqlogocmd.CommandText = "Set DateFormat dmy"
            sqlogocmd.ExecuteNonQuery()
        End If
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        If sqlcon1.State = ConnectionState.Open Then
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Set DateFormat dmy"
            sqlcmd1.ExecuteNonQuery()
        End If

        sqlcon11.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon11.Open()
        If sqlcon11.State = ConnectionState.Open Then
            sqlcmd11.Connection = sqlcon11
            sqlcmd11.CommandText = "Set DateFormat dmy"
            sqlcmd11.ExecuteNonQuery()
        End If

        sqlcon111.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon111.Open()
        If sqlcon111.State = ConnectionState.Open Then
            sqlcmd111.Connection = sqlcon111
            sqlcmd111.CommandText = "Set DateFormat dmy"
            sqlcmd111.ExecuteNonQuery()
        End If

        ' fisler is the result table. Every column is a string with default "", so each JSON
        ' object has the same keys, and a row from NewRow starts with empty text in every column.
        Dim fisler As New DataTable
        fisler.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("ISL", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("TARIH", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("SAAT", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("FISNO", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("CRKOD", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("CARI", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("GISYERI", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("GAMBAR", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("CISYERI", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("CAMBAR", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("KULREF", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("KUL", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("TED", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("TAL", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("ACK", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("ONAY", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("DETAY", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("LOCK", Type.GetType("System.String")).DefaultValue = ""
        ' ERR stays "" unless at least one line of the slip ends up with warning text, in which
        ' case it becomes "1".
        fisler.Columns.Add("ERR", Type.GetType("System.String")).DefaultValue = ""

        ' These hold the user's location lists from DEPOUSER. The TLCIKGY and TLGIRGY lists decide
        ' which slips are listed, and the TLCIKOY and TLGIROY lists set LOCK. Each list is a
        ' string of isyeri_ambar pairs searched with InStr for "-isyeri_ambar-". For example,
        ' "-1_0-2_3-" matches business place 1 with warehouse 0 and business place 2 with
        ' warehouse 3, because neighbouring pairs share a hyphen.
        Dim kullcikisgy As String = ""
        Dim kullgirisgy As String = ""
        Dim kullcikisoy As String = ""
        Dim kullgirisoy As String = ""

        sqlcmd1.Connection = sqlcon1
        sqlcmd1.CommandText = "Select * FROM DEPOUSER WHERE REF=@ref"
        sqlcmd1.Parameters.Clear()
        ' A null userid is bound as "". If no DEPOUSER row matches, all four lists stay empty,
        ' InStr never finds a pair, and the result contains no slips. If several rows match, the
        ' last one read wins.
        sqlcmd1.Parameters.AddWithValue("@ref", If(userid, ""))
        sqlrd = sqlcmd1.ExecuteReader()
        Do While sqlrd.Read()
            kullcikisgy = sqlrd.Item("TLCIKGY")
            kullgirisgy = sqlrd.Item("TLGIRGY")
            kullcikisoy = sqlrd.Item("TLCIKOY")
            kullgirisoy = sqlrd.Item("TLGIROY")
        Loop
        sqlrd.Close()

        ' These are filled per slip with the numeric first part of each location field and then
        ' used to build the search strings.
        Dim rstgirisisyeri As Integer = 0
        Dim rstgirisambar As Integer = 0
        Dim rstcikisisyeri As Integer = 0
        Dim rstcikisambar As Integer = 0

        Try
            sqlcmd1.Connection = sqlcon1
            ' ISL='RST' and DETAY='' are constants produced by the query, so every row carries
            ' them. ORDER BY TARIH ASC puts the oldest slip first, and that order is kept in the
            ' returned JSON.
            sqlcmd1.CommandText = "Select ID, ISL='RST', FISNO, GISYERI, GAMBAR, CISYERI, CAMBAR, KULREF, KUL, DETAY='', TARIH, CRKOD, CARI,TED,TAL,ACK,ONAY FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3) ORDER BY TARIH ASC"
            sqlcmd1.Parameters.Clear()

            sqlrd = sqlcmd1.ExecuteReader()
            Do While sqlrd.Read()
                ' Each location field is stored as text whose part before the first comma is the
                ' number, so "2,Name" gives 2. If that part is not numeric, CInt throws and the
                ' Catch returns "<err>" for the whole list.
                rstgirisisyeri = CInt(Split(sqlrd.Item("GISYERI").ToString(), ",")(0))
                rstgirisambar = CInt(Split(sqlrd.Item("GAMBAR").ToString(), ",")(0))
                rstcikisisyeri = CInt(Split(sqlrd.Item("CISYERI").ToString(), ",")(0))
                rstcikisambar = CInt(Split(sqlrd.Item("CAMBAR").ToString(), ",")(0))

                ' A slip is kept when the user's list matches either its exit pair or its entry
                ' pair. For example, if kullcikisgy is "-1_0-" and the slip leaves from business
                ' place 1, warehouse 0, the search string "-1_0-" is found and the slip is kept
                ' whatever its entry side is. VB's Or evaluates both InStr calls.
                If InStr(kullcikisgy, "-" & rstcikisisyeri & "_" & rstcikisambar & "-") > 0 Or InStr(kullgirisgy, "-" & rstgirisisyeri & "_" & rstgirisambar & "-") > 0 Then
                    Dim fis As DataRow
                    fis = fisler.NewRow
                    fis("ID") = sqlrd.Item("ID").ToString()
                    fis("ISL") = sqlrd.Item("ISL").ToString()
                    ' TARIH is split into a display date, day.month.year, and SAAT, hour:minute,
                    ' with each part at least two digits. Year.ToString("00") leaves a four-digit
                    ' year unchanged.
                    fis("TARIH") = CDate(sqlrd.Item("TARIH")).Day.ToString("00") & "." & CDate(sqlrd.Item("TARIH")).Month.ToString("00") & "." & CDate(sqlrd.Item("TARIH")).Year.ToString("00")
                    fis("SAAT") = CDate(sqlrd.Item("TARIH")).Hour.ToString("00") & ":" & CDate(sqlrd.Item("TARIH")).Minute.ToString("00")
                    fis("FISNO") = sqlrd.Item("FISNO").ToString()
                    fis("CRKOD") = sqlrd.Item("CRKOD").ToString()
                    fis("CARI") = sqlrd.Item("CARI").ToString()
                    fis("GISYERI") = sqlrd.Item("GISYERI").ToString()
                    fis("GAMBAR") = sqlrd.Item("GAMBAR").ToString()
                    fis("CISYERI") = sqlrd.Item("CISYERI").ToString()
                    fis("CAMBAR") = sqlrd.Item("CAMBAR").ToString()
                    fis("KULREF") = sqlrd.Item("KULREF").ToString()
                    fis("KUL") = sqlrd.Item("KUL").ToString()
                    fis("TED") = sqlrd.Item("TED").ToString()
                    fis("TAL") = sqlrd.Item("TAL").ToString()
                    fis("ACK") = sqlrd.Item("ACK").ToString()
                    fis("DETAY") = sqlrd.Item("DETAY").ToString()
                    fis("ONAY") = sqlrd.Item("ONAY").ToString()
                    ' LOCK starts at "0": the user may see the slip but approve neither side. The
                    ' three checks below run in order and each can overwrite the previous one.
                    ' Exit rights alone give "1", entry rights alone give "2", and holding both
                    ' makes the last check set "3".
                    fis("LOCK") = "0"
                    fis("ERR") = ""
                    'cikis onaylanabilir mi?
                    If InStr(kullcikisoy, "-" & rstcikisisyeri & "_" & rstcikisambar & "-") > 0 Then
                        fis("LOCK") = "1"
                    End If
                    'giris onaylanabilir mi?
                    If InStr(kullgirisoy, "-" & rstgirisisyeri & "_" & rstgirisambar & "-") > 0 Then
                        fis("LOCK") = "2"
                    End If
                    'hem giris hem cikis onaylanabilir mi?
                    If InStr(kullcikisoy, "-" & rstcikisisyeri & "_" & rstcikisambar & "-") > 0 And InStr(kullgirisoy, "-" & rstgirisisyeri & "_" & rstgirisambar & "-") > 0 Then
                        fis("LOCK") = "3"
                    End If
                    fisler.Rows.Add(fis)

                End If
            Loop
            sqlrd.Close()

            ' The lines are read in a second pass because the slip reader on sqlcon1 has to be
            ' closed before the same connection can run the line query.
            For i = 0 To fisler.Rows.Count - 1
                If fisler.Rows(i)("ISL") = "RST" Then
                    ' The header declares seven columns. Each data row below fills them in order:
                    ' code, name, unit, quantity, action button, delete button and warning text.
                    detaytext = "<table class=""table table-striped table-bordered display table-hover dataTableSylechild"">" _
        & "<thead>" _
        & "<tr style=""background-color: #CCCCCC;"">" _
        & "<th style=""width:300px"">Kodu</th>" _
        & "<th style=""width:300px"">Cinsi</th>" _
        & "<th style=""width:100px"">Birim</th>" _
        & "<th style=""width:100px"">Miktar</th>" _
        & "<th style=""width:100px"">İşlem</th>" _
        & "<th style=""width:100px"">Sil</th>" _
        & "<th style=""width:200px""></th>" _
        & "</tr>" _
        & "</thead>" _
        & "<tbody> "
                    sqlcmd1.Connection = sqlcon1
                    ' For each line, SRMIKTAR totals the lot and serial quantities already
                    ' recorded in DEPOSERILOT for that line, or 0 if there are none. AMBAR is the
                    ' CAMBAR of the slip that owns the line, and a NULL MIKTAR is read as 1.
                    sqlcmd1.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE, SRMIKTAR=(SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSERILOT WHERE DTRANSREF=ITEM.ID), AMBAR=(Select CAMBAR FROM DEPOTRANSFIS WHERE ID=ITEM.FISREF) FROM DEPOTRANS ITEM WHERE ITEM.FISREF=@fisref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@fisref", fisler.Rows(i)("ID"))

                    sqlrd = sqlcmd1.ExecuteReader()
                    Do While sqlrd.Read()
                        Dim miktarotext As String = ""
                        Dim silbuton As String = ""
                        Dim hatatext As String = ""
                        Dim kullanilabilirmiktar As Double = 0.0
                        ' These are declared inside the loop, so they reset for every line.
                        ' Assigning 0 to the String lotreflogo stores "0".
                        Dim lotreflogo As String = 0
                        Dim satirrengi As String = ""

                        ' Button values pack fields separated by hyphens. The action button's
                        ' order, ID-TRACKTYPE-LOGICALREF-BIRIMREF-AMBAR-, matches the parameter
                        ' order of serilotyukleme and miktaryukleme: depotransref, tracktype,
                        ' itemref, birimref, ambarno. The delete button carries only the line ID,
                        ' the key satirsil deletes by.
                        silbuton = "<button type='button' id='deletebuton' value='" & sqlrd.Item("ID") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-trash'> Sil</span></button>"
                        ' Lines whose TRACKTYPE is neither "1" nor "2" keep this quantity-update
                        ' button. Tracked lines have it replaced just below.
                        miktarotext = "<button type='button' id='miktarsecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-info' style='width: 100%; height: 30px;'><span  class='fa fa-check'> Miktar Güncelle</span></button>"

                        ' TRACKTYPE "1" gets a Lot button and "2" a Seri button. Both use the id
                        ' lotnosecbuton, so only the label tells them apart.
                        If sqlrd.Item("TRACKTYPE") = "1" Then
                            miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-success' style='width: 100%; height: 30px;'><span  class='fa fa-check'> Lot</span></button>"
                        End If
                        If sqlrd.Item("TRACKTYPE") = "2" Then
                            miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-success' style='width: 100%; height: 30px;'><span  class='fa fa-check'> Seri</span></button>"
                        End If

                        ' When the recorded lot total equals the line quantity the button stays
                        ' green. The checks below can still turn it red.
                        If CDbl(sqlrd.Item("MIKTAR")) = CDbl(sqlrd.Item("SRMIKTAR")) Then
                            If sqlrd.Item("TRACKTYPE") = "1" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-success' style='width: 100%; height: 30px;'><span  class='fa fa-check'> Lot</span></button>"
                            End If
                            If sqlrd.Item("TRACKTYPE") = "2" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-success' style='width: 100%; height: 30px;'><span  class='fa fa-check'> Seri</span></button>"
                            End If

                        End If

                        ' The order of checks matters because each later failing check overwrites
                        ' hatatext, satirrengi and the button. For a tracked line with MIKTAR 0
                        ' and SRMIKTAR 0, the first check sets "Transfer Miktarı Yetersiz." and
                        ' the next one replaces it with "Rst Seri/Lot Miktarı Yetersiz.".
                        If CDbl(sqlrd.Item("MIKTAR")) <= 0 Then
                            hatatext = "Transfer Miktarı Yetersiz. "
                            satirrengi = "style='color: #FF0000'"
                            If sqlrd.Item("TRACKTYPE") = "1" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Lot</span></button>"
                            End If
                            If sqlrd.Item("TRACKTYPE") = "2" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Seri</span></button>"
                            End If

                        End If

                        ' The warning text is set only for tracked lines, so an untracked line
                        ' with SRMIKTAR 0 is not flagged by this check.
                        If CDbl(sqlrd.Item("SRMIKTAR")) <= 0 Then
                            If sqlrd.Item("TRACKTYPE") = "1" Or sqlrd.Item("TRACKTYPE") = "2" Then
                                hatatext = "Rst Seri/Lot Miktarı Yetersiz. "
                                satirrengi = "style='color: #FF0000'"
                            End If

                            If sqlrd.Item("TRACKTYPE") = "1" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Lot</span></button>"
                            End If
                            If sqlrd.Item("TRACKTYPE") = "2" Then
                                miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Seri</span></button>"
                            End If

                        End If

                        sqlcmd11.Connection = sqlcon11
                        ' For each lot recorded on the line, the recorded quantity is compared
                        ' with what the other catalog still has free for that lot.
                        sqlcmd11.CommandText = "SELECT ISNULL(SLTRANSREF,'0') AS SLTRANSREF, MIKTAR FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                        sqlcmd11.Parameters.Clear()
                        sqlcmd11.Parameters.AddWithValue("@dtransref", sqlrd.Item("ID"))

                        rddetaylslot = sqlcmd11.ExecuteReader()
                        Do While rddetaylslot.Read()
                            lotreflogo = "0"
                            sqlogocmd.Connection = sqlcon
                            ' The table name is built by concatenating sorgufirmalıdonemlı because
                            ' a table name cannot be a parameter, so only @sltransref is bound.
                            ' WITH(NOLOCK) reads without waiting on locks held by writers.
                            sqlogocmd.CommandText = "SELECT ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR,SLREF FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE TRANS.LOGICALREF = @sltransref"
                            sqlogocmd.Parameters.Clear()
                            sqlogocmd.Parameters.AddWithValue("@sltransref", rddetaylslot.Item("SLTRANSREF"))
                            rdlogokayitmiktar = sqlogocmd.ExecuteReader()
                            Do While rdlogokayitmiktar.Read()
                                ' If no SLTRANS row matches, lotreflogo stays "0" and no REMAMOUNT
                                ' is read for this lot.
                                lotreflogo = rdlogokayitmiktar.Item("SLREF")
                                kullanilabilirmiktar = rdlogokayitmiktar.Item("KMIKTAR")
                            Loop
                            rdlogokayitmiktar.Close()

                            sqlcmd111.Connection = sqlcon111
                            ' This sums the DEPOSERILOT quantities recorded for the same lot
                            ' number (SLREF) whose exit or entry is still unposted, across all
                            ' lines and slips, and the total is subtracted from REMAMOUNT. For
                            ' example, with REMAMOUNT 10 and a pending total of 4, 6 is available,
                            ' and a lot row of 7 gets the warning.
                            sqlcmd111.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSERILOT WHERE SLREF=@slref AND (OUTLFISREF='0' OR INLFISREF='0')"
                            sqlcmd111.Parameters.Clear()
                            sqlcmd111.Parameters.AddWithValue("@slref", lotreflogo)

                            rdrstkayitmiktar = sqlcmd111.ExecuteReader()
                            Do While rdrstkayitmiktar.Read()
                                ' SUM wrapped in ISNULL always returns exactly one row, so this
                                ' loop runs once and subtracts 0 when nothing is pending.
                                kullanilabilirmiktar = kullanilabilirmiktar - CDbl(rdrstkayitmiktar.Item("MIKTAR"))
                            Loop
                            rdrstkayitmiktar.Close()

                            'logodaki kullanılabilir miktar, bu satırın seri/lot miktarıyla kıyaslanıyor.
                            If kullanilabilirmiktar < CDbl(rddetaylslot.Item("MIKTAR")) Then
                                If sqlrd.Item("TRACKTYPE") = "1" Then
                                    miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Lot</span></button>"
                                    hatatext = "Logo Seri/Lot Miktarı Yetersiz. "
                                    satirrengi = "style='color: #FF0000'"
                                End If

                                If sqlrd.Item("TRACKTYPE") = "2" Then
                                    miktarotext = "<button type='button' id='lotnosecbuton' value='" & sqlrd.Item("ID") & "-" & sqlrd.Item("TRACKTYPE") & "-" & sqlrd.Item("LOGICALREF") & "-" & sqlrd.Item("BIRIMREF") & "-" & sqlrd.Item("AMBAR") & "-" & "' class='btn btn-danger' style='width: 100%; height: 30px;'><span  class='fa fa-remove'> Seri</span></button>"
                                    hatatext = "Logo Seri/Lot Miktarı Yetersiz. "
                                    satirrengi = "style='color: #FF0000'"
                                End If

                                ' Exit Do leaves the lot loop at the first lot that is short, so
                                ' later lots of the line are not checked. The reader is still
                                ' closed because execution continues after Loop.
                                Exit Do
                            End If

                        Loop
                        rddetaylslot.Close()

                        ' CODE, NAME and BIRIM are HTML-encoded so that markup characters in item
                        ' text show literally. The same satirrengi attribute goes on every cell of
                        ' the row.
                        detaytext &= "<tr style=""background-color: #FFFFFF;""><td " & satirrengi & ">" & HttpUtility.HtmlEncode(sqlrd.Item("CODE")) & "</td><td " & satirrengi & ">" & HttpUtility.HtmlEncode(sqlrd.Item("NAME")) & "</td><td " & satirrengi & ">" & HttpUtility.HtmlEncode(sqlrd.Item("BIRIM")) & "</td><td " & satirrengi & ">" & sqlrd.Item("MIKTAR") & "</td><td " & satirrengi & ">" & miktarotext & "</td><td " & satirrengi & ">" & silbuton & "</td><td " & satirrengi & ">" & hatatext & "</td></tr>"

                        If hatatext <> "" Then
                            ' One warning on any line marks the whole slip with ERR "1". Nothing
                            ' sets it back to "" for that slip.
                            fisler.Rows(i)("ERR") = "1"
                        End If
                    Loop
                    sqlrd.Close()
                    detaytext = detaytext & "</tbody></table>"

                    ' DETAY holds the finished HTML table, so each slip's JSON object carries its
                    ' line markup ready to display.
                    fisler.Rows(i)("DETAY") = detaytext
                End If

            Next
        Catch
            ' Any exception in the block closes all four connections and returns "<err>" with the
            ' message, and the partly built table is discarded.
            sqlcon.Close()
            sqlcon1.Close()
            sqlcon11.Close()
            sqlcon111.Close()
            Return "<err>" & Err.Description
        End Try

        fisler.AcceptChanges()
        tumtext = DataTableToJson(fisler)

        sqlcon.Close()
        sqlcon1.Close()
        sqlcon11.Close()
        sqlcon111.Close()

        ' DataTableToJson returns "" for an empty table, so when no slip is visible to the user
        ' the result is "" rather than "<cok>".
        If tumtext <> "" Then
            Return "<cok>" & tumtext
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Lists lot movements (tracktype "1") or serial movements ("2") of the item in the given
    ''' warehouse that are not cancelled, have status 0, are dated up to today and have IOCODE 1 or
    ''' 2. Each row gets three amounts: TMIKTAR, the quantity this line has already recorded;
    ''' RMIKTAR, the unposted quantity reserved for the lot number; and KMIKTAR, the remaining
    ''' amount minus that reservation. The result is "&lt;cok&gt;" plus JSON, "&lt;serierr&gt;" when
    ''' no movement matches, or "&lt;err&gt;" on an exception.
    ''' </summary>
    <WebMethod()>
    Public Shared Function serilotyukleme(ByVal depotransref As String, ByVal tracktype As String, ByVal itemref As String, ByVal birimref As String, ByVal ambarno As String) As String

        Dim sqlcon As New SqlConnection
        Dim sqlcon1 As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd1 As New SqlCommand

        Dim sltranstext As String = ""
        Dim uyaritext As String = ""

        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlcon
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        If sqlcon1.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlcon1
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If

        ' The columns are declared in advance as String with defaults. Load then fills the
        ' matching columns from the reader and adds SLREF, which the query returns but the table
        ' did not declare.
        Dim loadtable As New DataTable


        loadtable.Columns.Add("SLTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        loadtable.Columns.Add("DTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        loadtable.Columns.Add("EXPDATE", Type.GetType("System.String")).DefaultValue = ""
        loadtable.Columns.Add("SERILOTNOCODE", Type.GetType("System.String")).DefaultValue = ""
        loadtable.Columns.Add("KMIKTAR", Type.GetType("System.String")).DefaultValue = "0" 'logodakı kullanılabilir miktar
        loadtable.Columns.Add("RMIKTAR", Type.GetType("System.String")).DefaultValue = "0" 'rsttakı kayıtlı miktar
        loadtable.Columns.Add("TMIKTAR", Type.GetType("System.String")).DefaultValue = "0" 'bu işlemde kullanılacak miktar
        loadtable.Columns.Add("TIP", Type.GetType("System.String")).DefaultValue = "0"
        loadtable.Columns.Add("ITEMREF", Type.GetType("System.String")).DefaultValue = "0"

        Try
            Dim girisambar As Integer = 0
            Dim girisisyeri As Integer = 0
            ' In the button value that girisyukleme builds, this is the slip's CAMBAR text, so
            ' "4,Name" gives warehouse 4. An empty value leaves 0.
            If ambarno <> "" Then
                girisambar = CInt(Split(ambarno, ",")(0))
            End If

            sqlcmd.Connection = sqlcon
            ' Each query yields one SLTRANS row per movement. The constants TIP, TMIKTAR and
            ' DTRANSREF fill the declared columns, and SERILOTNOCODE comes from a subquery on the
            ' matching _SERILOTN row.
            If tracktype = "1" Then
                'kayit tipi lot kontrolü
                sqlcmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='1', TMIKTAR='0', TRANS.SLREF AS SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 1) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND (TRANS.INVENNO = @ambar) AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND (TRANS.DATE_ <= @tarih) AND (TRANS.IOCODE IN (1,2))"
            End If
            If tracktype = "2" Then
                'kayit tipi seri kontrolü
                sqlcmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='2', TMIKTAR='0', TRANS.SLREF AS SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 2) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND (TRANS.INVENNO = @ambar) AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND (TRANS.DATE_ <= @tarih) AND (TRANS.IOCODE IN (1,2))"
            End If
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@itemref", If(itemref, ""))
            sqlcmd.Parameters.AddWithValue("@ambar", girisambar)
            ' The bound value is today's date at midnight, so the filter keeps movements dated up
            ' to today.
            sqlcmd.Parameters.AddWithValue("@tarih", Date.Now.Date)
            sqlrd = sqlcmd.ExecuteReader()
            loadtable.Load(sqlrd)
            sqlrd.Close()
            ' The main reader is closed before this loop, so both per-row queries can run on
            ' sqlcon1 one after the other.
            For i = 0 To loadtable.Rows.Count - 1
                '## rstdeki mevcut kayıt miktarı çekiliyor
                sqlcmd1.Connection = sqlcon1
                sqlcmd1.CommandText = "SELECT ISNULL(MIKTAR,'0') AS MIKTAR  FROM DEPOSERILOT WHERE DTRANSREF=@dtransref AND SLTRANSREF=@sltransref"
                sqlcmd1.Parameters.Clear()
                sqlcmd1.Parameters.AddWithValue("@dtransref", If(depotransref, ""))
                sqlcmd1.Parameters.AddWithValue("@sltransref", loadtable.Rows(i)("SLTRANSREF"))
                sqlrd = sqlcmd1.ExecuteReader()
                Do While sqlrd.Read()
                    ' If this line has no record for the movement, TMIKTAR keeps its default "0".
                    ' rakamvn turns a comma-decimal string into a dot-decimal one.
                    loadtable.Rows(i)("TMIKTAR") = rakamvn(sqlrd.Item("MIKTAR"))
                Loop
                sqlrd.Close()
                ' Every row is stamped with the requested line ID, so the client can send it back
                ' unchanged through serilotkaydet.
                loadtable.Rows(i)("DTRANSREF") = depotransref

                '## rst dışındaki kullanılacak miktar
                sqlcmd1.Connection = sqlcon1
                sqlcmd1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSERILOT WHERE SLREF=@slref AND (OUTLFISREF='0' OR INLFISREF='0')"
                sqlcmd1.Parameters.Clear()
                sqlcmd1.Parameters.AddWithValue("@slref", loadtable.Rows(i)("SLREF"))

                sqlrd = sqlcmd1.ExecuteReader()
                Do While sqlrd.Read()
                    ' The pending sum covers every unposted record of the lot number, including
                    ' any record this line already holds.
                    loadtable.Rows(i)("RMIKTAR") = rakamvn(sqlrd.Item("MIKTAR"))
                Loop
                sqlrd.Close()
                '## logodaki miktardan diğerlerinin düşülmesi
                loadtable.Rows(i)("KMIKTAR") = CDbl(loadtable.Rows(i)("KMIKTAR")) - CDbl(loadtable.Rows(i)("RMIKTAR"))
            Next
            loadtable.AcceptChanges()
            sltranstext = DataTableToJson(loadtable)

            sqlcon.Close()
            sqlcon1.Close()
            If sltranstext <> "" Then
                Return "<cok>" & sltranstext
            Else
                Return "<serierr>Seri/Lot Giriş Haraketi Bulunamadı."
            End If
        Catch
            sqlcon.Close()
            sqlcon1.Close()
            Return "<err>" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Replaces all lot and serial records of a line. It deletes the existing DEPOSERILOT rows for
    ''' DTRANSREF, inserts one row for each entry with a positive quantity, and sets
    ''' DEPOTRANS.MIKTAR to the running sum. Entries are comma-separated, each as
    ''' sltransref&lt;&gt;dtransref&lt;&gt;quantity&lt;&gt;ofmiktar&lt;&gt;itemref&lt;&gt;slref&lt;&gt;serilotcode.
    ''' The method returns "ok" or "&lt;err&gt;". It does not load settings itself, so
    ''' sqlserveradial must already have been filled by an earlier call in the same application
    ''' domain.
    ''' </summary>
    <WebMethod()>
    Public Shared Function serilotkaydet(DTRANSREF As String, datatex As String) As String
        Dim sqlcon1 As New SqlConnection
        Dim sqlcmd As New SqlCommand

        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()

        Try

            sqlcmd.Connection = sqlcon1
            sqlcmd.CommandText = "DELETE FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@dtransref", If(DTRANSREF, ""))
            sqlcmd.ExecuteNonQuery()
            ' The list itself is separated by commas, so quantities have to arrive with a dot as
            ' decimal separator. The dot is turned into a comma for local handling, and rakamvn
            ' turns it back before the value reaches SQL: "2.5" becomes "2,5" and then "2.5"
            ' again.
            Dim dataarray() As String = datatex.Split(",")
            Dim tablolist As List(Of String) = dataarray.ToList()
            Dim sltransref As String = ""
            Dim satirdtransref As String = ""
            Dim tmiktar As String = "0"
            Dim ofmiktar As String = ""
            Dim itemref As String = ""
            Dim slrefref As String = ""
            Dim serilotcode As String = ""
            Dim dtransmiktar As Double = 0
            For i = 0 To tablolist.Count - 1
                ' Each field is found by splitting the entry again. An entry with fewer than seven
                ' fields throws an index exception, and the Catch returns "<err>" after the delete
                ' above has already run.
                sltransref = Split(tablolist(i), "<>")(0)
                satirdtransref = Split(tablolist(i), "<>")(1)
                tmiktar = Replace(Split(tablolist(i), "<>")(2), ".", ",")
                ofmiktar = Split(tablolist(i), "<>")(3)
                itemref = Split(tablolist(i), "<>")(4)
                slrefref = Split(tablolist(i), "<>")(5)
                serilotcode = Split(tablolist(i), "<>")(6)

                ' Entries with zero or negative quantity are dropped, so sending 0 for a lot
                ' removes it from the line.
                If tmiktar > 0 Then
                    sqlcmd.Connection = sqlcon1
                    ' The INSERT has no column list, so the order of values must match the table's
                    ' column order exactly.
                    sqlcmd.CommandText = "INSERT INTO DEPOSERILOT VALUES(@sltransref,@dtransref,@ofmiktar,@serilotcode,@miktar,@itemref,@slref,'0','0')"
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@sltransref", sltransref)
                    sqlcmd.Parameters.AddWithValue("@dtransref", satirdtransref)
                    sqlcmd.Parameters.AddWithValue("@ofmiktar", ofmiktar)
                    sqlcmd.Parameters.AddWithValue("@serilotcode", serilotcode)
                    sqlcmd.Parameters.AddWithValue("@miktar", rakamvn(tmiktar))
                    sqlcmd.Parameters.AddWithValue("@itemref", itemref)
                    sqlcmd.Parameters.AddWithValue("@slref", slrefref)
                    sqlcmd.ExecuteNonQuery()
                    ' dtransmiktar adds up across entries, and each UPDATE writes the total so
                    ' far. Entries of 3 and then 2 leave MIKTAR at 3 and then 5. The UPDATE is
                    ' keyed on the line ID taken from each entry.
                    dtransmiktar = dtransmiktar + tmiktar
                    sqlcmd.Connection = sqlcon1
                    sqlcmd.CommandText = "UPDATE DEPOTRANS SET MIKTAR=@miktar  WHERE ID=@id"
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@miktar", rakamvn(dtransmiktar))
                    sqlcmd.Parameters.AddWithValue("@id", satirdtransref)
                    sqlcmd.ExecuteNonQuery()
                End If
            Next
        Catch
            sqlcon1.Close()
            Return "<err>" & Err.Description
        End Try
        sqlcon1.Close()
        Return "ok"
    End Function
    ''' <summary>
    ''' Returns "&lt;cok&gt;" plus the line's MIKTAR as text. A NULL value gives "0" through ISNULL,
    ''' and a missing row leaves the initial "0". Only depotransref reaches the query.
    ''' </summary>
    <WebMethod()>
    Public Shared Function miktaryukleme(ByVal depotransref As String, ByVal tracktype As String, ByVal itemref As String, ByVal birimref As String, ByVal ambarno As String) As String

        Dim sqlcon As New SqlConnection
        Dim sqlcon1 As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd1 As New SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        If sqlcon1.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlcon1
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If
        Dim istiprowtext As String = "0"

        Try
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "SELECT ISNULL(MIKTAR,'0') AS MIKTAR  FROM DEPOTRANS WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@id", If(depotransref, ""))
            sqlrd = sqlcmd1.ExecuteReader()
            Do While sqlrd.Read()
                istiprowtext = sqlrd.Item("MIKTAR").ToString()
            Loop
            sqlrd.Close()
            sqlcon1.Close()
            Return "<cok>" & istiprowtext
        Catch
            sqlcon1.Close()
            Return "<err>" & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Writes miktartex into DEPOTRANS.MIKTAR as given. Unlike serilotkaydet it does not pass the
    ''' value through rakamvn. It relies on the shared settings being loaded already and returns
    ''' "ok" or "&lt;err&gt;".
    ''' </summary>
    <WebMethod()>
    Public Shared Function miktarkaydet(ByVal DTRANSREF As String, ByVal miktartex As String) As String
        Dim sqlcon1 As New SqlConnection
        Dim sqlcmd1 As New SqlCommand
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()

        Dim miktar As String = miktartex
        Try

            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "UPDATE DEPOTRANS SET MIKTAR=@miktar  WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@miktar", If(miktar, ""))
            sqlcmd1.Parameters.AddWithValue("@id", If(DTRANSREF, ""))
            sqlcmd1.ExecuteNonQuery()
        Catch
            sqlcon1.Close()
            Return "<err>" & Err.Description
        End Try
        sqlcon1.Close()
        Return "ok"
    End Function

    ''' <summary>
    ''' Deletes the line by its ID and returns "ok" or "&lt;err&gt;". No delete against DEPOSERILOT
    ''' is issued here. Like the other writers it relies on the shared settings being loaded
    ''' already.
    ''' </summary>
    <WebMethod()>
    Public Shared Function satirsil(ByVal DTRANSREF As String) As String
        Dim sqlcon1 As New SqlConnection
        Dim sqlcmd1 As New SqlCommand
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        Try
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "DELETE FROM DEPOTRANS WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@id", If(DTRANSREF, ""))
            sqlcmd1.ExecuteNonQuery()
        Catch
            sqlcon1.Close()
            Return "<err>" & Err.Description
        End Try
        sqlcon1.Close()
        Return "ok"
    End Function
    ''' <summary>
    ''' EnableSession is set because the method reads HttpContext.Current.Session; the other page
    ''' methods here have no session access. The kulyet argument is overwritten by the session
    ''' value, so what the client sends is ignored. The third character of the session value must be
    ''' "1": "001" passes, while "01" or "000" is rejected. Each comma-separated slip ID then goes
    ''' through TransferYap. One failure does not stop the others, and their messages are joined
    ''' with newlines. An empty selection returns "ok".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function onaylama(ByVal sesref As String, ByVal secilenyukletex As String, ByVal kulyet As String, ByVal onaytip As String) As String
        kulyet = HttpContext.Current.Session("kulyet")
        If Mid(kulyet, 3, 1) <> "1" Then
            Return "<err>Kullanıcı Sayım Yetkisi Bulunamadı."
        End If
        Dim transferreturn As String = ""
        Dim transfererro As String = ""
        Dim transfernok As Integer = 0
        If secilenyukletex <> "" Then
            Dim dataarray() As String = secilenyukletex.Split(",")
            Dim tablolist As List(Of String) = dataarray.ToList()
            For i = 0 To tablolist.Count - 1
                transferreturn = TransferYap(sesref, tablolist(i).ToString(), onaytip)
                If transferreturn <> "ok" Then
                    transfernok = 1
                    transfererro = transfererro & vbNewLine & transferreturn
                End If
            Next
        End If
        If transfernok = 1 Then
            Return "<err>" & transfererro
        Else
            Return "ok"
        End If
    End Function
    ''' <summary>
    ''' Applies one approval step to one slip. It reads the header and lines, computes onaytipayarla
    ''' as ONAY minus onaytip, and writes a stock slip only when that result is "0"; otherwise it
    ''' only marks the lot rows and stores the new ONAY. If Objectkullan returns 1, the work goes to
    ''' objectTransferYap; if it returns 0, the method returns an error; any other value takes the
    ''' direct SQL script path below. It returns "ok", "" when the slip has no lines, or a message
    ''' prefixed with "&lt;err&gt;".
    ''' </summary>
    Public Shared Function TransferYap(ByVal sesref As String, ByVal kayitfisref As String, ByVal onaytip As String) As String
        Dim sqlcon As New SqlConnection
        Dim sqlcon1 As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd1 As New SqlCommand
        Dim serilotlar As New List(Of String)
        Dim tarih As DateTime = Now
        Dim fiscikisambar As String = ""

        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlcon
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        If sqlcon1.State = ConnectionState.Open Then
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Set DateFormat dmy"
            sqlcmd1.ExecuteNonQuery()
        End If
        Try
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Select * FROM DEPOTRANSFIS WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@id", kayitfisref)
            sqlrd = sqlcmd1.ExecuteReader()
            Do While sqlrd.Read()
                fiscikisambar = sqlrd.Item("CAMBAR").ToString()
            Loop
            sqlrd.Close()
        Catch
            sqlcon.Close() : sqlcon1.Close() : Return "<err>ReadFiş:" & Err.Description
        End Try

        Dim fissatirlari As New DataTable
        fissatirlari.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        fissatirlari.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        fissatirlari.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        fissatirlari.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        fissatirlari.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        fissatirlari.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        fissatirlari.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

        sqlcmd1.Connection = sqlcon1
        ' REPLACE turns a comma-decimal MIKTAR into dot notation when it is read, and ISNULL gives
        ' 1 for lines without a quantity.
        sqlcmd1.CommandText = "Select ITEM.ITEMREF As LOGICALREF, ITEM.CODE As CODE, ITEM.NAME As NAME, ITEM.BIRIM As BIRIM, ITEM.BIRIMREF As BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOTRANS ITEM WHERE ITEM.FISREF=@fisref"
        sqlcmd1.Parameters.Clear()
        sqlcmd1.Parameters.AddWithValue("@fisref", kayitfisref)

        sqlrd = sqlcmd1.ExecuteReader()
        fissatirlari.Load(sqlrd)
        sqlrd.Close()

        Dim fisno As String = ""
        Dim girisrefref As Integer = 0
        Dim fiscikisisyeri As String = ""
        Dim fisgirisisyeri As String = ""
        Dim fisgirisambar As String = ""
        Dim fisaciklama As String = ""
        Dim fiscari As String = ""
        Dim fiscariref As String = ""
        Dim fiscariad As String = ""
        Dim fisted As String = ""
        Dim fistal As String = ""
        Dim fistarih As DateTime
        Dim cikissatirref As String = ""
        Dim girissatirref As String = ""
        Dim fisonay As String = ""

        Try
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Select * FROM DEPOTRANSFIS WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@id", kayitfisref)
            sqlrd = sqlcmd1.ExecuteReader()
            Do While sqlrd.Read()
                fisno = sqlrd.Item("FISNO").ToString()
                fiscikisisyeri = sqlrd.Item("CISYERI").ToString()
                fiscikisambar = sqlrd.Item("CAMBAR").ToString()
                fisgirisisyeri = sqlrd.Item("GISYERI").ToString()
                fisgirisambar = sqlrd.Item("GAMBAR").ToString()
                fiscariref = sqlrd.Item("CARIREF").ToString()
                fiscari = sqlrd.Item("CRKOD").ToString()
                fiscariad = sqlrd.Item("CRKOD").ToString() & "-" & sqlrd.Item("CARI").ToString()
                fisted = sqlrd.Item("TED").ToString()
                fistal = sqlrd.Item("TAL").ToString()
                fisaciklama = sqlrd.Item("ACK").ToString()
                fistarih = CDate(sqlrd.Item("TARIH").ToString())
                fisonay = sqlrd.Item("ONAY").ToString()
            Loop
            sqlrd.Close()
        Catch
            sqlcon.Close() : sqlcon1.Close() : Return "<err>ReadFiş:" & Err.Description
        End Try

        ' ONAY "1" accepts only onaytip "1", and ONAY "2" accepts only "2"; any other pairing
        ' returns "ok" without changing anything. ONAY "3" accepts either.
        If fisonay = "1" And onaytip <> "1" Then
            sqlcon.Close() : sqlcon1.Close() : Return "ok"
        ElseIf fisonay = "2" And onaytip <> "2" Then
            sqlcon.Close() : sqlcon1.Close() : Return "ok"
        End If
        Dim onaytipayarla As String = "0"
        ' For example, ONAY "3" with onaytip "1" gives "2": the exit flags are set and ONAY
        ' becomes 2, but no slip is written yet. A later onaytip "2" on ONAY "2" gives "0", and
        ' the slip is written. ONAY "3" with onaytip "3" gives "0" at once.
        onaytipayarla = CStr(CInt(fisonay) - CInt(onaytip))
        ' The ElseIf calls Objectkullan again, so a first result other than 1 leads to a second
        ' call.
        If Objectkullan() = 1 Then
            sqlcon.Close()
            sqlcon1.Close()
            Return objectTransferYap(sesref, fiscikisisyeri, fiscikisambar, fisgirisisyeri, fisgirisambar, CStr(fistarih), fisaciklama, fiscariref, fiscariad, fisted, fistal, kayitfisref, onaytipayarla, onaytip)
        ElseIf Objectkullan() = 0 Then
            sqlcon.Close() : sqlcon1.Close() : Return "<err>Object Bağlantısı Bulunamadı."
        Else
            If fissatirlari.Rows.Count = 0 Then
                sqlcon.Close() : sqlcon1.Close() : Return ""
            End If

            Dim mustamlen As String = ""
            Dim fisscripttext As String = ""
            Dim fisreftext As String = ""
            Dim kullanicitext As String = "1"
            ' The slip, its lines and lots and the marks on the project's rows are kept all or none.
            Dim islem As SqlTransaction = sqlcon.BeginTransaction(), islem1 As SqlTransaction = sqlcon1.BeginTransaction()
            ' A SqlCommand whose connection has a pending local transaction throws unless its
            ' Transaction is set. sqlcmd and sqlcmd1 are reused for every later statement,
            ' including those inside sltransduzelt, so all of them run within islem and islem1.
            sqlcmd.Transaction = islem : sqlcmd1.Transaction = islem1

            Try
                ' The user number is the part of TED before the first hyphen, so "12-Name" gives
                ' "12". If that fails, the fallback is "1".
                kullanicitext = Split(fisted, "-")(0)
            Catch
                kullanicitext = "1"
            End Try

            If onaytipayarla = "0" Then
                'ambar fişi başlığı
                fisscripttext = My.Resources.AMBARFIS.ToString()
                fisscripttext = Replace(fisscripttext, "<VERITABANI>", sqllogoveritabanial)
                fisscripttext = Replace(fisscripttext, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
                fisscripttext = Replace(fisscripttext, "<FISNO>", fisno)
                ' The date comes from tarih, captured when the method started, while SAAT comes
                ' from a fresh Now, so the two can differ by the time taken in between.
                fisscripttext = Replace(fisscripttext, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                fisscripttext = Replace(fisscripttext, "<SAAT>", saathesaplama(Now))
                ' The document number holds at most 30 characters of sesref, and the footnotes are
                ' cut to 50 characters before quoting.
                fisscripttext = Replace(fisscripttext, "<BELGENO>", Mid(sesref, 1, 30))
                fisscripttext = Replace(fisscripttext, "<OZELKOD>", "")
                fisscripttext = Replace(fisscripttext, "<DOKIZNO>", "RST")
                fisscripttext = Replace(fisscripttext, "<CIKISAMBARNO>", Split(fiscikisambar, ",")(0))
                fisscripttext = Replace(fisscripttext, "<CIKISISYERI>", Split(fiscikisisyeri, ",")(0))
                fisscripttext = Replace(fisscripttext, "<CIKISFABRIKANO>", "0")
                fisscripttext = Replace(fisscripttext, "<GIRISAMBARNO>", Split(fisgirisambar, ",")(0))
                fisscripttext = Replace(fisscripttext, "<GIRISISYERI>", Split(fisgirisisyeri, ",")(0))
                fisscripttext = Replace(fisscripttext, "<GIRISFABRIKA>", "0")
                fisscripttext = Replace(fisscripttext, "<KULLANICI>", kullanicitext)
                fisscripttext = Replace(fisscripttext, "<ACIKLAMA1>", sqltirnak(Mid(fisaciklama, 1, 50)))
                fisscripttext = Replace(fisscripttext, "<ACIKLAMA2>", sqltirnak(Mid(fisted, 1, 50)))
                fisscripttext = Replace(fisscripttext, "<ACIKLAMA3>", sqltirnak(Mid(fistal, 1, 50)))
                fisscripttext = Replace(fisscripttext, "<ACIKLAMA4>", "")
                fisscripttext = Replace(fisscripttext, "<CARIREF>", fiscariref)
                fisscripttext = Replace(fisscripttext, "<SATELREF>", "0")
                fisscripttext = Replace(fisscripttext, "<GENEXCTYP>", "3")
                fisscripttext = Replace(fisscripttext, "<LINEEXCTYP>", "0")
                fisscripttext = Replace(fisscripttext, "<GUID>", Guid.NewGuid().ToString())
                sqlcmd.Connection = sqlcon
                sqlcmd.CommandText = fisscripttext
                sqlcmd.Parameters.Clear()
                Try
                    sqlrd = sqlcmd.ExecuteReader()
                    Do While sqlrd.Read()
                        fisreftext = sqlrd.Item("SCOPE_ID_COLUMN")
                    Loop
                    sqlrd.Close()
                Catch
                    sqlrd.Close()
                    islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Fiş: " & Err.Description
                End Try
                ' An empty reference means the script returned no row. Both transactions are
                ' rolled back, so neither catalog keeps partial data.
                If fisreftext = "" Then
                    islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Fiş:Fiş İşlenmedi"
                End If

                Dim slscoperef As String = ""
                Dim satirno As Integer = 0
                Dim satirscripttext As String = ""
                Dim carpan1 As Double = 1
                Dim carpan2 As Double = 1
                Dim serilotsirano As Integer = 0
                Dim serilotscripttext As String = ""
                Dim satirmiktar As Double = 1
                Dim satiruinfo1 As Double = 0
                Dim satiruinfo2 As Double = 0
                Dim lotma01 As Double = 0
                Dim lotma02 As Double = 0
                Dim lotsm01 As Double = 0
                Dim lotsm02 As Double = 0
                Dim lotrm02 As Double = 0
                Dim lotuinfo01 As Double = 0
                Dim lotuinfo02 As Double = 0
                Dim STTRANSREF As String = ""
                Dim SLTRANSREF As String = ""
                Dim SLREF As String = ""
                Dim sltype As String = ""
                Dim sonkultarih As Date = CDate("21-12-" & Now.Year)
                Dim dtransdetaylot As New List(Of String), dtransdetaylotmiktar As New List(Of Double)

                ' Each DEPOTRANS line becomes an exit line and an entry line, plus an exit
                ' movement and an entry movement for each lot recorded on it.
                For i = 0 To fissatirlari.Rows.Count - 1
                    carpan1 = 1
                    carpan2 = 1

                    'birim için logodan birinci ve ikinci çarpan alınıyor
                    sqlcmd.Connection = sqlcon
                    ' ISNULL takes the item's own conversion factors and falls back to those of
                    ' the unit set line. If the unit has no row at all, both factors stay 1.
                    sqlcmd.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF=@itemref) WHERE UNIT.LOGICALREF=@birimref"
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@itemref", fissatirlari.Rows(i)("LOGICALREF"))
                    sqlcmd.Parameters.AddWithValue("@birimref", fissatirlari.Rows(i)("BIRIMREF"))

                    sqlrd = sqlcmd.ExecuteReader()
                    Do While sqlrd.Read()
                        carpan1 = sqlrd.Item("ITMUCONVFACT1")
                        carpan2 = sqlrd.Item("ITMUCONVFACT2")
                    Loop
                    sqlrd.Close()

                    ' With MIKTAR 6, carpan1 2 and carpan2 1: a lot line (TRACKTYPE 1) has
                    ' quantity 6 with UINFO 6 and 3; a serial line (TRACKTYPE 2) has quantity 12
                    ' with UINFO 2 and 1; an untracked line has quantity 6 with UINFO 2 and 1.
                    If fissatirlari.Rows(i)("TRACKTYPE") = "1" Then
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo1 = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo2 = CDbl(fissatirlari.Rows(i)("MIKTAR")) / carpan1 * carpan2
                    ElseIf fissatirlari.Rows(i)("TRACKTYPE") = "2" Then
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR")) * carpan1 / carpan2
                        satiruinfo1 = carpan1
                        satiruinfo2 = carpan2
                    Else
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo1 = carpan1
                        satiruinfo2 = carpan2
                    End If
                    ' satirno is incremented once per item, so the exit line and the entry line
                    ' share the same SIRANO.
                    satirno = satirno + 1

                    'çıkış satırı
                    satirscripttext = My.Resources.AMBARLINE.ToString()
                    satirscripttext = Replace(satirscripttext, "<VERITABANI>", sqllogoveritabanial)
                    satirscripttext = Replace(satirscripttext, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
                    satirscripttext = Replace(satirscripttext, "<STOKREF>", fissatirlari.Rows(i)("LOGICALREF"))
                    satirscripttext = Replace(satirscripttext, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                    satirscripttext = Replace(satirscripttext, "<SAAT>", saathesaplama(Now))
                    ' The exit line uses IOCODE 3. The entry template below uses IOCODE 2 and
                    ' swaps the warehouses, putting the entry warehouse in CIKISAMBAR and the exit
                    ' warehouse in GIRISAMBAR.
                    satirscripttext = Replace(satirscripttext, "<IOCODE>", "3")
                    satirscripttext = Replace(satirscripttext, "<CIKISAMBAR>", Split(fiscikisambar, ",")(0))
                    satirscripttext = Replace(satirscripttext, "<GIRISAMBAR>", Split(fisgirisambar, ",")(0))
                    satirscripttext = Replace(satirscripttext, "<CIKISFABRIKANO>", "0")
                    satirscripttext = Replace(satirscripttext, "<STOKFISREF>", fisreftext)
                    satirscripttext = Replace(satirscripttext, "<MIKTAR>", rakamvn(satirmiktar))
                    satirscripttext = Replace(satirscripttext, "<BIRIMREF>", fissatirlari.Rows(i)("BIRIMREF"))
                    satirscripttext = Replace(satirscripttext, "<BIRIMSETREF>", fissatirlari.Rows(i)("UNITSETREF"))
                    satirscripttext = Replace(satirscripttext, "<UINFO1>", rakamvn(satiruinfo1))
                    satirscripttext = Replace(satirscripttext, "<UINFO2>", rakamvn(satiruinfo2))
                    satirscripttext = Replace(satirscripttext, "<CARIREF>", fiscariref)
                    satirscripttext = Replace(satirscripttext, "<AY>", tarih.Month)
                    satirscripttext = Replace(satirscripttext, "<YIL>", tarih.Year)
                    satirscripttext = Replace(satirscripttext, "<SIRANO>", satirno)
                    satirscripttext = Replace(satirscripttext, "<GUID>", Guid.NewGuid().ToString())
                    sqlcmd.Connection = sqlcon
                    sqlcmd.CommandText = satirscripttext
                    sqlcmd.Parameters.Clear()
                    Try
                        sqlrd = sqlcmd.ExecuteReader()
                        Do While sqlrd.Read()
                            cikissatirref = sqlrd.Item("SCOPE_ID_COLUMN")
                        Loop
                        sqlrd.Close()
                    Catch
                        sqlrd.Close()
                        islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Çıkış: " & Err.Description
                    End Try
                    If cikissatirref = "" Then
                        islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Çıkış: Fiş İşlenmedi"
                    End If

                    'giriş satırı
                    satirscripttext = My.Resources.AMBARLINE.ToString()
                    satirscripttext = Replace(satirscripttext, "<VERITABANI>", sqllogoveritabanial)
                    satirscripttext = Replace(satirscripttext, "<sorgufirmalıdonemlı>", sorgufirmalıdonemlı)
                    satirscripttext = Replace(satirscripttext, "<STOKREF>", fissatirlari.Rows(i)("LOGICALREF"))
                    satirscripttext = Replace(satirscripttext, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                    satirscripttext = Replace(satirscripttext, "<SAAT>", saathesaplama(Now))
                    satirscripttext = Replace(satirscripttext, "<IOCODE>", "2")
                    satirscripttext = Replace(satirscripttext, "<CIKISAMBAR>", Split(fisgirisambar, ",")(0))
                    satirscripttext = Replace(satirscripttext, "<GIRISAMBAR>", Split(fiscikisambar, ",")(0))
                    satirscripttext = Replace(satirscripttext, "<CIKISFABRIKANO>", "0")
                    satirscripttext = Replace(satirscripttext, "<STOKFISREF>", fisreftext)
                    satirscripttext = Replace(satirscripttext, "<MIKTAR>", rakamvn(satirmiktar))
                    satirscripttext = Replace(satirscripttext, "<BIRIMREF>", fissatirlari.Rows(i)("BIRIMREF"))
                    satirscripttext = Replace(satirscripttext, "<BIRIMSETREF>", fissatirlari.Rows(i)("UNITSETREF"))
                    satirscripttext = Replace(satirscripttext, "<UINFO1>", rakamvn(satiruinfo1))
                    satirscripttext = Replace(satirscripttext, "<UINFO2>", rakamvn(satiruinfo2))
                    satirscripttext = Replace(satirscripttext, "<CARIREF>", fiscariref)
                    satirscripttext = Replace(satirscripttext, "<AY>", tarih.Month)
                    satirscripttext = Replace(satirscripttext, "<YIL>", tarih.Year)
                    satirscripttext = Replace(satirscripttext, "<SIRANO>", satirno)
                    satirscripttext = Replace(satirscripttext, "<GUID>", Guid.NewGuid().ToString())
                    sqlcmd.Connection = sqlcon
                    sqlcmd.CommandText = satirscripttext
                    sqlcmd.Parameters.Clear()
                    Try
                        sqlrd = sqlcmd.ExecuteReader()
                        Do While sqlrd.Read()
                            girissatirref = sqlrd.Item("SCOPE_ID_COLUMN")
                        Loop
                        sqlrd.Close()
                    Catch
                        sqlrd.Close()
                        islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Giriş: " & Err.Description
                    End Try
                    If girissatirref = "" Then
                        islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>Giriş: Fiş İşlenmedi"
                    End If

                    ' The lists are cleared for each line. serilotsirano restarts at 1 for every
                    ' line's lots, and the exit and entry movements of the same lot share one
                    ' number.
                    dtransdetaylot.Clear() : dtransdetaylotmiktar.Clear()
                    serilotsirano = 0
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "SELECT * FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(i)("ID"))
                    sqlrd = sqlcmd1.ExecuteReader()
                    Do While sqlrd.Read()
                        dtransdetaylot.Add(sqlrd.Item("SLTRANSREF")) : dtransdetaylotmiktar.Add(sqlrd.Item("MIKTAR"))
                    Loop
                    sqlrd.Close()
                    For j = 0 To dtransdetaylot.Count - 1
                        STTRANSREF = "0"
                        SLTRANSREF = "0"
                        SLREF = "0"
                        lotma01 = 0
                        lotma02 = 0
                        lotsm01 = 0
                        lotsm02 = 0
                        lotrm02 = 0
                        lotuinfo01 = 0
                        lotuinfo02 = 0
                        serilotsirano = serilotsirano + 1
                        sqlcmd.Connection = sqlcon
                        ' Reads the source movement the lot was picked from. Its STTRANSREF,
                        ' SLREF, expiry date and type feed the exit movement, whose INTRANSREF and
                        ' INSLTRANSREF point back to it.
                        sqlcmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@sltransref"
                        sqlcmd.Parameters.Clear()
                        sqlcmd.Parameters.AddWithValue("@sltransref", dtransdetaylot(j).ToString())
                        sqlrd = sqlcmd.ExecuteReader()
                        Do While sqlrd.Read()
                            STTRANSREF = sqlrd.Item("STTRANSREF")
                            SLTRANSREF = sqlrd.Item("LOGICALREF")
                            SLREF = sqlrd.Item("SLREF")
                            sonkultarih = CDate(sqlrd.Item("EXPDATE"))
                            sltype = sqlrd.Item("SLTYPE")
                        Loop
                        sqlrd.Close()
                        ' For a lot of 4 with carpan1 2 and carpan2 1, the exit movement gets
                        ' MAINAMOUNT 2, MIKTAR 4 and REMAMOUNT 0. A serial number always moves as
                        ' 1. Any other SLTYPE leaves every amount at 0.
                        If sltype = "1" Then
                            lotma01 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                            lotma02 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                            lotsm01 = dtransdetaylotmiktar(j)
                            lotsm02 = 0
                            lotrm02 = 0
                            lotuinfo01 = dtransdetaylotmiktar(j)
                            lotuinfo02 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                        ElseIf sltype = "2" Then
                            lotma01 = 1
                            lotma02 = 1
                            lotsm01 = 1
                            lotsm02 = 0
                            lotrm02 = 0
                            lotuinfo01 = 1
                            lotuinfo02 = 1
                        End If

                        'seri/lot çıkış hareketi
                        serilotscripttext = My.Resources.SLTRANS
                        serilotscripttext = Replace(serilotscripttext, "<VERITABANI>", sqllogoveritabanial)
                        serilotscripttext = Replace(serilotscripttext, "<FIRMADONEM>", sorgufirmalıdonemlı)
                        serilotscripttext = Replace(serilotscripttext, "<STFISREF>", fisreftext)
                        serilotscripttext = Replace(serilotscripttext, "<STLINEREF>", cikissatirref)
                        serilotscripttext = Replace(serilotscripttext, "<INTRANSREF>", STTRANSREF)
                        serilotscripttext = Replace(serilotscripttext, "<INSLTRANSREF>", SLTRANSREF)
                        serilotscripttext = Replace(serilotscripttext, "<INSLAMOUNT>", rakamvn(lotma01))
                        serilotscripttext = Replace(serilotscripttext, "<SIRANO>", serilotsirano)
                        serilotscripttext = Replace(serilotscripttext, "<STOKREF>", fissatirlari.Rows(i)("LOGICALREF"))
                        serilotscripttext = Replace(serilotscripttext, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                        serilotscripttext = Replace(serilotscripttext, "<IOKOD>", "3")
                        serilotscripttext = Replace(serilotscripttext, "<AMBARNO>", Split(fiscikisambar, ",")(0))
                        serilotscripttext = Replace(serilotscripttext, "<FISTYPE>", "25")
                        serilotscripttext = Replace(serilotscripttext, "<SLTYPE>", sltype)
                        serilotscripttext = Replace(serilotscripttext, "<SLREF>", SLREF)
                        serilotscripttext = Replace(serilotscripttext, "<MAINAMOUNT>", rakamvn(lotma02))
                        serilotscripttext = Replace(serilotscripttext, "<BIRIMREF>", fissatirlari.Rows(i)("BIRIMREF"))
                        serilotscripttext = Replace(serilotscripttext, "<MIKTAR>", rakamvn(lotsm01))
                        serilotscripttext = Replace(serilotscripttext, "<REMAMOUNT>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<REMLNUNITAMNT>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<UINFO1>", rakamvn(lotuinfo01))
                        serilotscripttext = Replace(serilotscripttext, "<UINFO2>", rakamvn(lotuinfo02))
                        serilotscripttext = Replace(serilotscripttext, "<SONKULTARIH>", Format(sonkultarih.Day, "00") & "-" & Format(sonkultarih.Month, "00") & "-" & sonkultarih.Year)
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOST>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTCURR>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTUFRS>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTCURRUFRS>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<GUID>", Guid.NewGuid().ToString())
                        sqlcmd.Connection = sqlcon
                        sqlcmd.CommandText = serilotscripttext
                        sqlcmd.Parameters.Clear()
                        slscoperef = "0"
                        Try
                            sqlrd = sqlcmd.ExecuteReader()
                            Do While sqlrd.Read()
                                slscoperef = sqlrd.Item("SCOPE_ID_COLUMN")
                            Loop
                            sqlrd.Close()
                        Catch
                            sqlrd.Close()
                            islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>SeriLot Çıkış: " & Err.Description
                        End Try
                        If slscoperef = "" Then
                            islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>SeriLot Çıkış: Serilot İşlenmedi"
                        End If
                        ' Marks this lot row's exit as posted inside islem1, so the flag is
                        ' committed or rolled back together with the slip.
                        sqlcmd1.Connection = sqlcon1
                        sqlcmd1.CommandText = "UPDATE DEPOSERILOT SET OUTLFISREF='1' WHERE SLTRANSREF=@sltransref AND DTRANSREF=@dtransref"
                        sqlcmd1.Parameters.Clear()
                        sqlcmd1.Parameters.AddWithValue("@sltransref", dtransdetaylot(j).ToString())
                        sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(i)("ID"))
                        sqlcmd1.ExecuteNonQuery()
                        ' Runs through the same command, so the corrections to the new movement
                        ' stay inside islem.
                        sltransduzelt(slscoperef, sqlcon, sqlcmd)

                        STTRANSREF = "0"
                        SLTRANSREF = "0"
                        SLREF = "0"
                        sqlcmd.Connection = sqlcon
                        ' Reads back the exit movement just inserted; reads on the same connection
                        ' within the transaction see its own uncommitted insert. The entry
                        ' movement's INTRANSREF and INSLTRANSREF therefore point at this exit
                        ' movement, not at the original source.
                        sqlcmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@sltransref"
                        sqlcmd.Parameters.Clear()
                        sqlcmd.Parameters.AddWithValue("@sltransref", slscoperef)
                        sqlrd = sqlcmd.ExecuteReader()
                        Do While sqlrd.Read()
                            STTRANSREF = sqlrd.Item("STTRANSREF")
                            SLTRANSREF = sqlrd.Item("LOGICALREF")
                            SLREF = sqlrd.Item("SLREF")
                            sonkultarih = CDate(sqlrd.Item("EXPDATE"))
                            sltype = sqlrd.Item("SLTYPE")
                        Loop
                        sqlrd.Close()
                        ' On the entry side the remaining amounts are filled, and REMAMOUNT is
                        ' what serilotyukleme later reads as KMIKTAR. For a lot of 4 with carpan1
                        ' 2 and carpan2 1, REMAMOUNT is 2 and REMLNUNITAMNT is 4; a serial number
                        ' gets 1 for both.
                        If sltype = "1" Then
                            lotma01 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                            lotma02 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                            lotsm01 = dtransdetaylotmiktar(j)
                            lotsm02 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                            lotrm02 = dtransdetaylotmiktar(j)
                            lotuinfo01 = dtransdetaylotmiktar(j)
                            lotuinfo02 = dtransdetaylotmiktar(j) / carpan1 * carpan2
                        ElseIf sltype = "2" Then
                            lotma01 = 1
                            lotma02 = 1
                            lotsm01 = 1
                            lotsm02 = 1
                            lotrm02 = 1
                            lotuinfo01 = 1
                            lotuinfo02 = 1
                        End If

                        'seri/lot giriş hareketi
                        serilotscripttext = My.Resources.SLTRANS
                        serilotscripttext = Replace(serilotscripttext, "<VERITABANI>", sqllogoveritabanial)
                        serilotscripttext = Replace(serilotscripttext, "<FIRMADONEM>", sorgufirmalıdonemlı)
                        serilotscripttext = Replace(serilotscripttext, "<STFISREF>", fisreftext)
                        serilotscripttext = Replace(serilotscripttext, "<STLINEREF>", girissatirref)
                        serilotscripttext = Replace(serilotscripttext, "<INTRANSREF>", STTRANSREF)
                        serilotscripttext = Replace(serilotscripttext, "<INSLTRANSREF>", SLTRANSREF)
                        serilotscripttext = Replace(serilotscripttext, "<INSLAMOUNT>", rakamvn(lotma01))
                        serilotscripttext = Replace(serilotscripttext, "<SIRANO>", serilotsirano)
                        serilotscripttext = Replace(serilotscripttext, "<STOKREF>", fissatirlari.Rows(i)("LOGICALREF"))
                        serilotscripttext = Replace(serilotscripttext, "<TARIH>", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year)
                        serilotscripttext = Replace(serilotscripttext, "<IOKOD>", "2")
                        serilotscripttext = Replace(serilotscripttext, "<AMBARNO>", Split(fisgirisambar, ",")(0))
                        serilotscripttext = Replace(serilotscripttext, "<FISTYPE>", "25")
                        serilotscripttext = Replace(serilotscripttext, "<SLTYPE>", sltype)
                        serilotscripttext = Replace(serilotscripttext, "<SLREF>", SLREF)
                        serilotscripttext = Replace(serilotscripttext, "<MAINAMOUNT>", rakamvn(lotma02))
                        serilotscripttext = Replace(serilotscripttext, "<BIRIMREF>", fissatirlari.Rows(i)("BIRIMREF"))
                        serilotscripttext = Replace(serilotscripttext, "<MIKTAR>", rakamvn(lotsm01))
                        serilotscripttext = Replace(serilotscripttext, "<REMAMOUNT>", rakamvn(lotsm02))
                        serilotscripttext = Replace(serilotscripttext, "<REMLNUNITAMNT>", rakamvn(lotrm02))
                        serilotscripttext = Replace(serilotscripttext, "<UINFO1>", rakamvn(lotuinfo01))
                        serilotscripttext = Replace(serilotscripttext, "<UINFO2>", rakamvn(lotuinfo02))
                        serilotscripttext = Replace(serilotscripttext, "<SONKULTARIH>", Format(sonkultarih.Day, "00") & "-" & Format(sonkultarih.Month, "00") & "-" & sonkultarih.Year)
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOST>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTCURR>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTUFRS>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<OUTCOSTCURRUFRS>", "0")
                        serilotscripttext = Replace(serilotscripttext, "<GUID>", Guid.NewGuid().ToString())
                        sqlcmd.Connection = sqlcon
                        sqlcmd.CommandText = serilotscripttext
                        sqlcmd.Parameters.Clear()
                        slscoperef = "0"
                        Try
                            sqlrd = sqlcmd.ExecuteReader()
                            Do While sqlrd.Read()
                                slscoperef = sqlrd.Item("SCOPE_ID_COLUMN")
                            Loop
                            sqlrd.Close()
                        Catch
                            sqlrd.Close()
                            islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>SeriLot Giriş:" & Err.Description
                        End Try
                        If slscoperef = "" Then
                            islem.Rollback() : islem1.Rollback() : sqlcon.Close() : sqlcon1.Close() : Return "<err>SeriLot Giriş:Serilot İşlenmedi"
                        End If
                        sltransduzelt(slscoperef, sqlcon, sqlcmd)
                    Next
                Next
            End If

            ' This loop runs for every onaytipayarla value, not only "0". It marks every lot row
            ' of each line as posted on the side just approved.
            For a = 0 To fissatirlari.Rows.Count - 1

                If onaytip = "1" Then
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "UPDATE DEPOSERILOT SET OUTLFISREF='1' WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(a)("ID"))
                    sqlcmd1.ExecuteNonQuery()
                End If
                If onaytip = "2" Then
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "UPDATE DEPOSERILOT SET INLFISREF='1' WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(a)("ID"))
                    sqlcmd1.ExecuteNonQuery()
                End If
            Next

            sqlcmd1.Connection = sqlcon1
            ' ONAY takes onaytipayarla, so once it reaches 0 the slip drops out of the 1, 2, 3
            ' lists read by girisyukleme and onaybekleyenyukleme.
            sqlcmd1.CommandText = "UPDATE DEPOTRANSFIS SET ONAY=@onay,FISNO=@fisno WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@onay", onaytipayarla)
            sqlcmd1.Parameters.AddWithValue("@fisno", fisno)
            sqlcmd1.Parameters.AddWithValue("@id", kayitfisref)
            sqlcmd1.ExecuteNonQuery()

            sqlcmd1.Connection = sqlcon1
            ' Rows of the same session that are still unattached (DRM '0') are bound to this slip
            ' and marked DRM '1'.
            sqlcmd1.CommandText = "UPDATE DEPOTRANS SET DRM='1',FISREF=@fisref WHERE DRM='0' AND SESREF=@sesref"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@fisref", kayitfisref)
            sqlcmd1.Parameters.AddWithValue("@sesref", If(sesref, ""))
            sqlcmd1.ExecuteNonQuery()

            ' Both transactions are committed only after every statement before them has
            ' succeeded; every failure path above rolls both back.
            islem.Commit() : islem1.Commit()
            sqlcon.Close()
            sqlcon1.Close()

            ' The same fifty keys in update.ini are set to "1" after a successful post in
            ' ObjectDepoTransferYap as well.
            For updatecount As Integer = 1 To 50
                WriteINI("Data", "POS" & updatecount, "1", HttpContext.Current.Server.MapPath("~") & "\update.ini")
            Next
            sqlcon.Close() : sqlcon1.Close() : Return "ok"
        End If

    End Function


    ''' <summary>
    ''' Builds a MATERIAL_SLIPS XML document for the slip and its lines, posts it through
    ''' ObjectDepoTransferYap, and then marks the lot rows and stores ONAY on sqlcon1. There is no
    ''' transaction here: the DEPO writes run only after the post has returned success. It returns
    ''' "ok", "" when there are no lines, or a message prefixed with "&lt;serierr&gt;" or
    ''' "&lt;err&gt;".
    ''' </summary>
    Public Shared Function objectTransferYap(ByVal sesref As String, ByVal isyeri1 As String, ByVal ambar1 As String, ByVal isyeri2 As String, ByVal ambar2 As String, ByVal transfertarihi As String, ByVal aciklama As String, ByVal cariref As String, ByVal cari As String, ByVal ted As String, ByVal tal As String, ByVal kayitfisref As String, ByVal onaytipayarla As String, onaytip As String) As String

        Dim sqlcon As New SqlConnection
        Dim sqlcon1 As New SqlConnection
        Dim sqlrd As SqlDataReader
        Dim sqlcmd As New SqlCommand
        Dim sqlcmd1 As New SqlCommand
        Dim serilotlar As New List(Of String)
        ' The date comes from the slip's TARIH, passed in as CStr(fistarih), whereas the direct
        ' path stamps Now. CStr and CDate both use the current culture, so the round trip stays
        ' consistent.
        Dim tarih As Date = CDate(transfertarihi)

        If sqlserveradial = "" Then
            readsetting()
        End If
        sqlcon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon.Open()
        If sqlcon.State = ConnectionState.Open Then
            sqlcmd.Connection = sqlcon
            sqlcmd.CommandText = "Set DateFormat dmy"
            sqlcmd.ExecuteNonQuery()
        End If
        sqlcon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        sqlcon1.Open()
        If sqlcon1.State = ConnectionState.Open Then
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Set DateFormat dmy"
            sqlcmd1.ExecuteNonQuery()
        End If

        Dim fisno As String = ""
        Try
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Select * FROM DEPOTRANSFIS WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@id", If(kayitfisref, ""))
            sqlrd = sqlcmd1.ExecuteReader()
            Do While sqlrd.Read()
                fisno = sqlrd.Item("FISNO").ToString()
            Loop
            sqlrd.Close()
        Catch
            sqlcon.Close() : sqlcon1.Close() : Return "<err>ReadFiş:" & Err.Description
        End Try

        Try
            Dim fissatirlari As New DataTable
            fissatirlari.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
            fissatirlari.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
            fissatirlari.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
            fissatirlari.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
            fissatirlari.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
            fissatirlari.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
            fissatirlari.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOTRANS ITEM  WHERE ITEM.FISREF=@fisref"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@fisref", If(kayitfisref, ""))

            sqlrd = sqlcmd1.ExecuteReader()
            fissatirlari.Load(sqlrd)
            sqlrd.Close()
            If fissatirlari.Rows.Count = 0 Then
                sqlcon.Close() : sqlcon1.Close() : Return ""
            End If

            Dim carikod As String = ""
            Dim cariad As String = ""
            Try
                ' cari arrives as "CRKOD-CARI" built by TransferYap. The code is the part before
                ' the first hyphen and the name the part after it; a missing part leaves "".
                carikod = Split(cari, "-")(0)
            Catch
            End Try
            Try
                cariad = Split(cari, "-")(1)
            Catch
            End Try
            Dim tedkod As String = ""
            Dim tedad As String = ""
            Try
                tedkod = Split(ted, "-")(0)
                tedad = Split(ted, "-")(1)
            Catch
                tedkod = "0"
                tedad = ""
            End Try
            Dim kullanicitext As String = "1"
            Try
                ' CREATED_BY uses the part of TED before the first hyphen, the same rule as the
                ' direct path.
                kullanicitext = Split(ted, "-")(0)
            Catch
                kullanicitext = "1"
            End Try

            If onaytipayarla = "0" Then
                Dim stringwriterxml As StringWriter = New StringWriter(New StringBuilder())
                Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stringwriterxml)

                xmlWriter.WriteStartDocument(True)
                xmlWriter.Formatting = Formatting.Indented
                xmlWriter.Indentation = 2

                ' TYPE 25 matches the FISTYPE 25 that the direct path gives lot movements. Source
                ' and destination take the numeric first parts of ambar1 and isyeri1, and of
                ' ambar2 and isyeri2, and each cost group is set equal to its warehouse number.
                xmlWriter.WriteStartElement("MATERIAL_SLIPS")
                xmlWriter.WriteStartElement("SLIP")
                xmlWriter.WriteAttributeString("DBOP", "INS")
                xmlWriter.WriteElementString("GROUP", "3")
                xmlWriter.WriteElementString("TYPE", "25")
                xmlWriter.WriteElementString("NUMBER", fisno)
                xmlWriter.WriteElementString("DATE", Format(tarih.Day, "00") & "." & Format(tarih.Month, "00") & "." & tarih.Year)
                xmlWriter.WriteElementString("TIME", saathesaplama(Now))
                xmlWriter.WriteElementString("DOC_NUMBER", Mid(sesref, 1, 30))
                xmlWriter.WriteElementString("DOC_TRACK_NR", "RST")
                xmlWriter.WriteElementString("AUXIL_CODE", "")
                xmlWriter.WriteElementString("AUTH_CODE", "")
                xmlWriter.WriteElementString("ARP_CODE", carikod)
                xmlWriter.WriteElementString("SOURCE_WH", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("SOURCE_COST_GRP", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("SOURCE_DIVISION_NR", CInt(Split(isyeri1, ",")(0)))
                xmlWriter.WriteElementString("DEST_WH", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("DEST_COST_GRP", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("DEST_DIVISION_NR", CInt(Split(isyeri2, ",")(0)))
                xmlWriter.WriteElementString("FOOTNOTE1", Mid(aciklama, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE2", Mid(ted, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE3", Mid(tal, 1, 50))
                xmlWriter.WriteElementString("FOOTNOTE4", "")
                xmlWriter.WriteElementString("CREATED_BY", kullanicitext)
                ' The creation date and time come from Now, while DATE carries the slip's own
                ' date.
                xmlWriter.WriteElementString("DATE_CREATED", Format(Now.Day, "00") & "." & Format(Now.Month, "00") & "." & Now.Year)
                xmlWriter.WriteElementString("HOUR_CREATED", Format(Now.Hour, "00"))
                xmlWriter.WriteElementString("MIN_CREATED", Format(Now.Minute, "00"))
                xmlWriter.WriteElementString("SEC_CREATED", Format(Now.Second, "00"))
                xmlWriter.WriteElementString("CURRSEL_TOTALS", "1")
                xmlWriter.WriteElementString("RC_RATE", "1")

                Dim satirno As Integer = 0
                Dim girisserilotsirano As Integer = 0
                Dim carpan1 As Double = 1
                Dim carpan2 As Double = 1
                Dim satirmiktar As Double = 1
                Dim satiruinfo1 As Double = 0
                Dim satiruinfo2 As Double = 0
                Dim lotma01 As Double = 0
                Dim lotma02 As Double = 0
                Dim lotsm01 As Double = 0
                Dim lotsm02 As Double = 0
                Dim lotrm02 As Double = 0
                Dim lotuinfo01 As Double = 0
                Dim lotuinfo02 As Double = 0
                Dim STTRANSREF As String = ""
                Dim SLTRANSREF As String = ""
                Dim SLREF As String = ""
                Dim sltype As String = ""
                Dim sonkultarih As Date = CDate("21-12-" & Now.Year)
                Dim serilotreflist As New List(Of String), serilotmiktarlist As New List(Of Double)

                xmlWriter.WriteStartElement("TRANSACTIONS")
                For i = 0 To fissatirlari.Rows.Count - 1
                    Log_ObjectErrorYaz("objectTransferYap3: " & kayitfisref)
                    carpan1 = 1
                    carpan2 = 1

                    'birim için logodan birinci ve ikinci çarpan alınıyor
                    sqlcmd.Connection = sqlcon
                    sqlcmd.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF=@itemref) WHERE UNIT.LOGICALREF=@birimref"
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@itemref", fissatirlari.Rows(i)("LOGICALREF"))
                    sqlcmd.Parameters.AddWithValue("@birimref", fissatirlari.Rows(i)("BIRIMREF"))

                    sqlrd = sqlcmd.ExecuteReader()
                    Do While sqlrd.Read()
                        carpan1 = sqlrd.Item("ITMUCONVFACT1")
                        carpan2 = sqlrd.Item("ITMUCONVFACT2")
                    Loop
                    sqlrd.Close()

                    ' These quantity rules are the same as those in TransferYap, so a change to
                    ' one must be made in the other to keep both paths posting equal quantities.
                    If fissatirlari.Rows(i)("TRACKTYPE") = "1" Then
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo1 = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo2 = CDbl(fissatirlari.Rows(i)("MIKTAR")) / carpan1 * carpan2
                    ElseIf fissatirlari.Rows(i)("TRACKTYPE") = "2" Then
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR")) * carpan1 / carpan2
                        satiruinfo1 = carpan1
                        satiruinfo2 = carpan2
                    Else
                        satirmiktar = CDbl(fissatirlari.Rows(i)("MIKTAR"))
                        satiruinfo1 = carpan1
                        satiruinfo2 = carpan2
                    End If

                    satirno = satirno + 1
                    xmlWriter.WriteStartElement("TRANSACTION")
                    xmlWriter.WriteElementString("ITEM_CODE", fissatirlari.Rows(i)("CODE"))
                    xmlWriter.WriteElementString("LINE_TYPE", "0")
                    xmlWriter.WriteElementString("SOURCEINDEX", CInt(Split(ambar1, ",")(0)))
                    xmlWriter.WriteElementString("SOURCECOSTGRP", CInt(Split(ambar1, ",")(0)))
                    xmlWriter.WriteElementString("DESTINDEX", CInt(Split(ambar2, ",")(0)))
                    xmlWriter.WriteElementString("DESTCOSTGRP", CInt(Split(ambar2, ",")(0)))
                    xmlWriter.WriteElementString("LINE_NUMBER", satirno)
                    ' QUANTITY and the conversion values go through rakamvn, so the XML carries
                    ' dot decimals.
                    xmlWriter.WriteElementString("QUANTITY", rakamvn(satirmiktar))
                    xmlWriter.WriteElementString("RC_XRATE", "1")
                    xmlWriter.WriteElementString("UNIT_CODE", fissatirlari.Rows(i)("BIRIM"))
                    xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(satiruinfo1))
                    xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(satiruinfo2))
                    xmlWriter.WriteElementString("EDT_CURR", "160")

                    serilotreflist.Clear() : serilotmiktarlist.Clear()

                    girisserilotsirano = 0
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "SELECT * FROM DEPOSERILOT WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(i)("ID"))
                    sqlrd = sqlcmd1.ExecuteReader()
                    Do While sqlrd.Read()
                        serilotreflist.Add(sqlrd.Item("SLTRANSREF")) : serilotmiktarlist.Add(sqlrd.Item("MIKTAR"))
                    Loop
                    sqlrd.Close()
                    ' SL_DETAILS is always written, and it stays empty for a line with no recorded
                    ' lots.
                    xmlWriter.WriteStartElement("SL_DETAILS")
                    For j = 0 To serilotreflist.Count - 1
                        Log_ObjectErrorYaz("objectTransferYap4: " & kayitfisref)
                        STTRANSREF = "0"
                        SLTRANSREF = "0"
                        SLREF = "0"
                        lotma01 = 0
                        lotma02 = 0
                        lotsm01 = 0
                        lotsm02 = 0
                        lotrm02 = 0
                        lotuinfo01 = 0
                        lotuinfo02 = 0

                        girisserilotsirano = girisserilotsirano + 1
                        sqlcmd.Connection = sqlcon
                        sqlcmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF=@sltransref"
                        sqlcmd.Parameters.Clear()
                        sqlcmd.Parameters.AddWithValue("@sltransref", serilotreflist(j).ToString())
                        sqlrd = sqlcmd.ExecuteReader()
                        Do While sqlrd.Read()
                            STTRANSREF = sqlrd.Item("STTRANSREF")
                            SLTRANSREF = sqlrd.Item("LOGICALREF")
                            SLREF = sqlrd.Item("SLREF")
                            sonkultarih = CDate(sqlrd.Item("EXPDATE"))
                            sltype = sqlrd.Item("SLTYPE")
                        Loop
                        sqlrd.Close()
                        If sltype = "1" Then
                            lotma01 = serilotmiktarlist(j) / carpan1 * carpan2
                            lotma02 = serilotmiktarlist(j) / carpan1 * carpan2
                            lotsm01 = serilotmiktarlist(j)
                            lotsm02 = 0
                            lotrm02 = 0
                            lotuinfo01 = serilotmiktarlist(j)
                            lotuinfo02 = serilotmiktarlist(j) / carpan1 * carpan2
                        ElseIf sltype = "2" Then
                            lotma01 = 1
                            lotma02 = 1
                            lotsm01 = 1
                            lotsm02 = 0
                            lotrm02 = 0
                            lotuinfo01 = 1
                            lotuinfo02 = 1
                        End If

                        Dim kayitserilottext As String = ""

                        sqlcmd1.Connection = sqlcon1
                        ' The code is read from DEPOSERILOT by SLTRANSREF alone, not restricted to
                        ' this line. If several rows pick the same movement, the last one read
                        ' supplies SL_CODE.
                        sqlcmd1.CommandText = "SELECT SERILOT FROM DEPOSERILOT WHERE SLTRANSREF=@sltransref"
                        sqlcmd1.Parameters.Clear()
                        sqlcmd1.Parameters.AddWithValue("@sltransref", serilotreflist(j).ToString())

                        sqlrd = sqlcmd1.ExecuteReader()
                        Do While sqlrd.Read()
                            kayitserilottext = sqlrd.Item("SERILOT")
                        Loop
                        sqlrd.Close()

                        ' Only the exit-side lot detail (IOCODE 3) is written. The XML carries no
                        ' separate entry-side lot movement.
                        xmlWriter.WriteStartElement("SERIAL_LOT_TRN")
                        xmlWriter.WriteElementString("SOURCE_MT_REFERENCE", STTRANSREF)
                        xmlWriter.WriteElementString("SOURCE_SLT_REFERENCE", SLTRANSREF)
                        xmlWriter.WriteElementString("SOURCE_QUANTITY", rakamvn(lotma02))
                        xmlWriter.WriteElementString("IOCODE", "3")
                        xmlWriter.WriteElementString("SOURCE_WH", CInt(Split(ambar1, ",")(0)))
                        xmlWriter.WriteElementString("SL_TYPE", sltype)
                        xmlWriter.WriteElementString("SL_CODE", kayitserilottext)
                        xmlWriter.WriteElementString("MU_QUANTITY", rakamvn(lotma02))
                        xmlWriter.WriteElementString("UNIT_CODE", fissatirlari.Rows(i)("BIRIM"))
                        xmlWriter.WriteElementString("QUANTITY", rakamvn(lotsm01))
                        xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(lotuinfo01))
                        xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(lotuinfo02))
                        xmlWriter.WriteElementString("DATE_EXPIRED", Format(sonkultarih.Day, "00") & "." & Format(sonkultarih.Month, "00") & "." & sonkultarih.Year)
                        xmlWriter.WriteEndElement() 'SERIAL_LOT_TRN

                        serilotlar.Add(serilotreflist(j).ToString() & "<>" & fissatirlari.Rows(i)("ID"))

                    Next
                    xmlWriter.WriteEndElement() 'SL_DETAILS
                    xmlWriter.WriteEndElement() 'TRANSACTION

                Next
                xmlWriter.WriteEndElement() 'TRANSACTIONS

                xmlWriter.WriteEndElement() 'SLIP
                xmlWriter.WriteEndDocument()

                ' A copy of the XML is written to AmbarFisi.xml in the site root before posting.
                ' The file is overwritten on every call, so concurrent approvals share it.
                File.WriteAllText(HttpContext.Current.Server.MapPath("~") & "\AmbarFisi.xml", stringwriterxml.ToString())
                Dim ObjeckSonuc As String = ObjectDepoTransferYap(stringwriterxml.ToString())
                ' A non-empty result means the post failed. The connections are closed and the
                ' DEPO flags are left untouched, so the slip stays pending.
                If ObjeckSonuc <> "" Then
                    sqlcon.Close()
                    sqlcon1.Close()
                    Log_ObjectErrorYaz("writer Error: " & ObjeckSonuc)
                    Return "<serierr>" & ObjeckSonuc
                End If
            End If
            For a = 0 To fissatirlari.Rows.Count - 1
                If onaytip = "1" Then
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "UPDATE DEPOSERILOT SET OUTLFISREF='1' WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(a)("ID"))
                    sqlcmd1.ExecuteNonQuery()
                End If
                If onaytip = "2" Then
                    sqlcmd1.Connection = sqlcon1
                    sqlcmd1.CommandText = "UPDATE DEPOSERILOT SET INLFISREF='1' WHERE DTRANSREF=@dtransref"
                    sqlcmd1.Parameters.Clear()
                    sqlcmd1.Parameters.AddWithValue("@dtransref", fissatirlari.Rows(a)("ID"))
                    sqlcmd1.ExecuteNonQuery()
                End If
            Next
            sqlcmd1.Connection = sqlcon1
            sqlcmd1.CommandText = "UPDATE DEPOTRANSFIS SET ONAY=@onay,FISNO=@fisno WHERE ID=@id"
            sqlcmd1.Parameters.Clear()
            sqlcmd1.Parameters.AddWithValue("@onay", If(onaytipayarla, ""))
            sqlcmd1.Parameters.AddWithValue("@fisno", fisno)
            sqlcmd1.Parameters.AddWithValue("@id", If(kayitfisref, ""))
            sqlcmd1.ExecuteNonQuery()

        Catch
            sqlcon.Close()
            sqlcon1.Close()
            Log_ObjectErrorYaz("writer Error: " & Err.Description)
            Return "<serierr>Object Yazılırken Hata Oluştu."
        End Try
        sqlcon.Close()
        sqlcon1.Close()
        Return "ok"
    End Function

    ''' <summary>
    ''' Imports the XML into the data object obtained from lg.NewDataObject and calls Post. It
    ''' returns "" on success and "&lt;serierr&gt;" followed by details on failure. CreatedSlip is
    ''' declared As Object, so every member access is late-bound. When Post returns False, a non-"0"
    ''' ErrorCode produces code, description and database error; otherwise the validation errors are
    ''' listed one per line. A successful post sets the fifty update.ini keys.
    ''' </summary>
    Public Shared Function ObjectDepoTransferYap(Xmldata As String) As String
        Dim CreatedSlip As Object

        Try
            CreatedSlip = lg.NewDataObject(UnityObjects.DataObjectType.doMaterialSlip)
            CreatedSlip.ImportFromXmlStr("MATERIAL_SLIPS", Trim(Xmldata))
        Catch
            Log_ObjectErrorYaz("Error NewDataObject: " & Err.Description)
            Return "<serierr>Error NewDataObject: " & Err.Description
        End Try

        Try
            Dim bSending As Boolean
            Dim intcntr As Integer
            Dim hatametni As String = ""
            bSending = CreatedSlip.Post
            If bSending = False Then
                If CreatedSlip.ErrorCode <> "0" Then
                    hatametni = CreatedSlip.ErrorCode & "- " & CreatedSlip.ErrorDesc & "- " & CreatedSlip.DBErrorDesc & vbNewLine
                    Log_ObjectErrorYaz("Error: " & CreatedSlip.ErrorCode & "- " & CreatedSlip.ErrorDesc & "- " & CreatedSlip.DBErrorDesc & vbNewLine)
                Else

                    If CreatedSlip.ValidateErrors.Count > 0 Then
                        ' The counter runs from 1 while Item is zero-based, hence Item(intcntr -
                        ' 1).
                        For intcntr = 1 To CreatedSlip.ValidateErrors.Count
                            hatametni = hatametni & CreatedSlip.ValidateErrors.Item(intcntr - 1).ID.ToString() & "- " & CreatedSlip.ValidateErrors.Item(intcntr - 1).Error & vbNewLine
                            Log_ObjectErrorYaz("Error ValidateErrors: " & CreatedSlip.ValidateErrors.Item(intcntr - 1).ID.ToString() & "- " & CreatedSlip.ValidateErrors.Item(intcntr - 1).Error & vbNewLine)
                        Next
                    End If
                End If
                Return "<serierr>" & hatametni

            ElseIf CBool(bSending) Then
                Dim isi As Integer
                For isi = 1 To 50
                    WriteINI("Data", "POS" & isi, "1", HttpContext.Current.Server.MapPath("~") & "\update.ini")
                Next
                Return ""
            End If
        Catch
            Log_ObjectErrorYaz("Error Try: " & Err.Description)
            Return "<serierr>Error Try: " & Err.Description
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' If the lg connection reports Connected, the method returns "Connectionok" at once, and an
    ''' exception there is ignored. "ConnectionFlag" reports whether object_cek equals "True".
    ''' "Connect" maps Objectkullan's 1 and 0 to "Connectionok" and "Connectionerror". Any other
    ''' value or result gives "".
    ''' </summary>
    <WebMethod()>
    Public Shared Function ObjectConnection(ByVal value As String) As String
        Try
            If lg.Connected = True Then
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
        End If
        If value = "Connect" Then
            If Objectkullan() = 1 Then
                Return "Connectionok"
            ElseIf Objectkullan() = 0 Then
                Return "Connectionerror"
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Doubles single quotes so that text can sit inside a SQL literal, so it's becomes it''s. It
    ''' also removes vbNewLine, which is CR followed by LF; a lone LF stays.
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        sqltirnak = Replace(Replace(data, "'", "''"), vbNewLine, "")
        Return sqltirnak
    End Function


    ''' <summary>
    ''' Turns a comma-decimal string into the dot-decimal form that the SQL scripts and XML expect.
    ''' It first removes dots as thousands separators, then replaces the comma with a dot, so
    ''' "1.234,5" becomes "1234,5" and then "1234.5". Text that CDbl cannot convert gives "0", as do
    ''' NaN and infinity. A Double argument is first converted to a string under the current
    ''' culture, so its separators depend on that culture.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim rakamtext As String = "0"
        Try
            rakamtext = rakam
        Catch
        End Try
        Try
            rakamtext = Replace(rakamtext, ".", "")
            rakamtext = Replace(rakamtext, ",", ".")
        Catch
            rakamtext = "0"
        End Try
        Try
            If Double.IsNaN(CDbl(rakamtext)) Or Double.IsInfinity(CDbl(rakamtext)) Then
                rakamtext = 0
            End If
        Catch
            rakamtext = "0"
        End Try

        Return rakamtext
    End Function

    ''' <summary>
    ''' Packs a time into one integer with the hour times 2^24, the minute times 2^16 and the second
    ''' times 2^8. For 14:30:15 that is 234881024 + 1966080 + 3840 = 236850944. Even hour 23 stays
    ''' below the Int32 limit, so there is no overflow. If the value cannot be converted to a date,
    ''' the result is "0".
    ''' </summary>
    Public Shared Function saathesaplama(ByVal saatdegeri As Object) As String
        Dim sonuc As String
        Try
            Dim saat As Integer = Hour(CDate(saatdegeri))
            Dim dakika As Integer = Minute(CDate(saatdegeri))
            Dim saniye As Integer = Second(CDate(saatdegeri))

            saat = saat * 16777216
            dakika = dakika * 65536
            saniye = saniye * 256
            Dim toplam As Integer = saat + dakika + saniye
            sonuc = toplam

        Catch
            sonuc = "0"
        End Try
        Return sonuc
    End Function

    ''' <summary>
    ''' Sets four columns of the given SLTRANS row to '0', each in its own Try so that one failed
    ''' update does not stop the others. It uses the caller's connection and command, so in
    ''' TransferYap the updates run inside the open transaction, and errors are silently ignored.
    ''' </summary>
    Public Shared Sub sltransduzelt(ByVal sltransref As String, con As SqlConnection, cmd As SqlCommand)
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDREF='0' WHERE LOGICALREF=@sltransref"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sltransref", If(sltransref, ""))
            cmd.ExecuteNonQuery()
        Catch
        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDSLPLNRESERVE='0' WHERE LOGICALREF=@sltransref"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sltransref", If(sltransref, ""))
            cmd.ExecuteNonQuery()
        Catch
        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET INPLNSLTRANSREF='0' WHERE LOGICALREF=@sltransref"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sltransref", If(sltransref, ""))
            cmd.ExecuteNonQuery()
        Catch
        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET NOTSHIPPED='0' WHERE LOGICALREF=@sltransref"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sltransref", If(sltransref, ""))
            cmd.ExecuteNonQuery()
        Catch
        End Try
    End Sub


End Class
