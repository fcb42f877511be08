Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Web.Script.Services
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml
Imports System.Text.Encoding

''' <summary>
''' Code-behind for a warehouse counting page. Its Shared page methods are called from the browser
''' and work on two catalogs on the same server. The catalog named by sqllogoveritabanial holds
''' firms, divisions, warehouses, items, units, barcodes and stock totals. The catalog named by
''' sqlrstveritabanial holds the count lines (DEPOSAYIMTRANS), their serial/lot rows
''' (DEPOSAYIMSERILOT), receipt headers (DEPOSAYIMFIS) and users (DEPOUSER). Each method opens and
''' closes its own connections, so nothing is carried between calls except the session rights value
''' and the settings fields.
''' </summary>
Public Class sayim
    Inherits System.Web.UI.Page
    Public menustr As String = ""
    Public girisbilgi As String = ""
    Public anduygulamalink As String = ""
    ''' <summary>
    ''' Shared fields belong to the class, not to the page instance, so one value is seen by every
    ''' request and user of the application; instance fields such as GuidRef are created again on
    ''' each request.
    ''' </summary>
    Public Shared siparistoplami As String = ""
    Public Shared satinalmatoplami As String = ""
    Public Shared isyeriitem As String = ""
    Public Shared ambaritem As String = ""
    Public GuidRef As String = ""
    ''' <summary>
    ''' Overwritten with GetVersion() on every page load, so every session sees the value from the
    ''' most recent load.
    ''' </summary>
    Public Shared vers As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        vers = GetVersion()

        Dim logocon As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        ' Settings are read only while the server name is still empty. Most page methods repeat
        ' this check before building connection strings. serilotkaydet, secilenurunsil, tumurunsil
        ' and birimguncelle skip it and rely on an earlier call having filled the settings.
        If sqlserveradial = "" Then readsetting()
        ' The first 8 characters of a GUID string are the hex digits before its first dash, so
        ' each request gets a fresh 8-character token.
        GuidRef = Mid(System.Guid.NewGuid().ToString(), 1, 8)
        Dim mesaj As String = ""
        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()
        logocmd.Connection = logocon
        ' Selects firm firmasec together with the start and end dates of period donemsec,
        ' formatted dd.MM.yyyy by subqueries on L_CAPIPERIOD. When the period row is missing,
        ' those columns come back NULL and print as empty text.
        logocmd.CommandText = "Select FIRM.NR,FIRM.NAME,BEGDATE=(Select FORMAT(BEGDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR='" & donemsec & "'),ENDDATE=(Select FORMAT(ENDDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR='" & donemsec & "') FROM L_CAPIFIRM  FIRM Where NR='" & firmasec & "'"
        dr = logocmd.ExecuteReader()
        While dr.Read()
            ' The label reads "firm- name   period- (start-end)   (catalog)   (catalog) - ". If no
            ' firm row matches, the label keeps its markup text; if several match, the last one
            ' read wins.
            datatex.Text = firmasec & "- " & dr("NAME").ToString & "   " & donemsec & "- (" & dr("BEGDATE").ToString & "-" & dr("ENDDATE").ToString & ")   (" & sqllogoveritabanial & ")   (" & sqlrstveritabanial & ") - "
        End While
        dr.Close()
        logocon.Close()

    End Sub
    ''' <summary>
    ''' Reads the column names once, then writes each row as {"col":"value",...}, joining rows with
    ''' commas and adding no enclosing brackets, the same shape DataTableToJson returns. Every value
    ''' is written as quoted text through ToString, so numbers lose their type and DBNull becomes
    ''' "". Occurrences of My.Resources.tirnak are replaced by an apostrophe. Any exception, even
    ''' midway, returns "" and drops the partial output. Example: two rows with A=1 give
    ''' {"A":"1"},{"A":"1"}.
    ''' </summary>
    Private Shared Function ConvertDataReaderToJSON(ByVal rdr As SqlDataReader) As String
        Try
            Dim c As Integer = rdr.FieldCount - 1
            Dim columns(c) As String      'Contains the column names
            'First get the column names
            For i As Integer = 0 To c
                columns(i) = rdr.GetName(i)
            Next

            ' Read the rows and create JSON
            Dim rowPrefix As String = "{"
            Dim result As New System.Text.StringBuilder()

            Do While rdr.Read()
                Dim fieldPrefix As String = String.Empty
                Dim values(c) As Object   'Values of the fields in a row
                ' GetValues fills the array in column order, which is why values(i) pairs with
                ' columns(i) in the loop below.
                rdr.GetValues(values)
                result.Append(rowPrefix)
                For i As Integer = 0 To c
                    ' fieldPrefix is empty for the first field of a row and a comma afterwards.
                    ' For example, the second field writes ,"NAME":"text".
                    result.AppendFormat("{0}""{1}""" & ":" & """{2}""", fieldPrefix, columns(i).ToString(), Replace(values(i).ToString(), My.Resources.tirnak, "'"))
                    'Prepend a comma for the next field.
                    fieldPrefix = ","
                Next
                result.Append("}")
                rowPrefix = ",{"  'Prepend for the next row
            Loop
            Return result.ToString()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' JavaScriptSerializer writes a JSON array of objects. Mid(...,2) drops the leading "[" and
    ''' TrimEnd drops the trailing "]", leaving a bare comma-separated object list. An empty table
    ''' serializes to "[]", which becomes "", and that is what the callers' cokdata &lt;&gt; ""
    ''' tests detect. Every row is an object, so the text always ends in "}]" and TrimEnd removes
    ''' exactly one bracket.
    ''' </summary>
    Public Shared Function DataTableToJson(dt As DataTable) As String
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        ' Raising the limit lets large replies pass, such as 100 items that each carry an HTML
        ' stock table, where the serializer's default maximum would be exceeded.
        serializer.MaxJsonLength = Int32.MaxValue - 3

        Dim rows As New List(Of Dictionary(Of String, Object))()
        Dim row As Dictionary(Of String, Object)

        For Each dr As DataRow In dt.Rows
            row = New Dictionary(Of String, Object)()
            For Each col As DataColumn In dt.Columns
                row.Add(col.ColumnName, dr(col))
            Next
            rows.Add(row)
        Next
        Return Mid(serializer.Serialize(rows), 2).TrimEnd("]"c)
    End Function

    <WebMethod()>
    Public Shared Function onaybekleyenyukleme(ByVal sesref As String) As String
        Dim logocon As New SqlConnection
        Dim logocmd As New SqlCommand
        Dim dr As SqlDataReader

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        Dim sayi As Integer = 0

        logocmd.Connection = logocon
        logocmd.CommandText = "Select * FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3)"
        dr = logocmd.ExecuteReader()
        While dr.Read()
            sayi = sayi + 1
        End While
        dr.Close()
        logocon.Close()
        Return sayi
    End Function
    <WebMethod()>
    Public Shared Function isyeri1yukleme(ByVal userid As String, ByVal isyeri1 As String) As String
        Dim logocon As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand

        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        Dim sonuc As String = ""
        Dim selected As String = ""
        Dim divno As Double = 0
        Dim AyetkiD As String = ""

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "Select AYETKI FROM DEPOUSER WHERE REF=@ref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@ref", userid)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            ' If several DEPOUSER rows share the reference, the last one read wins. If there is
            ' none, AyetkiD stays "" and no division passes the test below.
            AyetkiD = dr("AYETKI")
        End While
        dr.Close()

        logocmd.Connection = logocon
        logocmd.CommandText = "Select * FROM L_CAPIDIV Where FIRMNR='" & firmasec & "' ORDER BY LOGICALREF ASC"
        dr = logocmd.ExecuteReader()
        While dr.Read()
            divno = dr("NR")
            ' A division passes when "-n_" occurs in AYETKI, where n is its number without
            ' padding. Example: with AYETKI "-1_0--2_5-", divisions 1 and 2 pass and division 3
            ' does not.
            If InStr(AyetkiD, "-" & divno & "_") > 0 Then
                ' divno is a Double, and ToString("000") turns 1 into "001". So isyeri1 must be
                ' exactly "001, Name" to be selected.
                If isyeri1 = (divno.ToString("000") & ", " & dr("NAME")) Then
                    sonuc = sonuc & "<option selected value='" & divno.ToString("000") & ", " & dr("NAME") & "'>" & divno.ToString("000") & ", " & dr("NAME") & "</Option>"
                Else
                    sonuc = sonuc & "<option value='" & divno.ToString("000") & ", " & dr("NAME") & "'>" & divno.ToString("000") & ", " & dr("NAME") & "</Option>"
                End If
            End If
        End While
        dr.Close()

        logocon.Close()
        logocon1.Close()
        Return sonuc & "-#-"
    End Function
    <WebMethod()>
    Public Shared Function ambaryukle(ByVal userid As String, ByVal isyeri As String, ByVal ambar1 As String) As String
        Dim logocon As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand

        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        Dim sonuc As String = ""
        Dim selected As String = ""
        Dim divno As Double = 0
        Dim AyetkiS As String = ""

        Dim isyerino As Integer
        Try
            ' Example: isyeri "001, Name" splits to "001", which converts to 1. An empty or
            ' non-numeric first part throws, and -1 is used instead.
            isyerino = Split(isyeri, ",")(0)
        Catch
            isyerino = -1
        End Try

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "Select AYETKI FROM DEPOUSER WHERE REF=@ref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@ref", userid)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            AyetkiS = dr("AYETKI")
        End While
        dr.Close()

        logocmd.Connection = logocon
        logocmd.CommandText = "Select * FROM L_CAPIWHOUSE Where FIRMNR='" & firmasec & "' AND DIVISNR='" & isyerino & "' ORDER BY LOGICALREF ASC"
        dr = logocmd.ExecuteReader()
        While dr.Read()
            divno = dr("NR")
            ' Warehouses are tested with "_n-", the part after the underscore in each pair. With
            ' AYETKI "-1_0--2_5-", warehouses 0 and 5 pass. The search covers the whole string,
            ' not only the pair of the chosen division.
            If InStr(AyetkiS, "_" & divno & "-") > 0 Then
                If ambar1 = (divno.ToString("000") & ", " & dr("NAME")) Then
                    sonuc = sonuc & "<option selected value='" & divno.ToString("000") & ", " & dr("NAME") & "'>" & divno.ToString("000") & ", " & dr("NAME") & "</Option>"
                Else
                    sonuc = sonuc & "<option value='" & divno.ToString("000") & ", " & dr("NAME") & "'>" & divno.ToString("000") & ", " & dr("NAME") & "</Option>"
                End If
            End If
        End While
        dr.Close()

        logocon.Close()
        Return sonuc & "-#-"
    End Function
    <WebMethod(EnableSession:=True)>
    Public Shared Function Satelyukleme(ByVal userid As String, ByVal pass As String) As String
        Dim logocon As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        Dim ayetki As New DataTable()
        ' Load matches reader columns to these declared columns by name and adds any others. The
        ' declared columns fix the table's shape even when DEPOUSER has no rows.
        ayetki.Columns.Add("REF", Type.GetType("System.String")).DefaultValue = "0"
        ayetki.Columns.Add("KUL", Type.GetType("System.String")).DefaultValue = ""
        ayetki.Columns.Add("PASS", Type.GetType("System.String")).DefaultValue = ""
        ayetki.Columns.Add("YETKI", Type.GetType("System.String")).DefaultValue = "0000000"
        ayetki.Columns.Add("CISAMB", Type.GetType("System.String")).DefaultValue = ""
        ayetki.Columns.Add("GISAMB", Type.GetType("System.String")).DefaultValue = ""
        ayetki.Columns.Add("AYETKI", Type.GetType("System.String")).DefaultValue = ""

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "Select * FROM DEPOUSER"
        dr = logocmd1.ExecuteReader()
        ayetki.Load(dr)
        dr.Close()

        Dim sonuc As String = ""
        Dim kul As String = ""
        Dim yetki As String = "00000000"
        Dim pas As String = ""
        Dim girismesaj As String = "err"
        Dim adsoyad As String = ""
        Dim sirano As String = ""
        Dim cisambss As String = ""
        Dim cisambdk As String = ""
        Dim gisambss As String = ""
        Dim gisambdk As String = ""
        Dim ksline As String = ""
        ' Each setting that is neither empty nor "-1" adds an IN filter, pasted into the SQL text
        ' as a list. Example: userfirma "1,3" adds "AND FIRMNR IN(1,3)".
        If userfirma <> "" And userfirma <> "-1" Then ksline = ksline + "  AND FIRMNR IN(" & userfirma & ")"
        If usergrup1 <> "" And usergrup1 <> "-1" Then ksline = ksline + "  AND GROUPS1 IN(" & usergrup1 & ")"
        If usergrup2 <> "" And usergrup2 <> "-1" Then ksline = ksline + "  AND GROUPS2 IN(" & usergrup2 & ")"
        If usergrup3 <> "" And usergrup3 <> "-1" Then ksline = ksline + "  AND GROUPS3 IN(" & usergrup3 & ")"
        If usergrup4 <> "" And usergrup4 <> "-1" Then ksline = ksline + "  AND GROUPS4 IN(" & usergrup4 & ")"
        If usergrup5 <> "" And usergrup5 <> "-1" Then ksline = ksline + "  AND GROUPS5 IN(" & usergrup5 & ")"

        logocmd.Connection = logocon
        logocmd.CommandText = "Select * FROM L_CAPIUSER Where LOGICALREF<>0 " & ksline & " ORDER BY LOGICALREF ASC"
        dr = logocmd.ExecuteReader()
        While dr.Read()
            If Trim(userid) = "0" Then
                girismesaj = "first"
                ' No user has been chosen yet, so every row is listed and the status is "first"
                ' whatever the password.
                sonuc = sonuc & "<option value='" & dr("LOGICALREF") & "-" & dr("NAME") & "'>" & dr("NAME") & "</Option>"
            Else
                If Trim(userid) <> "" And dr("LOGICALREF").ToString = Trim(userid) Then
                    sirano = dr("LOGICALREF")
                    adsoyad = dr("NAME")
                    ' When DEPOUSER has no rows at all, a user found in L_CAPIUSER gets status
                    ' "ok" and a rights string of seventeen 1s, and no password is compared.
                    If ayetki.Rows.Count = 0 Then
                        girismesaj = "ok"
                        yetki = "11111111111111111"
                    End If

                    For i As Integer = 0 To ayetki.Rows.Count - 1
                        ' The rights string is taken from the matching row even when the password
                        ' differs. The status then stays "err", and the session value below stores
                        ' rights only for "ok". With several rows for one REF, the last one
                        ' decides.
                        If ayetki.Rows(i).Item("REF") = dr("LOGICALREF").ToString Then
                            yetki = ayetki.Rows(i).Item("YETKI")
                            If ayetki.Rows(i).Item("PASS") = pass Then
                                Try
                                    ' CISAMB is read as "a_b", with each part read in its own Try.
                                    ' A value without an underscore still yields its first part,
                                    ' and a missing part or an unreadable value falls back to "0".
                                    ' Example: "3_12" gives 3 and 12, while "3" gives 3 and 0.
                                    cisambss = Split(ayetki.Rows(i).Item("CISAMB"), "_")(0)
                                Catch
                                    cisambss = "0"
                                End Try
                                Try
                                    cisambdk = Split(ayetki.Rows(i).Item("CISAMB"), "_")(1)
                                Catch
                                    cisambdk = "0"
                                End Try

                                Try
                                    gisambss = Split(ayetki.Rows(i).Item("GISAMB"), "_")(0)
                                Catch
                                    gisambss = "0"
                                End Try
                                Try
                                    gisambdk = Split(ayetki.Rows(i).Item("GISAMB"), "_")(1)
                                Catch
                                    gisambdk = "0"
                                End Try

                                pas = pass
                                girismesaj = "ok"
                            Else
                                girismesaj = "err"
                            End If
                        End If
                    Next
                    ' Only the matched user's option carries selected; all other users are still
                    ' listed so the client can switch.
                    sonuc = sonuc & "<option value='" & dr("LOGICALREF") & "-" & dr("NAME") & "' selected=""true"">" & dr("NAME") & "</Option>"
                Else
                    sonuc = sonuc & "<option value='" & dr("LOGICALREF") & "-" & dr("NAME") & "'>" & dr("NAME") & "</Option>"
                End If
            End If
        End While
        dr.Close()
        logocon.Close()
        logocon1.Close()
        ' The rights that the other page methods check are those of this login, kept on the server.
        If Trim(userid) <> "0" Then HttpContext.Current.Session("kulyet") = If(girismesaj = "ok", yetki, "")
        Return sonuc & "-#-" & sirano & "-#-" & adsoyad & "-#-" & yetki & "-#-" & pas & "-#-" & girismesaj & "-#-" & Trim(cisambss) & "-#-" & Trim(cisambdk) & "-#-" & Trim(gisambss) & "-#-" & Trim(gisambdk) & "-#-"
    End Function
    <WebMethod()>
    Public Shared Function Stokyukleme(ByVal barkodkodack As String, ByVal cikisambarno As String) As String
        Dim logocon As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.Close()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            ' Sets this connection's date order to day-month-year, so the literal date strings
            ' pasted into later queries on it are read in that order.
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        Dim barkoddizi(4) As String
        Dim barkodref As Integer = 0
        Dim unitlineref As Integer = 0
        Dim barkodtyp As Integer = 0
        Dim barkodshift As Integer = 0
        Dim kriter As String = ""
        Dim unitkosul As String = ""
        Dim cokdata As String = ""
        Dim unitkosul1 As String = ""

        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("AMBARMIKTAR", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("ATOPLAM", Type.GetType("System.String")).DefaultValue = ""

        Dim ambarno As Integer = 0
        ' The warehouse argument has the form "NNN, Name", and only the number before the comma is
        ' kept, so "002, Name" gives 2. An empty argument leaves 0. A non-numeric first part
        ' throws out of the method, because this line sits before the Try.
        If cikisambarno <> "" Then ambarno = Split(cikisambarno, ",")(0)

        Dim strkriter As String = ""
        Dim miktar As Double = 1
        Dim ambartoplam As String = ""

        Try
            If barkodkodack <> "" Then
                ' Codes starting with 27, 28 or 29 are looked up by their first 7 characters only,
                ' because the rest of such a code is read below as a quantity. Any other code is
                ' looked up whole.
                If Mid(barkodkodack, 1, 2) = "27" Or Mid(barkodkodack, 1, 2) = "28" Or Mid(barkodkodack, 1, 2) = "29" Then
                    strkriter = Mid(barkodkodack, 1, 7)
                Else
                    strkriter = barkodkodack
                End If
                'unitbarcode üzerinde barkodun quantity değeri kullanmaktayız

                logocmd.Connection = logocon
                ' sorgufirmalı is pasted in as the table-name prefix, because table names cannot
                ' be parameters; the barcode itself goes through @barkod. When several rows match,
                ' the last one read sets all four values.
                logocmd.CommandText = "Select * FROM " & sorgufirmalı & "_UNITBARCODE WHERE BARCODE=@barkod"
                logocmd.Parameters.Clear()
                parametreekle(logocmd, "@barkod", strkriter)
                dr = logocmd.ExecuteReader()
                While dr.Read()
                    barkodref = dr("ITEMREF")
                    unitlineref = dr("UNITLINEREF")
                    barkodtyp = dr("TYP")
                    barkodshift = dr("WBARCODESHIFT")
                End While
                dr.Close()
                If barkodref > 0 Then
                    If barkodtyp = 1 Then
                        Try
                            ' For TYP 1, the characters from position 8 (up to 12 of them) get a
                            ' comma inserted 5 - WBARCODESHIFT characters in and are converted to
                            ' Double. Example: "2712345012345" yields "012345". With shift 0 that
                            ' becomes "01234,5", read as 1234.5 where the culture uses a decimal
                            ' comma. Text that is too short, or a failed conversion, falls back to
                            ' 1.
                            miktar = Mid(barkodkodack, 8, 12).ToString.Insert(5 - barkodshift, ",")
                        Catch
                            miktar = 1
                        End Try
                    End If
                    logocon.Close()
                    ' The quantity is sent with a dot decimal, for example
                    ' "<barkod>125<>7<>1234.5<>". Barcode types other than 1 keep the default
                    ' quantity of 1.
                    Return "<barkod>" & barkodref & "<>" & unitlineref & "<>" & miktar.ToString.Replace(",", ".") & "<>"
                Else
                    Dim barkodserref As Integer = 0
                    logocmd.Connection = logocon
                    logocmd.CommandText = "Select * FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE SLTYPE='2' AND CODE=@kod"
                    logocmd.Parameters.Clear()
                    parametreekle(logocmd, "@kod", Trim(barkodkodack))
                    dr = logocmd.ExecuteReader()
                    While dr.Read()
                        barkodserref = dr("ITEMREF")
                    End While
                    dr.Close()

                    If barkodserref > 0 Then
                        logocon.Close()
                        Return "<barkod>" & barkodserref & "<>0<>1<>"
                    End If

                End If

                ' Neither a barcode nor a serial code was found. The search text now matches
                ' anywhere in the item code or name through LIKE with @ara, so "ab" finds "xabz".
                kriter = " AND (ITEM.CODE LIKE '%' + @ara + '%' OR ITEM.NAME LIKE '%' + @ara + '%')"
                unitkosul = " WHERE UNITSETREF=ITEM.UNITSETREF AND MAINUNIT=1"
                ' The unit shown is the item's main unit unless the barcode step found a unit
                ' line, in which case that line is used instead.
                If unitlineref > 0 Then unitkosul = " WHERE LOGICALREF='" & unitlineref & "'"

                logocmd.Connection = logocon
                ' Returns up to 100 items with ACTIVE 0 and CARDTYPE other than 22, each with its
                ' unit code, unit line ref and AMBARMIKTAR. AMBARMIKTAR is the sum of ONHAND in
                ' warehouse ambarno up to today. ISNULL turns a missing unit or missing stock into
                ' empty text.
                logocmd.CommandText = "Select TOP 100 ITEM.LOGICALREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, BIRIM=ISNULL((SELECT CODE FROM " & sorgufirmalı & "_UNITSETL " & unitkosul & "),''), BIRIMREF=ISNULL((SELECT LOGICALREF FROM " & sorgufirmalı & "_UNITSETL " & unitkosul & "),''), ISNULL(UNITSETREF,'0') AS UNITSETREF, AMBARMIKTAR=ISNULL((SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = '" & ambarno & "') AND (STOCKREF = ITEM.LOGICALREF) AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & Date.Now.Date & "')),'') FROM " & sorgufirmalı & "_ITEMS ITEM WHERE ITEM.ACTIVE=0 AND ITEM.CARDTYPE<>22" & kriter
                logocmd.Parameters.Clear()
                parametreekle(logocmd, "@ara", barkodkodack)
                dr = logocmd.ExecuteReader()
                ToplamData.Load(dr)
                dr.Close()
                ' For each item found, another query lists every warehouse of the firm with its
                ' stock of that item and stores the rows as an HTML table in ATOPLAM. A search can
                ' therefore run up to 100 extra queries.
                For i As Integer = 0 To ToplamData.Rows.Count - 1
                    ' Reset for each item so that each row gets only its own table.
                    ambartoplam = "<table class=""table table-striped table-bordered display table-hover dataTableSylechild""><thead><tr style=""background-color: #CCCCCC;""><th style=""width:70%"">Ambar</th><th style=""width:30%"">Bakiye</th></tr></thead><tbody> "
                    logocmd.Connection = logocon
                    logocmd.CommandText = "Select NR,NAME, AMBARTOPLAM=ISNULL((SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = AMB.NR) AND (STOCKREF = '" & ToplamData.Rows(i).Item("LOGICALREF") & "') AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & Date.Now.Date & "')),'') FROM L_CAPIWHOUSE AMB Where AMB.FIRMNR='" & firmasec & "' ORDER BY AMB.LOGICALREF ASC"
                    dr = logocmd.ExecuteReader()
                    While dr.Read()
                        ambartoplam = ambartoplam & "<tr style=""background-color: #FFFFFF;""><td>" & dr("NR") & "-" & dr("NAME") & "</td><td>" & dr("AMBARTOPLAM") & "</td></tr>"
                    End While
                    dr.Close()
                    ambartoplam = ambartoplam & "</tbody></table>"
                    ToplamData.Rows(i).Item("ATOPLAM") = ambartoplam
                Next
                ' A search with no matches gives "" here, and the method then returns "".
                cokdata = DataTableToJson(ToplamData)

                logocon.Close()
                If cokdata <> "" Then
                    Return "<cok>" & cokdata
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
            logocon.Close()
            ' Err.Description holds the message of the exception caught here; logocon is closed
            ' before replying.
            Return "<err>" & Err.Description
        End Try
        Return ""
    End Function

    <WebMethod()>
    Public Shared Function girisyukleme(ByVal sesref As String) As String
        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Set DateFormat dmy"
            logocmd1.ExecuteNonQuery()
        End If

        Dim barkoddizi(4) As String
        Dim j As Integer = 0
        Dim barkodkodack As String = ""
        Dim cokdata As String = ""
        Dim sonuc As String = ""

        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("BARCODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("DMIKTAR", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("SRLOK", Type.GetType("System.String")).DefaultValue = "0"

        Dim birimOption As String = ""

        Try
            logocmd1.Connection = logocon1
            ' MIKTAR and DMIKTAR come back with any comma replaced by a dot, and ISNULL gives "0"
            ' for missing values.
            logocmd1.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(REPLACE(ITEM.MIKTAR,',','.'),'0') AS MIKTAR, ISNULL(REPLACE(ITEM.DMIKTAR,',','.'),'0') AS DMIKTAR, ITEM.TRACKTYPE AS TRACKTYPE, ITEM.BARCODE AS BARCODE, ITEM.TRACKTYPE AS TRACKTYPE, SRLOK='0' FROM DEPOSAYIMTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
            logocmd1.Parameters.Clear()
            parametreekle(logocmd1, "@sesref", sesref)
            dr = logocmd1.ExecuteReader()
            ToplamData.Load(dr)
            dr.Close()

            For i As Integer = 0 To ToplamData.Rows.Count - 1
                birimOption = ""
                logocmd.Connection = logocon
                logocmd.CommandText = "SELECT * FROM " & sorgufirmalı & "_UNITSETL WHERE UNITSETREF='" & ToplamData.Rows(i).Item("UNITSETREF") & "'"
                dr = logocmd.ExecuteReader()
                While dr.Read()
                    ' BIRIMREF is text and LOGICALREF is a number; they are compared through
                    ' implicit conversion.
                    If ToplamData.Rows(i).Item("BIRIMREF") = dr("LOGICALREF") Then
                        birimOption = birimOption & "<option selected='selected' value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                    Else
                        birimOption = birimOption & "<option value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                    End If
                End While
                dr.Close()
                ToplamData.Rows(i).Item("BIRIM") = birimOption

                Dim serilot As Double = 0
                logocmd1.Connection = logocon1
                ' Sums the quantities already assigned to this line in DEPOSAYIMSERILOT, which
                ' links to the line by DTRANSREF = line ID. With no rows the sum is 0.
                logocmd1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSAYIMSERILOT WHERE DTRANSREF='" & ToplamData.Rows(i).Item("ID") & "'"
                dr = logocmd1.ExecuteReader()
                While dr.Read()
                    serilot = dr("MIKTAR")
                End While
                dr.Close()

                ' MIKTAR carries a dot decimal from the query and is turned back to a comma, so it
                ' converts to Double the same way serilot does under a decimal-comma culture.
                ' Example: MIKTAR "3" with lot rows 2 and 1 gives "1", while lot row 2 alone
                ' leaves "0". The next two checks force "0" when either quantity is zero or
                ' negative, so a line of 0 with no lot rows is never marked complete.
                If Replace(ToplamData.Rows(i).Item("MIKTAR"), ".", ",") = serilot Then ToplamData.Rows(i).Item("SRLOK") = "1"
                If ToplamData.Rows(i).Item("MIKTAR") <= 0 Then ToplamData.Rows(i).Item("SRLOK") = "0"
                If serilot <= 0 Then ToplamData.Rows(i).Item("SRLOK") = "0"
                dr.Close()
            Next
            ' Accepts the row edits before serializing; DataTableToJson reads the current values
            ' of each row.
            ToplamData.AcceptChanges()
            cokdata = DataTableToJson(ToplamData)
            logocon.Close()
            logocon1.Close()
            If cokdata <> "" Then
                Return "<cok>" & cokdata
            Else
                Return ""
            End If
        Catch ex As Exception
            logocon.Close()
            Return "<err>" & Err.Description
        End Try
    End Function
    <WebMethod()>
    Public Shared Function secilenurunyukleme(ByVal sesref As String, ByVal user As String, ByVal secilenyukletex As String, ByVal cikisambarno As String) As String
        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Set DateFormat dmy"
            logocmd1.ExecuteNonQuery()
        End If

        Dim barkoddizi(4) As String
        Dim j As Integer = 0
        Dim barkodkodack As String = ""
        Dim cokdata As String = ""
        Dim sonuc As String = ""

        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("BARCODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("MIKTAR", Type.GetType("System.String")).DefaultValue = "1"
        ToplamData.Columns.Add("DMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("SRLOK", Type.GetType("System.String")).DefaultValue = "0"

        Dim birimOption As String = ""
        ' Today's date as dd.MM.yyyy, which the dmy date format set above reads correctly.
        Dim datatarihi As String = Format(Date.Now.Day, "00") & "." & Format(Date.Now.Month, "00") & "." & Date.Now.Year

        Dim ambarno As Integer = 0
        If cikisambarno <> "" Then ambarno = Split(cikisambarno, ",")(0)

        Try
            If secilenyukletex <> "" Then
                ' An entry with fewer than three "<>" parts makes the indexes below throw; the
                ' error is caught and returned as "<err>".
                Dim bilgisecilen As String() = secilenyukletex.Split(","c)
                Dim secilenliste As List(Of String) = bilgisecilen.ToList

                For i As Integer = 0 To secilenliste.Count - 1
                    logocmd.Connection = logocon
                    ' For each entry, reads the item with the code of the chosen unit and the
                    ' first barcode of that item in that unit. The requested quantity goes through
                    ' @miktar, so it is returned exactly as sent.
                    logocmd.CommandText = "Select ITEM.LOGICALREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, BIRIM=ISNULL((SELECT CODE FROM " & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=@birimref),''), BIRIMREF=ISNULL((SELECT LOGICALREF FROM " & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=@birimref),''), BARCODE=ISNULL((SELECT TOP 1 BARCODE FROM " & sorgufirmalı & "_UNITBARCODE WHERE ITEMREF=@itemref AND UNITLINEREF=@birimref),''), ISNULL(UNITSETREF,'0') AS UNITSETREF, ID=0, MIKTAR=@miktar, DMIKTAR='0', ITEM.TRACKTYPE AS TRACKTYPE, SRLOK='0' FROM " & sorgufirmalı & "_ITEMS ITEM WHERE ITEM.LOGICALREF=@itemref"
                    logocmd.Parameters.Clear()
                    parametreekle(logocmd, "@birimref", Split(secilenliste.Item(i), "<>")(1))
                    parametreekle(logocmd, "@itemref", Split(secilenliste.Item(i), "<>")(0))
                    parametreekle(logocmd, "@miktar", Split(secilenliste.Item(i), "<>")(2))
                    dr = logocmd.ExecuteReader()
                    ' Load appends each item's row to ToplamData. An unknown itemref adds nothing,
                    ' so that entry is dropped without any message.
                    ToplamData.Load(dr)
                    dr.Close()
                Next i
                Dim kulref, kuladi As String

                kulref = ""
                kuladi = ""

                Try
                    ' user has the form "ref-name". With no dash, the second index throws, and
                    ' both values fall back to "0" and "" even though the first part had been
                    ' read. A name containing a dash keeps only its text up to that dash.
                    kulref = Split(user, "-")(0)
                    kuladi = Split(user, "-")(1)
                Catch
                    kulref = "0"
                    kuladi = ""
                End Try
                For i As Integer = 0 To ToplamData.Rows.Count - 1

                    logocmd.Connection = logocon
                    ' Total on-hand stock of the line's item in the count warehouse up to today.
                    ' It is stored as DMIKTAR beside the counted MIKTAR.
                    logocmd.CommandText = "SELECT ISNULL(SUM(ONHAND),'0') AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = '" & ambarno & "') AND (STOCKREF = '" & ToplamData.Rows(i).Item("LOGICALREF") & "') AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & datatarihi & "')"
                    dr = logocmd.ExecuteReader()
                    While dr.Read()
                        ToplamData.Rows(i).Item("DMIKTAR") = dr("TOPLAM")
                    End While
                    dr.Close()

                    logocmd1.Connection = logocon1
                    ' VALUES is positional, so the parameter order must follow the DEPOSAYIMTRANS
                    ' column order, including the two literal '0' values. SCOPE_IDENTITY in the
                    ' same batch returns the identity of the row just inserted, which is read as
                    ' the line ID.
                    logocmd1.CommandText = "INSERT INTO DEPOSAYIMTRANS VALUES(@sesref,@itemref,@code,@name,@birim,@birimref,@unitsetref,@miktar,'0',@userref,@username,'0',@tracktype,@barcode,@dmiktar,@cikisambarno); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
                    logocmd1.Parameters.Clear()
                    parametreekle(logocmd1, "@sesref", sesref)
                    parametreekle(logocmd1, "@itemref", ToplamData.Rows(i).Item("LOGICALREF"))
                    parametreekle(logocmd1, "@code", ToplamData.Rows(i).Item("CODE"))
                    parametreekle(logocmd1, "@name", Replace(ToplamData.Rows(i).Item("NAME"), vbCrLf, ""))
                    parametreekle(logocmd1, "@birim", ToplamData.Rows(i).Item("BIRIM"))
                    parametreekle(logocmd1, "@birimref", ToplamData.Rows(i).Item("BIRIMREF"))
                    parametreekle(logocmd1, "@unitsetref", ToplamData.Rows(i).Item("UNITSETREF"))
                    parametreekle(logocmd1, "@miktar", ToplamData.Rows(i).Item("MIKTAR"))
                    parametreekle(logocmd1, "@userref", Trim(kulref))
                    parametreekle(logocmd1, "@username", Trim(kuladi))
                    parametreekle(logocmd1, "@tracktype", ToplamData.Rows(i).Item("TRACKTYPE"))
                    parametreekle(logocmd1, "@barcode", ToplamData.Rows(i).Item("BARCODE"))
                    ' DMIKTAR holds the stock as text in the server culture, and rakamvn rewrites
                    ' it with a dot decimal. Example: "1234,5" becomes "1234.5".
                    parametreekle(logocmd1, "@dmiktar", rakamvn(ToplamData.Rows(i).Item("DMIKTAR")))
                    ' The full "NNN, Name" warehouse text is stored, and miktarguncelle splits it
                    ' again later.
                    parametreekle(logocmd1, "@cikisambarno", cikisambarno)
                    dr = logocmd1.ExecuteReader()
                    While dr.Read()
                        ToplamData.Rows(i).Item("ID") = dr("SCOPE_ID_COLUMN").ToString
                    End While
                    dr.Close()
                    'BİRİM===================================
                    birimOption = ""
                    logocmd.Connection = logocon
                    ' Unit options are built after the insert, the same way girisyukleme builds
                    ' them, so the reply matches what a reload would show.
                    logocmd.CommandText = "SELECT * FROM " & sorgufirmalı & "_UNITSETL WHERE UNITSETREF='" & ToplamData.Rows(i).Item("UNITSETREF") & "'"
                    dr = logocmd.ExecuteReader()
                    While dr.Read()
                        If dr("LOGICALREF") = ToplamData.Rows(i).Item("BIRIMREF") Then
                            birimOption = birimOption & "<option value ='" & dr("LOGICALREF") & "' selected>" & dr("CODE") & "</option>"
                        Else
                            birimOption = birimOption & "<option value ='" & dr("LOGICALREF") & "'>" & dr("CODE") & "</option>"
                        End If
                    End While
                    dr.Close()
                    ToplamData.Rows(i).Item("BIRIM") = birimOption
                    '=========================================
                    'SERİ/LOT
                    Dim serilot As Double = 0

                    logocmd1.Connection = logocon1
                    logocmd1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR  FROM DEPOSAYIMSERILOT WHERE DTRANSREF='" & ToplamData.Rows(i).Item("ID") & "'"
                    dr = logocmd1.ExecuteReader()
                    While dr.Read()
                        serilot = dr("MIKTAR")
                    End While
                    dr.Close()

                    ' A new line normally has no lot rows yet, so serilot is 0 and SRLOK stays "0"
                    ' for any nonzero quantity.
                    If ToplamData.Rows(i).Item("MIKTAR") = serilot Then ToplamData.Rows(i).Item("SRLOK") = "1"
                Next i
                ToplamData.AcceptChanges()
                cokdata = DataTableToJson(ToplamData)

                logocon.Close()
                logocon1.Close()
                If cokdata <> "" Then
                    Return "<cok>" & cokdata
                Else
                    Return ""
                End If

            End If

        Catch ex As Exception
            logocon.Close()
            Return "<err>" & Err.Description
        End Try
        Return ""
    End Function
    <WebMethod()>
    Public Shared Function serilotyukleme(ByVal depotransref As String, ByVal tracktype As String, ByVal itemref As String, ByVal birimref As String, ByVal ambarno As String) As String
        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd.Connection = logocon1
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        Dim cokdata As String = ""
        Dim sonuc As String = ""
        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("SLTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("DTRANSREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("EXPDATE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("SERILOTNOCODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("KMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("TMIKTAR", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("TIP", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("ITEMREF", Type.GetType("System.String")).DefaultValue = "0"

        Try
            Dim ambarnoi As Integer = 0
            Dim stokmıktar As Integer = 0
            ' The warehouse text "NNN, Name" is reduced to its number, which is then pasted into
            ' both queries as INVENNO.
            If ambarno <> "" Then ambarnoi = Split(ambarno, ",")(0)

            logocmd.Connection = logocon
            If tracktype = "1" Then logocmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='1', TMIKTAR='0', TRANS.SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 1) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND (TRANS.INVENNO = '" & ambarnoi & "') AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND (TRANS.DATE_ <= '" & Date.Now.Date & "') AND (TRANS.IOCODE IN (1,2))"
            If tracktype = "2" Then logocmd.CommandText = "SELECT TRANS.LOGICALREF AS SLTRANSREF, FORMAT(TRANS.EXPDATE,'dd.MM.yyyy') AS EXPDATE, SERILOTNOCODE=(Select CODE FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE LOGICALREF=TRANS.SLREF), ISNULL(TRANS.REMAMOUNT,0) AS KMIKTAR, TIP='2', TMIKTAR='0', TRANS.SLREF, DTRANSREF='0', TRANS.ITEMREF AS ITEMREF FROM " & sorgufirmalıdonemlı & "_SLTRANS TRANS With(NOLOCK) WHERE (TRANS.ITEMREF = @itemref) AND (TRANS.SLTYPE = 2) AND (TRANS.CANCELLED = 0) AND (TRANS.LPRODSTAT = 0) AND (TRANS.INVENNO = '" & ambarnoi & "') AND (TRANS.EXIMFCTYPE IN ( 0 , 4 , 7 )) AND (TRANS.STATUS = 0) AND (TRANS.DATE_ <= '" & Date.Now.Date & "') AND (TRANS.IOCODE IN (1,2))"
            logocmd.Parameters.Clear()
            parametreekle(logocmd, "@itemref", itemref)
            dr = logocmd.ExecuteReader()
            ToplamData.Load(dr)
            dr.Close()

            For i As Integer = 0 To ToplamData.Rows.Count - 1

                logocmd1.Connection = logocon1
                ' The movement ref is pasted into the SQL text, while the count line goes through
                ' @dtransref. A movement with no saved row keeps TMIKTAR "0".
                logocmd1.CommandText = "SELECT ISNULL(MIKTAR,'0') AS MIKTAR  FROM DEPOSAYIMSERILOT WHERE DTRANSREF=@dtransref AND SLTRANSREF='" & ToplamData.Rows(i).Item("SLTRANSREF") & "'"
                logocmd1.Parameters.Clear()
                parametreekle(logocmd1, "@dtransref", depotransref)
                dr = logocmd1.ExecuteReader()
                While dr.Read()
                    ' rakamvn rewrites the stored amount with a dot decimal, for example "2,5" as
                    ' "2.5".
                    ToplamData.Rows(i).Item("TMIKTAR") = MyModule1.rakamvn(dr("MIKTAR"))
                End While
                dr.Close()
                ' Each row records its count line, so the entries that serilotkaydet receives can
                ' carry it back.
                ToplamData.Rows(i).Item("DTRANSREF") = depotransref
            Next
            ToplamData.AcceptChanges()
            cokdata = DataTableToJson(ToplamData)

            logocon.Close()
            logocon1.Close()
            If cokdata <> "" Then
                Return "<cok>" & cokdata
            Else
                Return "<serierr>Seri/Lot Giriş Haraketi Bulunamadı."
            End If
        Catch ex As Exception
            logocon.Close()
            Return "<err>" & Err.Description
        End Try
    End Function
    <WebMethod()>
    Public Shared Function serilotkaydet(ByVal DTRANSREF As String, ByVal datatex As String) As String
        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand
        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()
        Try
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "DELETE FROM DEPOSAYIMSERILOT WHERE DTRANSREF=@dtransref"
            logocmd1.Parameters.Clear()
            parametreekle(logocmd1, "@dtransref", DTRANSREF)
            logocmd1.ExecuteNonQuery()

            Dim bilgisecilen As String() = datatex.Split(","c)
            Dim sonuc As List(Of String) = bilgisecilen.ToList

            Dim sltref As String = ""
            Dim satirdtransref As String = ""
            Dim miktar As String = "0"
            Dim tarih As String = ""
            Dim serilotno As String = ""
            Dim tip As String = ""
            Dim stokref As String = ""

            For i As Integer = 0 To sonuc.Count - 1
                sltref = Split(sonuc.Item(i), "<>")(0)
                satirdtransref = Split(sonuc.Item(i), "<>")(1)
                ' The quantity arrives with a dot decimal. Swapping it to a comma lets the > 0
                ' test convert it under a decimal-comma culture, and rakamvn swaps it back for
                ' storage. Example: "2.5" becomes "2,5", passes the test, and is stored as "2.5".
                ' Entries of 0 leave no row.
                miktar = Replace(Split(sonuc.Item(i), "<>")(2), ".", ",")
                tarih = Split(sonuc.Item(i), "<>")(3)
                serilotno = Split(sonuc.Item(i), "<>")(4)
                tip = Split(sonuc.Item(i), "<>")(5)
                stokref = Split(sonuc.Item(i), "<>")(6)
                If miktar > 0 Then
                    logocmd1.Connection = logocon1
                    ' Positional VALUES: the parameters must follow the DEPOSAYIMSERILOT column
                    ' order, and the last two columns get a fixed '0'.
                    logocmd1.CommandText = "INSERT INTO DEPOSAYIMSERILOT VALUES(@sltref,@dtransref,@tarih,@stokref,@miktar,@serilotno,@tip,'0','0')"
                    logocmd1.Parameters.Clear()
                    parametreekle(logocmd1, "@sltref", sltref)
                    parametreekle(logocmd1, "@dtransref", satirdtransref)
                    parametreekle(logocmd1, "@tarih", tarih)
                    parametreekle(logocmd1, "@stokref", stokref)
                    parametreekle(logocmd1, "@miktar", rakamvn(miktar))
                    parametreekle(logocmd1, "@serilotno", serilotno)
                    parametreekle(logocmd1, "@tip", tip)
                    logocmd1.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            logocon1.Close()
            Return "<err>" & Err.Description
        End Try

        logocon1.Close()
        Return "ok"

    End Function
    <WebMethod()>
    Public Shared Function secilenurunsil(ByVal secilenid As String) As String
        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand
        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()
        logocmd1.Connection = logocon1
        logocmd1.CommandText = "DELETE FROM DEPOSAYIMTRANS WHERE ID=@id"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@id", secilenid)
        logocmd1.ExecuteNonQuery()
        logocon1.Close()
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function tumurunsil(ByVal sesref As String) As String
        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand
        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()
        logocmd1.Connection = logocon1
        logocmd1.CommandText = "DELETE FROM DEPOSAYIMTRANS WHERE DRM=0 AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        logocmd1.ExecuteNonQuery()
        logocon1.Close()
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function miktarguncelle(ByVal secilenid As String, ByVal miktar As String) As String
        If miktar = "" Then
            Return ""
        End If

        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim dr As SqlDataReader
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand

        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Set DateFormat dmy"
            logocmd1.ExecuteNonQuery()
        End If

        Dim datatarihi As String = Format(Date.Now.Day, "00") & "." & Format(Date.Now.Month, "00") & "." & Date.Now.Year
        Dim ambarno As Integer = 0
        Dim ambar As String = ""
        Dim itemid As String = "0"

        Try
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Select * FROM DEPOSAYIMTRANS WHERE ID=@id"
            logocmd1.Parameters.Clear()
            parametreekle(logocmd1, "@id", secilenid)
            dr = logocmd1.ExecuteReader()
            While dr.Read()
                ambar = dr("AMBAR").ToString
                itemid = dr("ITEMREF").ToString
            End While
            dr.Close()

            ' AMBAR holds "NNN, Name" as stored by secilenurunyukleme, and the number before the
            ' comma selects INVENNO.
            If ambar <> "" Then ambarno = Split(ambar, ",")(0)

            Dim dambar As Double = 0

            logocmd.Connection = logocon
            logocmd.CommandText = "SELECT ISNULL(SUM(ONHAND),0) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = '" & ambarno & "') AND (STOCKREF = '" & itemid & "') AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & datatarihi & "')"
            dr = logocmd.ExecuteReader()
            While dr.Read()
                dambar = dr("TOPLAM")
            End While
            dr.Close()

            logocmd1.Connection = logocon1
            logocmd1.CommandText = "UPDATE DEPOSAYIMTRANS SET MIKTAR=@miktar, DMIKTAR=@dmiktar  WHERE ID=@id"
            logocmd1.Parameters.Clear()
            ' miktar is stored exactly as the client sent it. dambar goes through CStr, so its
            ' decimal separator follows the server culture.
            parametreekle(logocmd1, "@miktar", miktar)
            parametreekle(logocmd1, "@dmiktar", CStr(dambar))
            parametreekle(logocmd1, "@id", secilenid)
            logocmd1.ExecuteNonQuery()
            logocon1.Close()
        Catch ex As Exception
            logocon.Close()
            logocon1.Close()
            Return "<err>" & Err.Description
        End Try
        logocon.Close()
        logocon1.Close()
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function birimguncelle(ByVal secilenid As String, ByVal birim As String, ByVal birimref As String) As String
        If birim = "" Then
            Return ""
        End If
        Dim logocon1 As New SqlConnection
        Dim logocmd1 As New SqlCommand
        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()
        logocmd1.Connection = logocon1
        logocmd1.CommandText = "UPDATE DEPOSAYIMTRANS SET BIRIM=@birim,BIRIMREF=@birimref  WHERE ID=@id"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@birim", birim)
        parametreekle(logocmd1, "@birimref", birimref)
        parametreekle(logocmd1, "@id", secilenid)
        logocmd1.ExecuteNonQuery()
        logocon1.Close()
        Return "ok"
    End Function
    ''' <summary>
    ''' Doubles each apostrophe so the text can sit inside a quoted SQL literal, and removes CR+LF
    ''' pairs. Example: "it's" becomes "it''s". A lone CR or LF stays.
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        Return Replace(Replace(data, "'", "''"), vbCrLf, "")
    End Function
    ''' <summary>
    ''' Every query value in this class goes through here. Nothing and DBNull become "", so each
    ''' parameter carries a value. AddWithValue infers the parameter's type from the .NET type of
    ''' that value.
    ''' </summary>
    Private Shared Sub parametreekle(ByVal cmd As SqlCommand, ByVal ad As String, ByVal deger As Object)
        If deger Is Nothing OrElse IsDBNull(deger) Then deger = ""
        cmd.Parameters.AddWithValue(ad, deger)
    End Sub
    ''' <summary>
    ''' Turns a number written with a decimal comma into dot-decimal text. Dots are removed first,
    ''' then the comma becomes a dot, so "1.234,5" becomes "1234.5". The last step converts the text
    ''' to Double only to test it: text that does not convert, such as "" or "abc", ends as "0",
    ''' while a valid number is returned as the rewritten text. A Double argument is first turned
    ''' into text by the server culture.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim donusdegr As String = "0"

        Try
            donusdegr = rakam
        Catch
        End Try
        Try
            donusdegr = Replace(donusdegr, ".", "")
            donusdegr = Replace(donusdegr, ",", ".")
        Catch
            donusdegr = "0"
        End Try
        Try
            If Double.IsNaN(donusdegr) Or Double.IsInfinity(donusdegr) Then
                donusdegr = 0
            End If
        Catch
            donusdegr = "0"
        End Try
        Return donusdegr
    End Function
    ''' <summary>
    ''' Packs a time of day into one integer as hour × 16777216 + minute × 65536 + second × 256.
    ''' That places the hour from bit 24 upward, the minute in bits 16–23 and the second in bits
    ''' 8–15, leaving the low byte 0. Example: 10:30:15 gives 167772160 + 1966080 + 3840 =
    ''' 169742080. A value CDate cannot read returns "0". It fills the TIME field of the XML slip.
    ''' </summary>
    Public Shared Function saathesaplama(ByVal saatdegeri As Object) As String
        Try
            Dim saat As Integer = Hour(CDate(saatdegeri))
            Dim dakika As Integer = Minute(CDate(saatdegeri))
            Dim saniye As Integer = Second(CDate(saatdegeri))
            saat = saat * 16777216
            dakika = dakika * 65536
            saniye = saniye * 256
            Return CStr(saat + dakika + saniye)
        Catch
            Return "0"
        End Try
    End Function

    <WebMethod()>
    Public Shared Function KayitYap(ByVal sesref As String, ByVal isyeri1 As String, ByVal ambar1 As String, ByVal transfertarihi As String, ByVal aciklama As String, ByVal ted As String, ByVal kulyet As String) As String
        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand
        Dim dr As SqlDataReader
        ' CDate reads transfertarihi by the server culture; text it cannot read throws before any
        ' connection is opened.
        Dim tarih As Date = CDate(transfertarihi)
        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Set DateFormat dmy"
            logocmd1.ExecuteNonQuery()
        End If

        Dim serimiktar As Integer = 0

        logocmd1.Connection = logocon1
        ' Tracked lines are those with TRACKTYPE 1 or 2, and a single one with a quantity of 0 or
        ' less stops the save.
        logocmd1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOSAYIMTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            If dr("MIKTAR") <= 0 Then
                serimiktar = 1
            End If
        End While
        dr.Close()
        If serimiktar = 1 Then
            ' Each early return closes both connections before replying.
            logocon.Close() : logocon1.Close() : Return "<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu."
        End If

        Dim serisayisi As Integer = 0
        Dim serimiktari As Double = 0
        Dim sayimmiktari As Double = 0

        Dim serikontrol As List(Of String) = New List(Of String)()

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOSAYIMTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            ' The totals are compared across all tracked lines together, not line by line.
            ' Example: lines of 5 and 3 with lot rows 5 and 2 give 8 against 7 and stop, while lot
            ' rows of 6 and 2 against the same lines give 8 = 8 and pass. serisayisi becomes 1 as
            ' soon as any tracked line exists, which switches on the three checks below.
            sayimmiktari = sayimmiktari + dr("MIKTAR")
            serikontrol.Add(dr("ID"))
            serisayisi = 1
        End While
        dr.Close()
        For i As Integer = 0 To serikontrol.Count - 1
            logocmd1.Connection = logocon1
            ' Each tracked line's lot quantities are summed by pasting its ID as DTRANSREF, one
            ' query per line.
            logocmd1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSAYIMSERILOT WHERE DTRANSREF='" & serikontrol(i).ToString & "'"
            dr = logocmd1.ExecuteReader()
            While dr.Read()
                serimiktari = serimiktari + dr("MIKTAR")
            End While
            dr.Close()
        Next
        If serisayisi = 1 And serimiktari <> sayimmiktari Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If
        If serisayisi = 1 And serimiktari <= 0 Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If
        If serisayisi = 1 And sayimmiktari <= 0 Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If

        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOSAYIMTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        ToplamData.Load(dr)
        dr.Close()
        ' With no pending lines at all, the method returns "" and creates no header.
        If ToplamData.Rows.Count = 0 Then
            logocon.Close() : logocon1.Close() : Return ""
        End If

        Dim isyerino, isyeri As String
        isyerino = ""
        isyeri = ""

        Dim ambarno, ambarpost, ambarx As String
        ambarno = ""
        ambarpost = ""
        ambarx = ""

        Dim fisno As String = ""

        ' The receipt number is "SY" followed by a two-digit year, month, day, hour, minute and
        ' second, then the first digit of the millisecond count: 15 characters in all. A
        ' millisecond value of 7 adds "7", and 472 adds "4".
        fisno = "SY" & Mid(Date.Now.Year, 3, 2) & Format(Date.Now.Month, "00") & Format(Date.Now.Day, "00") & Format(Date.Now.Hour, "00") & Format(Date.Now.Minute, "00") & Format(Date.Now.Second, "00") & Mid(Date.Now.Millisecond, 1, 1)

        Dim tedref As String = ""
        Dim tedad As String = ""
        Try
            ' ted has the form "ref-name". With no dash, both parts fall back to "0" and "".
            tedref = Split(ted, "-")(0)
            tedad = Split(ted, "-")(1)
        Catch
            tedref = "0"
            tedad = ""
        End Try

        Dim FISREF As String = "0"

        logocmd1.Connection = logocon1
        ' Positional VALUES: the eighth value is the literal '0', where objectTransferYap writes
        ' lotkul instead. SCOPE_IDENTITY returns the new header's ID.
        logocmd1.CommandText = "INSERT INTO DEPOSAYIMFIS VALUES(@fisno,@isyeri1,@ambar1,@tedref,@tedad,@tarih,@sesref,'0',@aciklama); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@fisno", fisno)
        parametreekle(logocmd1, "@isyeri1", isyeri1)
        parametreekle(logocmd1, "@ambar1", ambar1)
        parametreekle(logocmd1, "@tedref", Trim(tedref))
        parametreekle(logocmd1, "@tedad", Trim(tedad))
        ' Stored as dd-MM-yyyy HH:mm, taking the day from the transfer date and the clock time
        ' from the moment of saving; the dmy date format set above reads it in that order.
        parametreekle(logocmd1, "@tarih", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year & " " & Format(Date.Now.Hour, "00") & ":" & Format(Date.Now.Minute, "00"))
        parametreekle(logocmd1, "@sesref", sesref)
        parametreekle(logocmd1, "@aciklama", Replace(Mid(aciklama, 1, 50), vbCrLf, ""))

        dr = logocmd1.ExecuteReader()
        While dr.Read()
            FISREF = dr("SCOPE_ID_COLUMN").ToString
        End While
        dr.Close()
        logocmd1.Connection = logocon1
        ' Only lines still at DRM '0' are moved, and they are linked to the header just created.
        ' The header insert and this update are separate statements.
        logocmd1.CommandText = "UPDATE DEPOSAYIMTRANS SET DRM='1',FISREF=@fisref WHERE DRM='0' AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@fisref", FISREF)
        parametreekle(logocmd1, "@sesref", sesref)
        logocmd1.ExecuteNonQuery()
        logocon.Close()
        logocon1.Close()
        Return "ok"
    End Function
    <WebMethod(EnableSession:=True)>
    Public Shared Function objectTransferYap(ByVal sesref As String, ByVal isyeri1 As String, ByVal ambar1 As String, ByVal isyeri2 As String, ByVal ambar2 As String, ByVal transfertarihi As String, ByVal aciklama As String, ByVal cariref As String, ByVal cari As String, ByVal ted As String, ByVal tal As String, ByVal kulyet As String) As String
        ' The rights stored in the session by Satelyukleme replace the argument. A missing session
        ' value leaves lotkul at "0" below.
        kulyet = HttpContext.Current.Session("kulyet")
        Dim logocon As New SqlConnection
        Dim logocon1 As New SqlConnection
        Dim logocmd As New SqlCommand
        Dim logocmd1 As New SqlCommand
        Dim dr As SqlDataReader
        Dim tarih As Date = CDate(transfertarihi)
        If sqlserveradial = "" Then readsetting()

        logocon.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon.Open()

        If logocon.State = ConnectionState.Open Then
            logocmd.Connection = logocon
            logocmd.CommandText = "Set DateFormat dmy"
            logocmd.ExecuteNonQuery()
        End If

        logocon1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        logocon1.Open()

        If logocon1.State = ConnectionState.Open Then
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "Set DateFormat dmy"
            logocmd1.ExecuteNonQuery()
        End If

        Dim serimiktar As Integer = 0

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOSAYIMTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            If dr("MIKTAR") <= 0 Then
                serimiktar = 1
            End If
        End While
        dr.Close()
        If serimiktar = 1 Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Miktarı sıfır olan satırlar var. İşlem Durduruldu."
        End If

        Dim serisayisi As Integer = 0
        Dim serimiktari As Double = 0
        Dim sayimmiktari As Double = 0

        Dim serikontrol As List(Of String) = New List(Of String)()

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "SELECT ID, ISNULL(MIKTAR,'0') AS MIKTAR FROM DEPOSAYIMTRANS WHERE TRACKTYPE IN(1,2) AND DRM=0 AND SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        While dr.Read()
            sayimmiktari = sayimmiktari + dr("MIKTAR")
            serikontrol.Add(dr("ID"))
            serisayisi = 1
        End While
        dr.Close()
        For i As Integer = 0 To serikontrol.Count - 1
            logocmd1.Connection = logocon1
            logocmd1.CommandText = "SELECT ISNULL(SUM(MIKTAR),'0') AS MIKTAR FROM DEPOSAYIMSERILOT WHERE DTRANSREF='" & serikontrol(i).ToString & "'"
            dr = logocmd1.ExecuteReader()
            While dr.Read()
                serimiktari = serimiktari + dr("MIKTAR")
            End While
            dr.Close()
        Next
        If serisayisi = 1 And serimiktari <> sayimmiktari Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If
        If serisayisi = 1 And serimiktari <= 0 Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If
        If serisayisi = 1 And sayimmiktari <= 0 Then
            logocon.Close() : logocon1.Close() : Return "<serierr>Seri/Lot numaralarında eksikler var. İşlem Durduruldu."
        End If

        Dim ToplamData As New DataTable()
        ToplamData.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        ToplamData.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        ToplamData.Columns.Add("TRACKTYPE", Type.GetType("System.String")).DefaultValue = "0"

        logocmd1.Connection = logocon1
        logocmd1.CommandText = "Select ITEM.ITEMREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, ITEM.BIRIM AS BIRIM, ITEM.BIRIMREF AS BIRIMREF, ISNULL(ITEM.BSETREF,'0') AS UNITSETREF, ITEM.ID AS ID, ISNULL(ITEM.MIKTAR,'1') AS MIKTAR, ITEM.TRACKTYPE AS TRACKTYPE FROM DEPOSAYIMTRANS ITEM WHERE ITEM.DRM=0 AND ITEM.SESREF=@sesref"
        logocmd1.Parameters.Clear()
        parametreekle(logocmd1, "@sesref", sesref)
        dr = logocmd1.ExecuteReader()
        ToplamData.Load(dr)
        dr.Close()
        If ToplamData.Rows.Count = 0 Then
            logocon.Close() : logocon1.Close() : Return ""
        End If

        Dim carikod, cariad As String
        carikod = ""
        cariad = ""

        Try
            carikod = Split(cari, "-")(0)
        Catch
        End Try
        Try
            cariad = Split(cari, "-")(1)
        Catch
        End Try

        Dim tedref, tedad As String
        tedref = ""
        tedad = ""

        Try
            tedref = Split(ted, "-")(0)
            tedad = Split(ted, "-")(1)
        Catch
            tedref = "0"
            tedad = ""
        End Try

        Dim fisno As String = ""
        ' Uses the "AT" prefix with the same 15-character layout as the receipt number in
        ' KayitYap.
        fisno = "AT" & Mid(Date.Now.Year, 3, 2) & Format(Date.Now.Month, "00") & Format(Date.Now.Day, "00") & Format(Date.Now.Hour, "00") & Format(Date.Now.Minute, "00") & Format(Date.Now.Second, "00") & Mid(Date.Now.Millisecond, 1, 1)

        Dim serilotsirano As Integer = 0
        Dim satirno As Integer = 0

        Dim cikisno As String = "0"
        Try
            cikisno = Split(ted, "-")(0)
        Catch
            cikisno = "0"
        End Try

        Dim lotkul As String = "0"
        ' The fourth character of the rights string decides lotkul, which is saved in the header's
        ' eighth column. Example: rights "1101..." give "1", and "1100..." give "0".
        If Mid(kulyet, 4, 1) = "1" Then lotkul = "1" Else lotkul = "0"

        Dim XmlData As StringWriter = New StringWriter(New StringBuilder())
        Dim xmlWriter As XmlTextWriter = New XmlTextWriter(XmlData)

        xmlWriter.WriteStartDocument(True)
        xmlWriter.Formatting = Formatting.Indented
        xmlWriter.Indentation = 2

        ' This root element name must match the first argument passed to ImportFromXmlStr in
        ' ObjectDepoTransferYap.
        xmlWriter.WriteStartElement("MATERIAL_SLIPS")

        ' Everything from here to WriteEndDocument, including the database reads for units and
        ' lots, is inside this Try. Any failure is logged and returns the same "<serierr>" reply,
        ' with no file, post or header written.
        Try
            xmlWriter.WriteStartElement("SLIP")
            xmlWriter.WriteAttributeString("DBOP", "INS")
            xmlWriter.WriteElementString("GROUP", "3")
            xmlWriter.WriteElementString("TYPE", "25")
            xmlWriter.WriteElementString("NUMBER", fisno)
            ' DATE comes from the transfer date, TIME is the current time packed by saathesaplama,
            ' and DOC_NUMBER carries up to 30 characters of sesref.
            xmlWriter.WriteElementString("DATE", Format(tarih.Day, "00") & "." & Format(tarih.Month, "00") & "." & tarih.Year)
            xmlWriter.WriteElementString("TIME", saathesaplama(Date.Now))
            xmlWriter.WriteElementString("DOC_NUMBER", Mid(sesref, 1, 30))
            xmlWriter.WriteElementString("DOC_TRACK_NR", "RST")
            xmlWriter.WriteElementString("AUXIL_CODE", "")
            xmlWriter.WriteElementString("AUTH_CODE", "")
            xmlWriter.WriteElementString("ARP_CODE", carikod)
            ' CInt turns "002" into 2. A warehouse or division argument without a numeric first
            ' part throws into the catch.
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

            xmlWriter.WriteElementString("CREATED_BY", "1")
            xmlWriter.WriteElementString("DATE_CREATED", Format(Date.Now.Day, "00") & "." & Format(Date.Now.Month, "00") & "." & Date.Now.Year)
            xmlWriter.WriteElementString("HOUR_CREATED", Format(Date.Now.Hour, "00"))
            xmlWriter.WriteElementString("MIN_CREATED", Format(Date.Now.Minute, "00"))
            xmlWriter.WriteElementString("SEC_CREATED", Format(Date.Now.Second, "00"))
            xmlWriter.WriteElementString("CURRSEL_TOTALS", "1")
            xmlWriter.WriteElementString("RC_RATE", "0")

            Dim allunrefln As String = ""
            Dim allunreftran As String = ""
            Dim allunsetconv1 As Double = 1
            Dim allunsetconv2 As Double = 1
            Dim allunconv1 As Double = 0
            Dim allunconv2 As Double = 1
            Dim dfmiktar As Double = 0
            Dim unconv1 As Double = 0
            Dim unconv2 As Double = 0
            Dim dfconv1 As Double = 0
            Dim dfconv2 As Double = 0
            Dim dfmuconv1 As Double = 0
            Dim dfmuconv2 As Double = 0
            Dim allunconv12 As Double = 0

            Dim sltransref As String = ""
            Dim sltransslref As String = ""
            Dim sltranstip As String = ""
            Dim sltranstype As String = ""
            ' Starting expiry value: this fixed text plus the current year, read by the server
            ' culture. It is overwritten by each lot row whose movement is found and is not reset
            ' between rows.
            Dim sonkultarih As Date = CDate("21-12-" & Date.Now.Year)

            Dim serilotlogicalref As List(Of String) = New List(Of String)()
            Dim serilotmiktar As List(Of Double) = New List(Of Double)()

            xmlWriter.WriteStartElement("TRANSACTIONS")
            ' Writes one TRANSACTION per pending line. The conversion factors are reset first so a
            ' line without a unit row does not keep the previous line's pair.
            For count As Integer = 0 To ToplamData.Rows.Count - 1

                allunsetconv1 = 1
                allunsetconv2 = 1
                allunconv1 = 0
                logocmd.Connection = logocon
                ' Reads the conversion factors of the line's unit: the item-specific pair from
                ' ITMUNITA when it exists, otherwise the unit-set line's own CONVFACT1 and
                ' CONVFACT2. If no row is found, both factors stay 1.
                logocmd.CommandText = "SELECT UNIT.LOGICALREF AS UNITLOGICALREF,UNIT.CODE AS UNITCODE,UNIT.NAME AS UNITNAME,UNIT.UNITSETREF AS UNITUNITSETREF,UNIT.LINENR AS UNITLINENR,ITMU.LOGICALREF AS ITMULOGICALREF,ISNULL(ITMU.CONVFACT1,UNIT.CONVFACT1) AS ITMUCONVFACT1,ISNULL(ITMU.CONVFACT2,UNIT.CONVFACT2) AS ITMUCONVFACT2  FROM " & sorgufirmalı & "_UNITSETL UNIT WITH(NOLOCK)  LEFT OUTER JOIN " & sorgufirmalı & "_ITMUNITA ITMU WITH(NOLOCK) ON (UNIT.LOGICALREF  =  ITMU.UNITLINEREF AND ITMU.ITEMREF='" & ToplamData.Rows(count).Item("LOGICALREF") & "') WHERE UNIT.LOGICALREF='" & ToplamData.Rows(count).Item("BIRIMREF") & "'"
                dr = logocmd.ExecuteReader()
                While dr.Read()
                    allunsetconv1 = dr("ITMUCONVFACT1")
                    allunsetconv2 = dr("ITMUCONVFACT2")
                End While
                dr.Close()

                ' Example with MIKTAR 4, CONVFACT1 2 and CONVFACT2 1. TRACKTYPE "1" writes
                ' QUANTITY 4, UNIT_CONV1 4 and UNIT_CONV2 4 / 2 × 1 = 2. TRACKTYPE "2" writes
                ' QUANTITY 4 × 2 / 1 = 8 with conversions 2 and 1. Any other line writes QUANTITY
                ' 4 with 2 and 1.
                If ToplamData.Rows(count).Item("TRACKTYPE") = "1" Then
                    dfmiktar = ToplamData.Rows(count).Item("MIKTAR")
                    unconv1 = ToplamData.Rows(count).Item("MIKTAR")
                    unconv2 = ToplamData.Rows(count).Item("MIKTAR") / allunsetconv1 * allunsetconv2
                ElseIf ToplamData.Rows(count).Item("TRACKTYPE") = "2" Then
                    dfmiktar = ToplamData.Rows(count).Item("MIKTAR") * allunsetconv1 / allunsetconv2
                    unconv1 = allunsetconv1
                    unconv2 = allunsetconv2
                Else
                    dfmiktar = ToplamData.Rows(count).Item("MIKTAR")
                    unconv1 = allunsetconv1
                    unconv2 = allunsetconv2
                End If

                ' A running line number across the whole slip, starting at 1.
                satirno += 1

                xmlWriter.WriteStartElement("TRANSACTION")
                xmlWriter.WriteElementString("ITEM_CODE", ToplamData.Rows(count).Item("CODE"))
                xmlWriter.WriteElementString("LINE_TYPE", "0")
                xmlWriter.WriteElementString("SOURCEINDEX", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("SOURCECOSTGRP", CInt(Split(ambar1, ",")(0)))
                xmlWriter.WriteElementString("DESTINDEX", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("DESTCOSTGRP", CInt(Split(ambar2, ",")(0)))
                xmlWriter.WriteElementString("LINE_NUMBER", CStr(satirno))
                ' rakamvn turns each Double into dot-decimal text for the XML.
                xmlWriter.WriteElementString("QUANTITY", rakamvn(dfmiktar))
                xmlWriter.WriteElementString("RC_XRATE", "1")
                xmlWriter.WriteElementString("UNIT_CODE", ToplamData.Rows(count).Item("BIRIM"))
                xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(unconv1))
                xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(unconv2))
                xmlWriter.WriteElementString("EDT_CURR", "1")

                ' The two lists are reused for every line, so they are cleared before this line's
                ' lot rows are read, and serilotsirano restarts at 0.
                serilotlogicalref.Clear()
                serilotmiktar.Clear()
                serilotsirano = 0

                'SERİ/LOT==================
                logocmd1.Connection = logocon1
                logocmd1.CommandText = "SELECT * FROM DEPOSAYIMSERILOT WHERE DTRANSREF='" & ToplamData.Rows(count).Item("ID") & "'"
                dr = logocmd1.ExecuteReader()
                While dr.Read()
                    ' The two lists are filled in parallel, so index j pairs a movement ref with
                    ' its counted quantity.
                    serilotlogicalref.Add(dr("SLTRANSREF"))
                    serilotmiktar.Add(dr("MIKTAR"))
                End While
                dr.Close()

                xmlWriter.WriteStartElement("SL_DETAILS")
                For j As Integer = 0 To serilotlogicalref.Count - 1
                    sltransref = "0"
                    sltransslref = "0"
                    sltranstip = "0"
                    dfconv1 = 0
                    dfconv2 = 0
                    dfmuconv1 = 0
                    dfmuconv2 = 0

                    allunconv1 = 0
                    allunconv2 = 0
                    allunconv12 = 0

                    serilotsirano = serilotsirano + 1

                    logocmd.Connection = logocon
                    ' The lot row's SLTRANSREF leads to its source movement, whose STTRANSREF, own
                    ' ref, SLREF, expiry and SLTYPE feed the XML. sltranstype is not reset for
                    ' each row, so a row whose movement is missing keeps the previous row's type.
                    logocmd.CommandText = "SELECT * FROM " & sorgufirmalıdonemlı & "_SLTRANS WITH(NOLOCK) WHERE LOGICALREF='" & serilotlogicalref(j).ToString & "'"
                    dr = logocmd.ExecuteReader()
                    While dr.Read()
                        sltransref = dr("STTRANSREF")
                        sltransslref = dr("LOGICALREF")
                        sltranstip = dr("SLREF")
                        sonkultarih = dr("EXPDATE")
                        sltranstype = dr("SLTYPE")
                    End While
                    dr.Close()

                    ' For SLTYPE 1, the row quantity m is scaled like a TRACKTYPE 1 line. With m 6
                    ' and factors 2 and 1, SOURCE_QUANTITY and MU_QUANTITY are 6 / 2 × 1 = 3,
                    ' QUANTITY and UNIT_CONV1 are 6, and UNIT_CONV2 is 3. For SLTYPE 2, every
                    ' quantity and conversion is 1. Any other type leaves them all at the 0 set
                    ' above.
                    If sltranstype = "1" Then
                        allunconv1 = serilotmiktar(j) / allunsetconv1 * allunsetconv2
                        allunconv12 = serilotmiktar(j) / allunsetconv1 * allunsetconv2
                        allunconv2 = serilotmiktar(j)
                        dfconv1 = 0
                        dfconv2 = 0
                        dfmuconv1 = serilotmiktar(j)
                        dfmuconv2 = serilotmiktar(j) / allunsetconv1 * allunsetconv2
                    ElseIf sltranstype = "2" Then
                        allunconv1 = 1
                        allunconv12 = 1
                        allunconv2 = 1
                        dfconv1 = 0
                        dfconv2 = 0
                        dfmuconv1 = 1
                        dfmuconv2 = 1
                    End If

                    Dim serinoo As String = ""
                    logocmd1.Connection = logocon1
                    ' SL_CODE is looked up by SLTRANSREF alone, across all count lines. With
                    ' several rows for the same movement the last one read wins, and with none it
                    ' stays "".
                    logocmd1.CommandText = "SELECT SERILOT FROM DEPOSAYIMSERILOT WHERE SLTRANSREF='" & serilotlogicalref(j).ToString & "'"
                    dr = logocmd1.ExecuteReader()
                    While dr.Read()
                        serinoo = dr("SERILOT")
                    End While
                    dr.Close()

                    xmlWriter.WriteStartElement("SERIAL_LOT_TRN")
                    xmlWriter.WriteElementString("SOURCE_MT_REFERENCE", sltransref)
                    xmlWriter.WriteElementString("SOURCE_SLT_REFERENCE", sltransslref)
                    xmlWriter.WriteElementString("SOURCE_QUANTITY", rakamvn(allunconv12))
                    xmlWriter.WriteElementString("IOCODE", "3")
                    xmlWriter.WriteElementString("SOURCE_WH", CInt(Split(ambar1, ",")(0)))
                    xmlWriter.WriteElementString("SL_TYPE", sltranstype)
                    xmlWriter.WriteElementString("SL_CODE", serinoo)
                    xmlWriter.WriteElementString("MU_QUANTITY", rakamvn(allunconv12))
                    xmlWriter.WriteElementString("UNIT_CODE", ToplamData.Rows(count).Item("BIRIM"))
                    xmlWriter.WriteElementString("QUANTITY", rakamvn(allunconv2))
                    xmlWriter.WriteElementString("UNIT_CONV1", rakamvn(dfmuconv1))
                    xmlWriter.WriteElementString("UNIT_CONV2", rakamvn(dfmuconv2))
                    ' The expiry is written as dd.MM.yyyy.
                    xmlWriter.WriteElementString("DATE_EXPIRED", Format(sonkultarih.Day, "00") & "." & Format(sonkultarih.Month, "00") & "." & sonkultarih.Year)
                    xmlWriter.WriteEndElement() 'SERIAL_LOT_TRN
                Next

                xmlWriter.WriteEndElement() 'SL_DETAILS

                xmlWriter.WriteEndElement() 'TRANSACTION
            Next

            xmlWriter.WriteEndElement() 'TRANSACTIONS
            xmlWriter.WriteEndElement() 'SLIP

            xmlWriter.WriteEndDocument()

        Catch
            Log_ObjectErrorYaz("writer Error: " & Err.Description)
            logocon.Close() : logocon1.Close() : Return "<serierr>Object Yazılırken Hata Oluştu."
        End Try

        ' The same file is overwritten on every call, before the post is attempted.
        IO.File.WriteAllText((System.Web.HttpContext.Current.Server.MapPath("~") & "\AmbarFisi.xml"), XmlData.ToString())

        Dim sonucsevk As Boolean = ObjectDepoTransferYap(XmlData.ToString)
        ' The header and the line update depend on the post result. A failed post leaves the lines
        ' pending, so the same session can be sent again.
        If sonucsevk Then
            Dim FISREF2 As String = "0"

            logocmd1.Connection = logocon1
            ' Positional VALUES with nine values: lotkul fills the eighth, where KayitYap writes
            ' '0'.
            logocmd1.CommandText = "INSERT INTO DEPOSAYIMFIS VALUES(@fisno,@isyeri1,@ambar1,@tedref,@tedad,@tarih,@sesref,@myorders,@aciklama); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
            logocmd1.Parameters.Clear()
            parametreekle(logocmd1, "@fisno", fisno)
            parametreekle(logocmd1, "@isyeri2", isyeri2)
            parametreekle(logocmd1, "@ambar2", ambar2)
            parametreekle(logocmd1, "@isyeri1", isyeri1)
            parametreekle(logocmd1, "@ambar1", ambar1)
            parametreekle(logocmd1, "@tedref", Trim(tedref))
            parametreekle(logocmd1, "@tedad", Trim(tedad))
            parametreekle(logocmd1, "@tarih", Format(tarih.Day, "00") & "-" & Format(tarih.Month, "00") & "-" & tarih.Year & " " & Format(Date.Now.Hour, "00") & ":" & Format(Date.Now.Minute, "00"))
            parametreekle(logocmd1, "@carikod", Trim(carikod))
            parametreekle(logocmd1, "@cariad", Trim(cariad))
            parametreekle(logocmd1, "@cariref", cariref)
            parametreekle(logocmd1, "@ted", Mid(ted, 1, 250))
            parametreekle(logocmd1, "@tal", Mid(tal, 1, 250))
            parametreekle(logocmd1, "@sesref", sesref)
            parametreekle(logocmd1, "@myorders", lotkul)
            parametreekle(logocmd1, "@aciklama", Replace(Mid(aciklama, 1, 50), vbCrLf, ""))

            dr = logocmd1.ExecuteReader()
            While dr.Read()
                FISREF2 = dr("SCOPE_ID_COLUMN").ToString
            End While
            dr.Close()

            logocmd1.Connection = logocon1
            ' Only lines still pending are linked to the new header and set to DRM 1.
            logocmd1.CommandText = "UPDATE DEPOSAYIMTRANS SET DRM='1',FISREF=@fisref WHERE DRM='0' AND SESREF=@sesref"
            logocmd1.Parameters.Clear()
            parametreekle(logocmd1, "@fisref", FISREF2)
            parametreekle(logocmd1, "@sesref", sesref)
            logocmd1.ExecuteNonQuery()
        Else
            logocon.Close() : logocon1.Close() : Return "<serierr>Object Yazılırken Hata Oluştu."
        End If

        logocon.Close()
        logocon1.Close()
        Return "ok"
    End Function

    ''' <summary>
    ''' Creates a material-slip data object through lg, fills it from the XML under the
    ''' MATERIAL_SLIPS root and calls Post. It returns True only when Post returns True. Otherwise
    ''' it logs, through Log_ObjectErrorYaz, either the error code with its descriptions or each
    ''' validation error, and returns False. Exceptions while creating, importing or posting are
    ''' logged and also return False.
    ''' </summary>
    Public Shared Function ObjectDepoTransferYap(Xmldata As String) As Boolean
        Dim CreatedSlip As Object
        Try
            CreatedSlip = lg.NewDataObject(UnityObjects.DataObjectType.doMaterialSlip)
            CreatedSlip.ImportFromXmlStr("MATERIAL_SLIPS", Trim(Xmldata))
        Catch
            Log_ObjectErrorYaz("Error NewDataObject: " & Err.Description)
            Return False
        End Try

        Try
            Dim bSending As Boolean
            Dim errordesc As String = ""
            bSending = CreatedSlip.Post
            If Not bSending Then
                ' ErrorCode is compared as text with "0". When it is "0", the validation error
                ' list is read instead.
                If CreatedSlip.ErrorCode <> "0" Then
                    errordesc = CreatedSlip.ErrorCode & "- " & CreatedSlip.ErrorDesc & "- " & CreatedSlip.DBErrorDesc & vbCrLf
                    Log_ObjectErrorYaz("Error: " & CreatedSlip.ErrorCode & "- " & CreatedSlip.ErrorDesc & "- " & CreatedSlip.DBErrorDesc & vbCrLf)
                ElseIf CreatedSlip.ValidateErrors.Count > 0 Then
                    ' ValidateErrors is indexed from 0, so the 1-based loop reads item i - 1.
                    For i As Integer = 1 To CreatedSlip.ValidateErrors.Count
                        errordesc = errordesc & CreatedSlip.ValidateErrors.Item(i - 1).ID.ToString & "- " & CreatedSlip.ValidateErrors.Item(i - 1).Error & vbCrLf
                        Log_ObjectErrorYaz("Error ValidateErrors: " & CreatedSlip.ValidateErrors.Item(i - 1).ID.ToString & "- " & CreatedSlip.ValidateErrors.Item(i - 1).Error & vbCrLf)
                    Next
                End If
                Return False
            Else
                If bSending Then
                    Return True
                End If
            End If

        Catch
            Log_ObjectErrorYaz("Error Try: " & Err.Description)
            Return False
        End Try
        Return True
    End Function

    <WebMethod()>
    Public Shared Function ObjectConnection(value As String) As String
        Try
            If lg.Connected = True Then
                Return "Connectionok"
            End If
        Catch
        End Try
        If value = "ConnectionFlag" Then
            If object_cek = "True" Then
                Return "ConnectionFlagok"
            Else
                Return ""
            End If
        ElseIf value = "Connect" Then
            If Objectkullan() = 1 Then
                Return "Connectionok"
            ElseIf Objectkullan() = 0 Then
                Return "Connectionerror"
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Sets PRDORDREF, PRDORDSLPLNRESERVE, INPLNSLTRANSREF and NOTSHIPPED to '0' on one SLTRANS
    ''' row, using the connection and command the caller passes in. Each update has its own Try that
    ''' swallows errors, so one failing update does not stop the rest and the caller is never told.
    ''' The command is left holding the last text and connection set here.
    ''' </summary>
    Public Shared Sub sltransduzelt(sltransref As String, con As SqlConnection, cmd As SqlCommand)
        Try
            cmd.Connection = con
            ' The table prefix and the row ref are both pasted into the SQL text, and each
            ' statement changes one column.
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDREF='0' WHERE LOGICALREF='" & sltransref & "'"
            cmd.ExecuteNonQuery()
        Catch

        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET PRDORDSLPLNRESERVE='0' WHERE LOGICALREF='" & sltransref & "'"
            cmd.ExecuteNonQuery()
        Catch

        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET INPLNSLTRANSREF='0' WHERE LOGICALREF='" & sltransref & "'"
            cmd.ExecuteNonQuery()
        Catch

        End Try
        Try
            cmd.Connection = con
            cmd.CommandText = "UPDATE " & sorgufirmalıdonemlı & "_SLTRANS SET NOTSHIPPED='0' WHERE LOGICALREF='" & sltransref & "'"
            cmd.ExecuteNonQuery()
        Catch

        End Try
    End Sub
End Class
