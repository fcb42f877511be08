Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Text
''' <summary>
''' Lists warehouse transfer slips drawn from two SQL Server databases and lets a user delete them.
''' The connection settings, firm, period and table prefixes are shared values that readsetting
''' fills lazily, and every method checks them before it opens its own connection. Page_Load writes
''' a firm and period header and fills the item, account and entry-point dropdowns. The static page
''' methods return HTML option strings for divisions, warehouses and salesmen, and girisyukleme
''' merges slips from both databases into one DataTable with per-slip detail HTML, then returns it
''' as "&lt;cok&gt;" plus JSON or "&lt;err&gt;" plus a message. kayitsilme deletes slips from the
''' second database only when the main database has no fiche with the same number.
''' </summary>
Public Class Transfer
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents mlzlist As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents carilist As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents kullist As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents girisyerilist As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents onaymesajlabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents HiddenField2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hiddenyer As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents mesajlabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents urlparameter As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents sesrefhidden As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents datatex As Global.System.Web.UI.WebControls.Label
    Protected WithEvents kul As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Reset on every Page_Load to the first eight characters of a new GUID string, so it changes
    ''' on each request, postbacks included.
    ''' </summary>
    Public GuidRef As String = ""
    ''' <summary>
    ''' Shared, so one value serves every request and page instance; each Page_Load overwrites it
    ''' with GetVersion's result.
    ''' </summary>
    Public Shared vers As String = ""

    ''' <summary>
    ''' No IsPostBack check, so the header query and all three list loaders run on every request.
    ''' Each loader opens its own connection after this one is closed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        vers = GetVersion()
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Komut As New SqlCommand
        Dim Veri As SqlDataReader
        ' Settings are loaded only when the server name is still empty. Every method repeats this
        ' guard because any page method can be the first call the process receives.
        If sqlserveradial = "" Then
            readsetting()
        End If

        GuidRef = Mid(Guid.NewGuid.ToString, 1, 8)

        Baglanti_Nesnesi.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        Baglanti_Nesnesi.Open()
        Komut.Connection = Baglanti_Nesnesi
        ' Correlated subqueries fetch the firm name and the begin and end dates of period
        ' donemsec, formatted dd.MM.yyyy, in one row for firm firmasec.
        Komut.CommandText = "Select FIRM.NR,FIRM.NAME,BEGDATE=(Select FORMAT(BEGDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR='" & donemsec & "'),ENDDATE=(Select FORMAT(ENDDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR='" & donemsec & "') FROM L_CAPIFIRM  FIRM Where NR='" & firmasec & "'"
        Veri = Komut.ExecuteReader()
        ' If several rows come back, the label keeps only the last one. If none come back, datatex
        ' keeps the text it already had.
        While Veri.Read
            ' Produces text of the form "001- NAME   01- (begin-end)   (maindb)   (seconddb) - ",
            ' where 001 is firmasec and 01 is donemsec.
            datatex.Text = firmasec & "- " & Veri.Item("NAME").ToString & "   " & donemsec & "- (" & Veri.Item("BEGDATE").ToString & "-" & Veri.Item("ENDDATE").ToString & ")   (" & sqllogoveritabanial & ")   (" & sqlrstveritabanial & ") - "
        End While
        Veri.Close()
        Baglanti_Nesnesi.Close()
        Stokyukleme()
        Cariyukleme()
        girisyeriyukleme()
    End Sub

    ''' <summary>
    ''' The SqlCommand objects in girisyukleme and kayitsilme are reused for several queries, and
    ''' adding a parameter name twice would throw, so an existing parameter is updated in place.
    ''' Parameters set for an earlier query stay on the command and are sent again with later
    ''' queries.
    ''' </summary>
    Private Shared Sub ParametreEkle(ByVal komut As SqlCommand, ByVal ad As String, ByVal deger As Object)
        If komut.Parameters.Contains(ad) Then
            komut.Parameters(ad).Value = deger
        Else
            komut.Parameters.AddWithValue(ad, deger)
        End If
    End Sub

    ''' <summary>
    ''' Builds comma-separated JSON objects, one per row, with no surrounding brackets, and writes
    ''' every value as a quoted string. Two rows over columns A and B give
    ''' {"A":"1","B":"x"},{"A":"2","B":"y"}. An empty reader gives "". Any exception discards the
    ''' partial output and returns "".
    ''' </summary>
    Private Shared Function ConvertDataReaderToJSON(ByVal rdr As SqlDataReader) As String '''''converts datareader to json string'''''
        Try
            ' VB array bounds are inclusive, so colsCount is the last index and the array holds
            ' FieldCount names.
            Dim colsCount As Integer = rdr.FieldCount - 1
            Dim columns As String() = New String(colsCount) {}
            Dim json As String
            Dim tempData As StringBuilder
            For i As Integer = 0 To colsCount
                columns(i) = rdr.GetName(i)
            Next
            json = "{"
            tempData = New StringBuilder
            While rdr.Read

                Dim seperator As String = String.Empty
                Dim rowValues As Object() = New Object(colsCount) {}
                rdr.GetValues(rowValues)
                tempData.Append(json)

                For i As Integer = 0 To colsCount
                    ' Each value has My.Resources.tirnak replaced by a single quote before it is
                    ' written between double quotes.
                    tempData.AppendFormat("{0}""{1}"":""{2}""", seperator, columns(i).ToString, Replace(rowValues(i).ToString, My.Resources.tirnak, "'"))
                    seperator = ","
                Next

                tempData.Append("}")
                ' The first row is opened with "{" and every later row with ",{", which puts
                ' commas between objects.
                json = ",{"

            End While

            Return tempData.ToString
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Turns each row into a column-name-to-value dictionary and serializes the list as a JSON
    ''' array. It then drops the leading "[" with Mid(...,2) and the trailing "]" with TrimEnd.
    ''' [{"ID":"5"},{"ID":"6"}] becomes {"ID":"5"},{"ID":"6"}. An empty table serializes to "[]":
    ''' Mid leaves "]" and TrimEnd leaves "", which girisyukleme then returns as "".
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal dt As DataTable) As String
        Dim js = New JavaScriptSerializer()
        ' Raises the serializer's length limit so large slip lists with detail HTML do not throw
        ' during serialization.
        js.MaxJsonLength = Int32.MaxValue - 3
        Dim parentRow As Dictionary(Of String, Object)
        Dim objRows As New List(Of Dictionary(Of String, Object))()
        For Each row As Data.DataRow In dt.Rows
            parentRow = New Dictionary(Of String, Object)
            For Each col As Data.DataColumn In dt.Columns
                parentRow.Add(col.ColumnName, row(col))
            Next
            objRows.Add(parentRow)
        Next
        Return Mid(js.Serialize(objRows), 2).TrimEnd("]"c)
    End Function

    ''' <summary>
    ''' Returns option HTML for the firm's divisions, led by a "Tümü" option. The value and the text
    ''' are both "NNN, NAME" with NR zero-padded to three digits, so NR 5 gives "005, NAME".
    ''' ambaryukle and the main-database branch of girisyukleme split this format on the comma and
    ''' parse the number back.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function isyeri1yukleme() As String
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim dynamic_list As String
        Dim sayac1 As Double
        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        dynamic_list = "<option value='Tümü'>Tümü</Option>"
        sayac1 = 0
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select * FROM L_CAPIDIV Where FIRMNR='" & firmasec & "' ORDER BY LOGICALREF ASC"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            ' NR is held in a Double so that ToString("000") can pad it.
            sayac1 = Veri.Item("NR")
            dynamic_list = dynamic_list & "<option value='" + (sayac1.ToString("000")) + ", " & Veri.Item("NAME") & "'>" & (sayac1.ToString("000")) & ", " & Veri.Item("NAME") & "</Option>"
        End While

        Veri.Close()
        Baglanti_Nesnesi.Close()
        Return dynamic_list
    End Function

    <WebMethod()> _
    Public Shared Function ambaryukle(isyeri As String) As String
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim dynamic_list As String
        Dim sayac1 As Double
        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        dynamic_list = "<option value='Tümü'>Tümü</Option>"
        Dim arrstrTempArray() As String
        Dim isyerino As Integer
        ' A first part that is not numeric makes CInt throw, and isyerino becomes -1. The filter
        ' is still added, so "abc" filters on DIVISNR='-1'.
        Try
            arrstrTempArray = Split(isyeri, ",")
            isyerino = CInt(arrstrTempArray(0))
        Catch
            isyerino = -1
        End Try

        Dim ek As String = ""
        ' "Tümü" and the empty string mean no division filter, and every warehouse of the firm is
        ' listed.
        If isyeri <> "Tümü" And isyeri <> "" Then
            ek = " AND DIVISNR='" & isyerino & "' "
        End If

        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select * FROM L_CAPIWHOUSE Where FIRMNR='" & firmasec & "'" & ek & " ORDER BY LOGICALREF ASC"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            sayac1 = Veri.Item("NR")
            dynamic_list = dynamic_list & "<option value='" + (sayac1.ToString("000")) + ", " & Veri.Item("NAME") & "'>" & (sayac1.ToString("000")) & ", " & Veri.Item("NAME") & "</Option>"
        End While

        Veri.Close()
        Baglanti_Nesnesi.Close()
        Return dynamic_list
    End Function

    ''' <summary>
    ''' Fills mlzlist with "Tümü" and then "CODE- NAME" for each item with ACTIVE=0 and CARDTYPE
    ''' other than 22, read from the table named by the sorgufirmalı prefix. The mlzlist parameter
    ''' of girisyukleme takes the part before the first "-", which matches this format.
    ''' </summary>
    Public Sub Stokyukleme()

        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.Close()
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        mlzlist.Items.Add("Tümü")
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select ITEM.CODE AS CODE, ITEM.NAME AS NAME FROM " & sorgufirmalı & "_ITEMS ITEM WHERE ITEM.ACTIVE=0 AND ITEM.CARDTYPE<>22"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            mlzlist.Items.Add(Veri.Item("CODE") & "- " & Veri.Item("NAME"))
        End While

        Veri.Close()
        Baglanti_Nesnesi.Close()
    End Sub

    ''' <summary>
    ''' Fills carilist with "Tümü" and then one account per row. The text is CODE plus the first 100
    ''' characters of DEFINITION_, and the value is LOGICALREF. The "Tümü" item's value equals its
    ''' text, and girisyukleme treats that value as no account filter.
    ''' </summary>
    Public Sub Cariyukleme()

        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        If sqlserveradial = "" Then
            readsetting()
        End If
        carilist.Items.Add("Tümü")
        Baglanti_Nesnesi.Close()
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select CL.LOGICALREF AS LOGICALREF,CL.CODE AS CODE, CL.DEFINITION_ AS DEFINITION_ FROM " & sorgufirmalı & "_CLCARD CL WHERE CL.ACTIVE=0 AND CL.CARDTYPE<>22"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            carilist.Items.Add(New ListItem(Veri.Item("CODE") & "- " & Mid(Veri.Item("DEFINITION_").ToString, 1, 100), Veri.Item("LOGICALREF")))
        End While

        Veri.Close()
        Baglanti_Nesnesi.Close()
    End Sub
    ''' <summary>
    ''' Returns active salesman options. The value is "LOGICALREF-CODE" and the text is CODE.
    ''' girisyukleme splits kullist on "-" and keeps the first part, so "12-CODE" filters on
    ''' reference 12.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function Satelyukleme() As String
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim dynamic_list As String
        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        dynamic_list = "<option value='Tümü'>Tümü</Option>"
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select * FROM LG_SLSMAN Where ACTIVE=0 AND FIRMNR='" & firmasec & "' ORDER BY LOGICALREF ASC"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            dynamic_list = dynamic_list & "<option value='" & Veri.Item("LOGICALREF") & "-" & Veri.Item("CODE") & "'>" & Veri.Item("CODE") & "</Option>"
        End While
        Veri.Close()
        Baglanti_Nesnesi.Close()
        Return dynamic_list
    End Function
    ''' <summary>
    ''' Reads the second database. The list is cleared first and always starts with "Tümü", "(RST)"
    ''' and "(LOGO)", followed by each distinct SESREF in DEPOTRANSFIS. In girisyukleme, "(RST)"
    ''' reads only the second database, "(LOGO)" reads only the main one and "Tümü" reads both. Any
    ''' other value filters SESREF in the second database and DOCODE in the main one.
    ''' </summary>
    Public Sub girisyeriyukleme()

        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim dynamic_list As String
        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqlrstveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()

        If Baglanti_Nesnesi.State = ConnectionState.Open Then
            Komut.Connection = Baglanti_Nesnesi
            Komut.CommandText = "Set DateFormat dmy"
            Komut.ExecuteNonQuery()
        End If

        girisyerilist.Items.Clear()
        girisyerilist.Items.Add("Tümü")
        girisyerilist.Items.Add("(RST)")
        girisyerilist.Items.Add("(LOGO)")

        dynamic_list = ""
        Dim sayac1 As Double = 0
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select SESREF FROM DEPOTRANSFIS GROUP BY SESREF"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            girisyerilist.Items.Add(Veri.Item("SESREF"))

        End While

        Veri.Close()
        Baglanti_Nesnesi.Close()
    End Sub
    ''' <summary>
    ''' Counts DEPOTRANSFIS rows whose ONAY is 1, 2 or 3 by reading every row. The Integer is
    ''' converted to the String return value, so 7 rows give "7".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function onaybekleyenyukleme(sesref As String) As String
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand

        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqlrstveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        Dim sayac As Integer = 0
        Komut.Connection = Baglanti_Nesnesi
        Komut.CommandText = "Select * FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3)"
        Veri = Komut.ExecuteReader()
        While Veri.Read
            sayac = sayac + 1
        End While
        Veri.Close()
        Baglanti_Nesnesi.Close()
        Return sayac
    End Function
    ''' <summary>
    ''' Opens the main database (Komut) and the second database (Komut2), and sets both sessions to
    ''' dmy so the date literals built below are read day first. The RST branch runs unless
    ''' girisyeri is "(LOGO)" and the main-database branch runs unless it is "(RST)". Both fill the
    ''' same fisler table, each failure returns "&lt;err&gt;" with the error text, and success
    ''' returns "&lt;cok&gt;" plus the JSON objects.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function girisyukleme(mlzlist As String, kullist As String, tarih1 As String, tarih2 As String, isyerilist1 As String, isyerilist2 As String, ambarlist1 As String, ambarlist2 As String, girisyeri As String, cariref As String) As String
        Dim cevap As String
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Baglanti_Nesnesi2 As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim Komut2 As New SqlCommand

        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        If Baglanti_Nesnesi.State = ConnectionState.Open Then
            Komut.Connection = Baglanti_Nesnesi
            Komut.CommandText = "Set DateFormat dmy"
            Komut.ExecuteNonQuery()
        End If
        Baglanti_Nesnesi2.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqlrstveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi2.Open()
        If Baglanti_Nesnesi2.State = ConnectionState.Open Then
            Komut2.Connection = Baglanti_Nesnesi2
            Komut2.CommandText = "Set DateFormat dmy"
            Komut2.ExecuteNonQuery()
        End If
        Dim json As String = ""
        Dim detayhtml As String = ""

        ' Predefining every column as String gives rows from both sources one schema. Load appends
        ' rows by column name, adds reader columns that are missing here (such as CRKOD), and
        ' stores dates and IDs as text.
        Dim fisler As DataTable = New DataTable()
        fisler.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("ISL", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("TARIH", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("SAAT", Type.GetType("System.String")).DefaultValue = ""
        fisler.Columns.Add("FISNO", Type.GetType("System.String")).DefaultValue = ""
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
        fisler.Columns.Add("DETAY", Type.GetType("System.String")).DefaultValue = ""

        Dim itemmlz As String = ""
        ' "ABC- Name" gives the item code "ABC". "Tümü" or an empty value leaves itemmlz empty,
        ' which turns the item filter off in both branches.
        If mlzlist <> "Tümü" And mlzlist <> "" Then
            itemmlz = Split(mlzlist, "-")(0)
        End If
        If girisyeri <> "(LOGO)" Then
            Try
                Dim ek2 As String = ""
                ' The SESREF filter is added only for a specific session value, not for "Tümü",
                ' "(RST)", "(LOGO)" or an empty one.
                If girisyeri <> "Tümü" And girisyeri <> "(RST)" And girisyeri <> "(LOGO)" And girisyeri <> "" Then
                    ek2 = ek2 & " AND (SESREF=@sesref) "
                    ParametreEkle(Komut2, "@sesref", girisyeri)
                End If
                If kullist <> "Tümü" And kullist <> "" Then
                    Dim kulref As String
                    kulref = Split(kullist, "-")(0)
                    ek2 = ek2 & " AND (KULREF=@kulref) "
                    ParametreEkle(Komut2, "@kulref", kulref)
                End If
                If cariref <> "Tümü" And cariref <> "" Then
                    ek2 = ek2 & " AND (CARIREF=@cariref) "
                    ParametreEkle(Komut2, "@cariref", cariref)
                End If


                ' Both dates are required, and one date alone adds no filter. The strings are
                ' converted to Date with the current culture, and an unparsable string throws into
                ' the Catch, which returns "<err>".
                If tarih1 <> "" And tarih2 <> "" Then
                    Dim date1, date2 As Date
                    date1 = tarih1
                    date2 = tarih2
                    ek2 = ek2 & " AND (TARIH>='" & date1.ToShortDateString & " 00:00' AND TARIH<='" & date2.ToShortDateString & " 23:59')"
                End If
                ' This branch compares the whole dropdown string to CISYERI. The main-database
                ' branch parses the number before the comma instead.
                If isyerilist1 <> "Tümü" And isyerilist1 <> "" Then
                    ek2 = ek2 & " AND (CISYERI=@cisyeri) "
                    ParametreEkle(Komut2, "@cisyeri", isyerilist1)
                End If
                If isyerilist2 <> "Tümü" And isyerilist2 <> "" Then
                    ek2 = ek2 & " AND (GISYERI=@gisyeri) "
                    ParametreEkle(Komut2, "@gisyeri", isyerilist2)
                End If

                If ambarlist1 <> "Tümü" And ambarlist1 <> "" Then
                    ek2 = ek2 & " AND (CAMBAR=@cambar) "
                    ParametreEkle(Komut2, "@cambar", ambarlist1)
                End If
                If ambarlist2 <> "Tümü" And ambarlist2 <> "" Then
                    ek2 = ek2 & " AND (GAMBAR=@gambar) "
                    ParametreEkle(Komut2, "@gambar", ambarlist2)
                End If
                ' With an item filter, the distinct FISREF values of DEPOTRANS lines carrying that
                ' code are collected first. Each slip is then fetched by ID together with the
                ' other filters.
                Dim dizimlz As List(Of String) = New List(Of String)
                If itemmlz <> "" Then
                    Komut2.Connection = Baglanti_Nesnesi2
                    Komut2.CommandText = "Select * FROM DEPOTRANS ITEM WHERE CODE=@code"
                    ParametreEkle(Komut2, "@code", itemmlz)
                    Veri = Komut2.ExecuteReader()
                    While Veri.Read
                        If Not dizimlz.Contains(Veri.Item("FISREF").ToString) Then dizimlz.Add(Veri.Item("FISREF"))
                    End While
                    Veri.Close()
                    For t = 0 To dizimlz.Count - 1
                        Komut2.Connection = Baglanti_Nesnesi2
                        ' Only slips with ONAY='0' are returned, and ISL='RST' tags the source.
                        ' SAAT from FORMAT uses a 12-hour clock but is overwritten for these rows
                        ' further down.
                        Komut2.CommandText = "Select ID, ISL='RST', FISNO, GISYERI, GAMBAR, CISYERI, CAMBAR, KULREF, KUL, DETAY='', TARIH, FORMAT(TARIH,'hh:mm:ss') AS SAAT, CRKOD, CARI,TED,TAL,ACK FROM DEPOTRANSFIS WHERE ID=@id AND ONAY='0' " & ek2
                        ParametreEkle(Komut2, "@id", dizimlz(t).ToString)
                        Veri = Komut2.ExecuteReader()
                        fisler.Load(Veri)
                        Veri.Close()
                    Next

                Else
                    Komut2.Connection = Baglanti_Nesnesi2
                    Komut2.CommandText = "Select ID, ISL='RST', FISNO, GISYERI, GAMBAR, CISYERI, CAMBAR, KULREF, KUL, DETAY='',TARIH, FORMAT(TARIH,'hh:mm:ss') AS SAAT, CRKOD, CARI,TED,TAL,ACK FROM DEPOTRANSFIS WHERE ID<>'' AND ONAY='0' " & ek2
                    Veri = Komut2.ExecuteReader()
                    fisler.Load(Veri)
                    Veri.Close()
                End If
                ' At this point fisler holds only RST rows, so this loop builds their detail
                ' tables. The later LOGO loop checks ISL = "LOGO" and therefore never rebuilds
                ' them.
                For k As Integer = 0 To fisler.Rows.Count - 1
                    If fisler.Rows(k).Item("ISL") = "RST" Then
                        detayhtml = "<table class=""table table-striped table-bordered display table-hover dataTableSylechild""><thead><tr style=""background-color: #CCCCCC;""><th style=""width:200px"">Barkod</th><th style=""width:200px"">Kodu</th><th style=""width:300px"">Cinsi</th><th style=""width:100px"">Birim</th><th style=""width:100px"">Miktar</th></tr></thead><tbody> "
                        Komut2.Connection = Baglanti_Nesnesi2
                        ' Commas in MIKTAR become dots, and a null MIKTAR becomes '1'.
                        Komut2.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.BARCODE AS BARCODE, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'1') AS MIKTAR FROM DEPOTRANS ITEM WHERE FISREF=@fisref"
                        ParametreEkle(Komut2, "@fisref", fisler.Rows(k).Item("ID").ToString)
                        Veri = Komut2.ExecuteReader()
                        While Veri.Read
                            ' Barcode, code, name and unit are HTML-encoded. MIKTAR is written as
                            ' it comes.
                            detayhtml = detayhtml & "<tr style=""background-color: #FFFFFF;""><td>" & HttpUtility.HtmlEncode(Veri.Item("BARCODE")) & "</td><td>" & HttpUtility.HtmlEncode(Veri.Item("CODE")) & "</td><td>" & HttpUtility.HtmlEncode(Veri.Item("NAME")) & "</td><td>" & HttpUtility.HtmlEncode(Veri.Item("BIRIM")) & "</td><td >" & Veri.Item("MIKTAR") & "</td></tr>"

                        End While
                        Veri.Close()
                        detayhtml = detayhtml & "</tbody></table>"
                        ' The text TARIH is parsed back with CDate. A time of 14:05 gives SAAT
                        ' "14:05", and TARIH becomes day.month.year with two-digit day and month;
                        ' Year.ToString("00") keeps all four year digits.
                        fisler.Rows(k).Item("SAAT") = CDate(fisler.Rows(k).Item("TARIH")).Hour.ToString("00") & ":" & CDate(fisler.Rows(k).Item("TARIH")).Minute.ToString("00")
                        fisler.Rows(k).Item("TARIH") = CDate(fisler.Rows(k).Item("TARIH")).Day.ToString("00") & "." & CDate(fisler.Rows(k).Item("TARIH")).Month.ToString("00") & "." & CDate(fisler.Rows(k).Item("TARIH")).Year.ToString("00")

                        fisler.Rows(k).Item("DETAY") = detayhtml

                    End If

                Next

            Catch
                ' On failure both connections are closed and the main-database branch is skipped
                ' entirely.
                Baglanti_Nesnesi.Close()
                Baglanti_Nesnesi2.Close()
                cevap = "<err>" & Err.Description

                Return cevap
            End Try

        End If
        If girisyeri <> "(RST)" Then
            Dim ek2 As String = ""
            Try
                If kullist <> "Tümü" And kullist <> "" Then
                    Dim kulref As String
                    kulref = Split(kullist, "-")(0)
                    ' The first part of the "LOGICALREF-CODE" value is matched against SALESMANREF
                    ' here and against KULREF in the RST branch.
                    ek2 = ek2 & " AND (STFIC.SALESMANREF=@salesmanref) "
                    ParametreEkle(Komut, "@salesmanref", kulref)
                End If
                If girisyeri <> "Tümü" And girisyeri <> "(RST)" And girisyeri <> "(LOGO)" And girisyeri <> "" Then
                    ek2 = ek2 & " AND (STFIC.DOCODE=@docode) "
                    ParametreEkle(Komut, "@docode", girisyeri)
                End If
                If cariref <> "Tümü" And cariref <> "" Then
                    ek2 = ek2 & " AND (STFIC.CLIENTREF=@clientref) "
                    ParametreEkle(Komut, "@clientref", cariref)
                End If

                If tarih1 <> "" And tarih2 <> "" Then
                    Dim date1, date2 As Date
                    date1 = tarih1
                    date2 = tarih2
                    ek2 = ek2 & " AND (STFIC.DATE_>='" & date1.ToShortDateString & " 00:00' AND STFIC.DATE_<='" & date2.ToShortDateString & " 23:59')"
                End If
                ' Each division or warehouse value is parsed as in ambaryukle but without a
                ' fallback, so a non-numeric value throws into the Catch. "005, NAME" gives
                ' BRANCH='5'.
                If isyerilist1 <> "Tümü" And isyerilist1 <> "" Then
                    Dim arrstrTempArray() As String
                    Dim isyerino As Integer
                    arrstrTempArray = Split(isyerilist1, ",")
                    isyerino = CInt(arrstrTempArray(0))
                    ek2 = ek2 & " AND (STFIC.BRANCH='" & isyerino & "') "
                End If
                If isyerilist2 <> "Tümü" And isyerilist2 <> "" Then
                    Dim arrstrTempArray() As String
                    Dim isyerino As Integer
                    arrstrTempArray = Split(isyerilist2, ",")
                    isyerino = CInt(arrstrTempArray(0))
                    ek2 = ek2 & " AND (STFIC.COMPBRANCH='" & isyerino & "') "
                End If
                If ambarlist1 <> "Tümü" And ambarlist1 <> "" Then
                    Dim arrstrTempArray() As String
                    Dim isyerino As Integer
                    arrstrTempArray = Split(ambarlist1, ",")
                    isyerino = CInt(arrstrTempArray(0))
                    ek2 = ek2 & " AND (STFIC.SOURCEINDEX='" & isyerino & "') "
                End If
                If ambarlist2 <> "Tümü" And ambarlist2 <> "" Then
                    Dim arrstrTempArray() As String
                    Dim isyerino As Integer
                    arrstrTempArray = Split(ambarlist2, ",")
                    isyerino = CInt(arrstrTempArray(0))
                    ek2 = ek2 & " AND (STFIC.DESTINDEX='" & isyerino & "') "
                End If

                ' The item code is resolved through the ITEMREF values on DEPOTRANS lines in the
                ' second database. Those become STOCKREF matches on transfer lines (IOCODE=3,
                ' TRCODE=25) in the period table, then distinct fiche references, then one fiche
                ' query each. An item therefore finds main-database slips only if it also appears
                ' on a DEPOTRANS line.
                Dim dizimlz As List(Of String) = New List(Of String)
                Dim dizifis As List(Of String) = New List(Of String)
                If itemmlz <> "" Then
                    Komut2.Connection = Baglanti_Nesnesi2
                    Komut2.CommandText = "Select * FROM DEPOTRANS ITEM WHERE CODE=@code"
                    ParametreEkle(Komut2, "@code", itemmlz)
                    Veri = Komut2.ExecuteReader()
                    While Veri.Read
                        If Not dizimlz.Contains(Veri.Item("ITEMREF").ToString) Then dizimlz.Add(Veri.Item("ITEMREF"))
                    End While
                    Veri.Close()

                    If dizimlz.Count > 0 Then
                        For s = 0 To dizimlz.Count - 1
                            Komut.Connection = Baglanti_Nesnesi
                            Komut.CommandText = "Select * FROM " & sorgufirmalıdonemlı & "_STLINE ITEM WHERE ITEM.IOCODE=3 AND ITEM.TRCODE=25 AND ITEM.STOCKREF=@stockref"
                            ParametreEkle(Komut, "@stockref", dizimlz(s).ToString)
                            Veri = Komut.ExecuteReader()
                            While Veri.Read
                                If Not dizifis.Contains(Veri.Item("STFICHEREF").ToString) Then dizifis.Add(Veri.Item("STFICHEREF"))
                            End While
                            Veri.Close()
                        Next
                    End If
                    If dizifis.Count > 0 Then
                        For f = 0 To dizifis.Count - 1
                            Komut.Connection = Baglanti_Nesnesi
                            ' Only fiches with TRCODE=25 whose DOCTRACKINGNR is not 'RST' are
                            ' read. Division and warehouse labels are rebuilt as "NNN, NAME" to
                            ' match the dropdowns. SAAT joins hour, minute and second without
                            ' padding, so 9, 5 and 3 give "9:5:3".
                            Komut.CommandText = "Select STFIC.LOGICALREF AS ID, ISL='LOGO', STFIC.FICHENO AS FISNO, GISYERI=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIDIV DIV WHERE DIV.NR=STFIC.COMPBRANCH AND FIRMNR='" & firmasec & "'), GAMBAR=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIWHOUSE DIV WHERE DIV.NR=STFIC.DESTINDEX AND FIRMNR='" & firmasec & "'), CISYERI=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIDIV DIV WHERE DIV.NR=STFIC.BRANCH AND FIRMNR='" & firmasec & "'), CAMBAR=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIWHOUSE DIV WHERE DIV.NR=STFIC.SOURCEINDEX AND FIRMNR='" & firmasec & "'), STFIC.CAPIBLOCK_CREATEDBY AS KULREF, KUL=(SELECT NAME FROM L_CAPIUSER WHERE LOGICALREF=STFIC.CAPIBLOCK_CREATEDBY), DETAY='',FORMAT(STFIC.DATE_,'dd.MM.yyyy') AS TARIH, SAAT=(Convert(varchar(2), CAPIBLOCK_CREATEDHOUR) + ':' + CONVERT(varchar(2),CAPIBLOCK_CREATEDMIN) + ':' + CONVERT(varchar(2),CAPIBLOCK_CREATEDSEC) ),CRKOD=(SELECT CODE FROM " & sorgufirmalı & "_CLCARD WHERE LOGICALREF=STFIC.CLIENTREF),CARI=(SELECT DEFINITION_ FROM " & sorgufirmalı & "_CLCARD WHERE LOGICALREF=STFIC.CLIENTREF) FROM " & sorgufirmalıdonemlı & "_STFICHE STFIC WHERE STFIC.TRCODE=25 AND STFIC.DOCTRACKINGNR<>'RST' AND STFIC.LOGICALREF=@logicalref " & ek2
                            ParametreEkle(Komut, "@logicalref", dizifis(f).ToString)
                            Veri = Komut.ExecuteReader()
                            fisler.Load(Veri)
                            Veri.Close()
                        Next

                    End If
                Else
                    Komut.Connection = Baglanti_Nesnesi
                    Komut.CommandText = "Select STFIC.LOGICALREF AS ID, ISL='LOGO', STFIC.FICHENO AS FISNO, GISYERI=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIDIV DIV WHERE DIV.NR=STFIC.COMPBRANCH AND FIRMNR='" & firmasec & "'), GAMBAR=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIWHOUSE DIV WHERE DIV.NR=STFIC.DESTINDEX AND FIRMNR='" & firmasec & "'), CISYERI=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIDIV DIV WHERE DIV.NR=STFIC.BRANCH AND FIRMNR='" & firmasec & "'), CAMBAR=(SELECT convert(varchar(5),FORMAT(NR,'000'))  + ', ' + NAME  FROM L_CAPIWHOUSE DIV WHERE DIV.NR=STFIC.SOURCEINDEX AND FIRMNR='" & firmasec & "'), STFIC.CAPIBLOCK_CREATEDBY AS KULREF, KUL=(SELECT NAME FROM L_CAPIUSER WHERE LOGICALREF=STFIC.CAPIBLOCK_CREATEDBY), DETAY='',FORMAT(STFIC.DATE_,'dd.MM.yyyy') AS TARIH, SAAT=(Convert(varchar(2), CAPIBLOCK_CREATEDHOUR) + ':' + CONVERT(varchar(2),CAPIBLOCK_CREATEDMIN) + ':' + CONVERT(varchar(2),CAPIBLOCK_CREATEDSEC) ),CRKOD=(SELECT CODE FROM " & sorgufirmalı & "_CLCARD WHERE LOGICALREF=STFIC.CLIENTREF),CARI=(SELECT DEFINITION_ FROM " & sorgufirmalı & "_CLCARD WHERE LOGICALREF=STFIC.CLIENTREF) FROM " & sorgufirmalıdonemlı & "_STFICHE STFIC WHERE STFIC.TRCODE=25 AND STFIC.DOCTRACKINGNR<>'RST' " & ek2
                    Veri = Komut.ExecuteReader()
                    fisler.Load(Veri)
                    Veri.Close()
                End If

                ' Builds the detail table for each LOGO row. Code, name and unit come from
                ' subqueries on the item and unit tables.
                For k As Integer = 0 To fisler.Rows.Count - 1
                    If fisler.Rows(k).Item("ISL") = "LOGO" Then
                        detayhtml = "<table class=""table table-striped table-bordered display table-hover dataTableSylechild""><thead><tr style=""background-color: #CCCCCC;""><th style=""width:300px"">Kodu</th><th style=""width:500px"">Cinsi</th><th style=""width:100px"">Birim</th><th style=""width:100px"">Miktar</th></tr></thead><tbody> "

                        Komut.Connection = Baglanti_Nesnesi
                        Komut.CommandText = "Select ITEM.STOCKREF AS LOGICALREF,CODE=(Select CODE  FROM " & sorgufirmalı & "_ITEMS WHERE LOGICALREF=ITEM.STOCKREF), NAME=(Select NAME  FROM " & sorgufirmalı & "_ITEMS WHERE LOGICALREF=ITEM.STOCKREF), BIRIM=(Select CODE  FROM " & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=ITEM.UOMREF), ITEM.UOMREF AS BIRIMREF, ITEM.USREF AS UNITSETREF, ITEM.LOGICALREF AS ID, ISNULL(REPLACE(ITEM.AMOUNT,',','.'),'1') AS MIKTAR FROM " & sorgufirmalıdonemlı & "_STLINE ITEM WHERE ITEM.IOCODE=3 AND ITEM.STFICHEREF=@stficheref"
                        ParametreEkle(Komut, "@stficheref", fisler.Rows(k).Item("ID").ToString)
                        Veri = Komut.ExecuteReader()
                        While Veri.Read
                            detayhtml = detayhtml & "<tr style=""background-color: #FFFFFF;""><td>" & HttpUtility.HtmlEncode(Veri.Item("CODE")) & "</td><td>" & HttpUtility.HtmlEncode(Veri.Item("NAME")) & "</td><td>" & HttpUtility.HtmlEncode(Veri.Item("BIRIM")) & "</td><td >" & Veri.Item("MIKTAR") & "</td></tr>"

                        End While
                        Veri.Close()
                        detayhtml = detayhtml & "</tbody></table>"
                        fisler.Rows(k).Item("DETAY") = detayhtml
                    End If
                Next
            Catch
                Baglanti_Nesnesi.Close()
                Baglanti_Nesnesi2.Close()
                cevap = "<err>" & Err.Description
                Return cevap
            End Try
        End If

        ''''''''''''TABLEYI JSON A ÇEVİR''''''''''''''''
        fisler.AcceptChanges()
        json = DataTableToJson(fisler)
        Baglanti_Nesnesi.Close()
        Baglanti_Nesnesi2.Close()
        ' An empty table leaves json empty, and the method then returns "" rather than "<cok>".
        ' Two slips return "<cok>{...},{...}".
        If json <> "" Then
            cevap = "<cok>" & json
        Else
            cevap = ""
        End If

        Return cevap
    End Function
    ''' <summary>
    ''' The kulyet argument is replaced by the session value, and deletion is allowed only when its
    ''' second character is "1". "01" passes and "10" is refused.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Shared Function kayitsilme(secilenyukletex As String, kulyet As String) As String
        kulyet = HttpContext.Current.Session("kulyet")
        If Mid(kulyet, 2, 1) <> "1" Then
            Return "<err>Kullanıcı Silme Yetkisi Bulunamadı."
        End If
        Dim Baglanti_Nesnesi As New SqlConnection
        Dim Veri As SqlDataReader
        Dim Komut As New SqlCommand
        Dim Baglanti_Nesnesi3 As New SqlConnection
        Dim Komut2 As New SqlCommand


        If sqlserveradial = "" Then
            readsetting()
        End If
        Baglanti_Nesnesi.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqllogoveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi.Open()
        Baglanti_Nesnesi3.ConnectionString = "Data Source=" + sqlserveradial + "; Initial Catalog=" + sqlrstveritabanial + ";User ID=" + sqlserverkulal + "; Password=" + sqlserversifreal + ""
        Baglanti_Nesnesi3.Open()
        Dim logofisvar As Integer = 0
        Dim fisno As String = ""
        Try
            ' An empty selection deletes nothing and falls through to "ok".
            If secilenyukletex <> "" Then
                Dim references As List(Of String)
                Dim splits As String() = secilenyukletex.Split(New Char() {","c})

                references = splits.ToList()


                ' Each comma-separated ID is handled on its own. The slip's FISNO is read from the
                ' second database, and the slip is deleted only when no main-database fiche in the
                ' current period has that FICHENO.
                For w As Integer = 0 To references.Count - 1
                    logofisvar = 0
                    Komut2.Connection = Baglanti_Nesnesi3
                    Komut2.CommandText = "Select * FROM DEPOTRANSFIS WHERE ID=@id"
                    ParametreEkle(Komut2, "@id", references(w).ToString)
                    Veri = Komut2.ExecuteReader()
                    While Veri.Read
                        fisno = Veri.Item("FISNO").ToString
                    End While
                    Veri.Close()
                    Komut.Connection = Baglanti_Nesnesi
                    Komut.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_STFICHE WHERE FICHENO=@ficheno"
                    ParametreEkle(Komut, "@ficheno", fisno)
                    Veri = Komut.ExecuteReader()
                    While Veri.Read
                        logofisvar = 1
                    End While
                    Veri.Close()
                    If logofisvar = 0 Then
                        Komut2.Connection = Baglanti_Nesnesi3
                        ' The header is deleted first, then its lines, which reference the same ID
                        ' through FISREF. ParametreEkle updates the existing @id parameter instead
                        ' of adding it again.
                        Komut2.CommandText = "DELETE FROM DEPOTRANSFIS WHERE ID=@id"
                        ParametreEkle(Komut2, "@id", references(w).ToString)
                        Komut2.ExecuteNonQuery()


                        Komut2.Connection = Baglanti_Nesnesi3
                        Komut2.CommandText = "DELETE FROM DEPOTRANS WHERE FISREF=@id"
                        ParametreEkle(Komut2, "@id", references(w).ToString)
                        Komut2.ExecuteNonQuery()

                    End If

                Next

            End If

            Baglanti_Nesnesi3.Close()
        Catch
            Baglanti_Nesnesi3.Close()
            Baglanti_Nesnesi.Close()
            Return "<err>" & Err.Description
        End Try
        ' The second-database connection is closed inside the Try on success, and the main one is
        ' closed here.
        Baglanti_Nesnesi.Close()

        Return "ok"
    End Function

End Class
