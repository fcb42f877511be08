Imports System.Web.Services
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Script.Services
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Partial Class _Default : Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds two option lists from the same stores in L_CAPIWHOUSE for the firm in firmasec and
    ''' the branch given first in isyeri. A store is included only if the user's rights string
    ''' allows it. The lists differ only in which option is marked selected: the first uses ambar1
    ''' and the second ambar2.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function ambaryukle(ByVal userid As String, ByVal isyeri As String, ByVal ambar1 As String, ByVal ambar2 As String) As String
        Dim SQLConnection As New SqlConnection
        Dim Dr As SqlDataReader
        Dim cmd As New SqlCommand
        Dim SQLConnectionR As New SqlConnection
        Dim cmdR As New SqlCommand
        ' readsetting is called only while the shared server name is still empty. Both connection
        ' strings below are built from those shared values and differ only in catalog.
        If sqlserveradial = "" Then readsetting()
        SQLConnection.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnection.Open()
        SQLConnectionR.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnectionR.Open()
        Dim kusa As String = ""
        Dim kugi As String = ""
        Dim sayamb As Double
        Dim subeid As Integer

        ' subeid comes from the text before the first comma of isyeri, so "2, Name" gives 2. If
        ' that text is not numeric, the conversion throws and the catch sets -1.
        Try
            subeid = Split(isyeri, ",")(0)
        Catch ex As Exception
            subeid = -1
        End Try
        Dim yetki As String = ""

        ' If several DEPOUSER rows share the ref, the loop keeps the AYETKI of the last one read.
        ' If none match, yetki stays empty and no store passes the check further down.
        cmdR.Connection = SQLConnectionR
        cmdR.CommandText = "Select AYETKI FROM DEPOUSER WHERE REF=@ref"
        cmdR.Parameters.AddWithValue("@ref", userid)
        Dr = cmdR.ExecuteReader
        Do While Dr.Read
            yetki = Dr.Item("AYETKI")
        Loop
        Dr.Close()

        cmd.Connection = SQLConnection
        cmd.CommandText = "Select * FROM L_CAPIWHOUSE Where FIRMNR='" & firmasec & "' AND DIVISNR='" & subeid & "' ORDER BY LOGICALREF ASC"
        Dr = cmd.ExecuteReader()
        Do While Dr.Read()
            sayamb = Dr.Item("NR")
            ' The rights string is searched for a token built as "-branch_store-". For example,
            ' branch 2 and store NR 5 give "-2_5-". sayamb is a Double, but whole values
            ' concatenate without decimals.
            If InStr(yetki, "-" & subeid & "_" & sayamb & "-") > 0 Then
                ' The compare value is the store number padded to three digits, a comma and a
                ' space, then the name, such as "005, Main". The caller must send ambar1 and
                ' ambar2 in exactly this form to get a selection.
                If ambar1 = (sayamb.ToString("000") & ", ") & Dr.Item("NAME") Then
                    kusa = kusa & ("<option selected value='" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "'>" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "</Option>")
                Else
                    kusa = kusa & ("<option value='" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "'>" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "</Option>")
                End If
                If ambar2 = (sayamb.ToString("000") & ", ") & Dr.Item("NAME") Then
                    kugi = kugi & ("<option selected value='" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "'>" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "</Option>")
                Else
                    kugi = kugi & ("<option value='" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "'>" & sayamb.ToString("000") & ", " & Dr.Item("NAME") & "</Option>")
                End If
            End If
        Loop
        Dr.Close()
        SQLConnection.Close()
        SQLConnectionR.Close()

        ' The caller splits the result on "-#-" to get the two lists back.
        Return kusa & "-#-" & kugi
    End Function

    ''' <summary>
    ''' Works in two modes. A userid of "0" lists every user from L_CAPIUSER and returns "first".
    ''' Any other userid also checks that user's password against DEPOUSER and stores the resulting
    ''' rights in the session for the other page methods.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
        Public Shared Function Satelyukleme(ByVal userid As String, ByVal pass As String) As String
        Dim SQLConnection As New SqlConnection
        Dim Dr As SqlDataReader
        Dim cmd As New SqlCommand
        Dim SQLConnectionR As New SqlConnection
        Dim cmdR As New SqlCommand
        If sqlserveradial = "" Then readsetting()
        SQLConnection.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnection.Open()
        SQLConnectionR.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnectionR.Open()
        Dim dtkul As New DataTable
        ' Declaring the columns before Load gives each one a string type and a default value. Rows
        ' loaded from DEPOUSER fill these columns by name.
        dtkul.Columns.Add("REF", Type.GetType("System.String")).DefaultValue = "0"
        dtkul.Columns.Add("KUL", Type.GetType("System.String")).DefaultValue = ""
        dtkul.Columns.Add("PASS", Type.GetType("System.String")).DefaultValue = ""
        dtkul.Columns.Add("YETKI", Type.GetType("System.String")).DefaultValue = "0000000"
        dtkul.Columns.Add("CISAMB", Type.GetType("System.String")).DefaultValue = ""
        dtkul.Columns.Add("GISAMB", Type.GetType("System.String")).DefaultValue = ""
        dtkul.Columns.Add("AYETKI", Type.GetType("System.String")).DefaultValue = ""

        cmdR.Connection = SQLConnectionR
        cmdR.CommandText = "Select * FROM DEPOUSER"
        Dr = cmdR.ExecuteReader
        dtkul.Load(Dr)
        Dr.Close()

        Dim kulref As String = ""
        Dim kuladi As String = ""
        Dim yetki As String = "00000000"
        Dim sonuc As String = ""
        Dim girismesaj As String = "err"
        Dim pas As String = ""
        Dim sayamb As Double = 0
        Dim cisamb As String = ""
        Dim gisamb As String = ""
        Dim cisambkod As String = ""
        Dim gisambkod As String = ""
        Dim sorguw As String = ""
        ' Each shared user filter is appended as an IN list unless it is empty or "-1". The values
        ' go into the SQL text exactly as stored.
        If userfirma <> "" And userfirma <> "-1" Then
            sorguw += "  AND FIRMNR IN(" & userfirma & ")"
        End If
        If usergrup1 <> "" And usergrup1 <> "-1" Then
            sorguw += "  AND GROUPS1 IN(" & usergrup1 & ")"
        End If
        If usergrup2 <> "" And usergrup2 <> "-1" Then
            sorguw += "  AND GROUPS2 IN(" & usergrup2 & ")"
        End If
        If usergrup3 <> "" And usergrup3 <> "-1" Then
            sorguw += "  AND GROUPS3 IN(" & usergrup3 & ")"
        End If
        If usergrup4 <> "" And usergrup4 <> "-1" Then
            sorguw += "  AND GROUPS4 IN(" & usergrup4 & ")"
        End If
        If usergrup5 <> "" And usergrup5 <> "-1" Then
            sorguw += "  AND GROUPS5 IN(" & usergrup5 & ")"
        End If

        cmd.Connection = SQLConnection
        cmd.CommandText = "Select * FROM L_CAPIUSER Where LOGICALREF<>0 " & sorguw & " ORDER BY LOGICALREF ASC"
        Dr = cmd.ExecuteReader
        Do While Dr.Read
            ' In listing mode no password is checked and no option is marked selected.
            If Trim(userid) = "0" Then
                girismesaj = "first"
                sonuc = sonuc & ("<option value='" & Dr.Item("LOGICALREF") & "-" & Dr.Item("NAME") & "'>" & Dr.Item("NAME") & "</Option>")
            Else
                ' Only the row whose LOGICALREF equals the trimmed userid goes through the
                ' password check. Every other row becomes a plain option.
                If Trim(userid) <> "" And Dr.Item("LOGICALREF").ToString = Trim(userid) Then
                    kulref = Dr.Item("LOGICALREF")
                    kuladi = Dr.Item("NAME")
                    ' When DEPOUSER holds no rows at all, the user is accepted without a password
                    ' and gets a string of all ones as rights.
                    If dtkul.Rows.Count = 0 Then
                        girismesaj = "ok"
                        yetki = "11111111111111111"
                    End If
                    ' For each DEPOUSER row with a matching REF, YETKI is taken whether or not the
                    ' password matches. A matching password sets "ok" and a wrong one sets "err".
                    ' If no row matches, girismesaj stays "err" and yetki keeps its starting
                    ' zeros.
                    For i = 0 To dtkul.Rows.Count - 1
                        If dtkul.Rows(i)("REF") = Dr.Item("LOGICALREF").ToString Then
                            yetki = dtkul.Rows(i)("YETKI")
                            If dtkul.Rows(i)("PASS") = pass Then
                                Try
                                    ' CISAMB and GISAMB hold two parts joined by "_". For example,
                                    ' "3_001" gives "3" and "001". A missing part makes the index
                                    ' throw, and the catch then uses "0".
                                    cisamb = Split(dtkul.Rows(i)("CISAMB"), "_")(0)
                                Catch ex As Exception
                                    cisamb = "0"

                                End Try
                                Try
                                    cisambkod = Split(dtkul.Rows(i)("CISAMB"), "_")(1)
                                Catch ex As Exception
                                    cisambkod = "0"

                                End Try
                                Try
                                    gisamb = Split(dtkul.Rows(i)("GISAMB"), "_")(0)
                                Catch ex As Exception
                                    gisamb = "0"

                                End Try
                                Try
                                    gisambkod = Split(dtkul.Rows(i)("GISAMB"), "_")(1)
                                Catch ex As Exception
                                    gisambkod = "0"

                                End Try
                                pas = pass
                                girismesaj = "ok"
                            Else
                                girismesaj = "err"
                            End If
                        End If
                    Next
                    ' Only the matched user's option is marked selected, so the page shows who is
                    ' logged in.
                    sonuc = sonuc & ("<option value='" & Dr.Item("LOGICALREF") & "-" & Dr.Item("NAME") & "' selected=""true"">" & Dr.Item("NAME") & "</Option>")
                Else
                    sonuc = sonuc & ("<option value='" & Dr.Item("LOGICALREF") & "-" & Dr.Item("NAME") & "'>" & Dr.Item("NAME") & "</Option>")
                End If
            End If
        Loop
        Dr.Close()
        SQLConnection.Close()
        SQLConnectionR.Close()
        ' The rights that the other page methods check are those of this login, kept on the server.
        If Trim(userid) <> "0" Then HttpContext.Current.Session("kulyet") = If(girismesaj = "ok", yetki, "")
        ' The result has ten fields in a fixed order, each followed by "-#-". The order is:
        ' options, ref, name, rights, password, status, then the two store numbers and their two
        ' codes. The caller must read them in that order.
        Return sonuc & "-#-" & kulref & "-#-" & kuladi & "-#-" & yetki & "-#-" & pas & "-#-" & girismesaj & "-#-" & Trim(cisamb) & "-#-" & Trim(cisambkod) & "-#-" & Trim(gisamb) & "-#-" & Trim(gisambkod) & "-#-"
    End Function

    ''' <summary>
    ''' Resolves the input in stages and returns the first one that hits. First it tries a unit
    ''' barcode, then a serial or lot code, then a search of item code and name. Results are tagged
    ''' "&lt;barkod&gt;", "&lt;cok&gt;" or "&lt;err&gt;", and an empty string means no result.
    ''' </summary>
    <WebMethod()>
    Public Shared Function Stokyukleme(ByVal barkodkodack As String, ByVal cikisambarno As String, ByVal girisambarno As String) As String
        Dim sonuc As String
        Dim SQLConnection As New SqlConnection
        Dim Dr As SqlDataReader
        Dim cmd As New SqlCommand

        If sqlserveradial = "" Then readsetting()
        SQLConnection.Close()
        SQLConnection.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnection.Open()
        ' The later queries hold date literals written as day.month.year. This session setting
        ' makes SQL Server read them in day-month-year order.
        If SQLConnection.State = ConnectionState.Open Then
            cmd.Connection = SQLConnection
            cmd.CommandText = "Set DateFormat dmy"
            cmd.ExecuteNonQuery()
        End If
        Dim barkodcontrold(4) As String
        Dim itemrefr As Integer = 0
        Dim unitlinerefr As Integer = 0
        Dim typr As Integer = 0
        Dim wbarcodeshiftr As Integer = 0
        Dim sorguwhere As String = ""
        Dim whereref As String = ""
        Dim dttajson As String = ""
        Dim ambartoplam As String = ""
        Dim sayfasayitoplam As String = ""
        Dim dttableson As New DataTable
        dttableson.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        dttableson.Columns.Add("CODE", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("NAME", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("BIRIMREF", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("UNITSETREF", Type.GetType("System.String")).DefaultValue = "0"
        dttableson.Columns.Add("CAMBARMIKTAR", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("GAMBARMIKTAR", Type.GetType("System.String")).DefaultValue = ""
        dttableson.Columns.Add("ATOPLAM", Type.GetType("System.String")).DefaultValue = ""

        Dim ambno As Integer = 0
        Dim giambno As Integer = 0
        ' The store number is the text before the first comma of the posted value, so "003, Main"
        ' gives 3. An empty value keeps 0.
        If cikisambarno <> "" Then ambno = Split(cikisambarno, ",")(0)
        If girisambarno <> "" Then giambno = Split(girisambarno, ",")(0)

        Dim barkod As String = ""
        Dim miktarımız As Double = 1
        Dim sayfalink As String = ""
        Try
            If barkodkodack <> "" Then

                ' Input starting with 27, 28 or 29 is looked up by its first seven characters
                ' only. The rest is read further down as a quantity.
                If Mid(barkodkodack, 1, 2) = "27" Or Mid(barkodkodack, 1, 2) = "28" Or Mid(barkodkodack, 1, 2) = "29" Then
                    barkod = Mid(barkodkodack, 1, 7)
                Else
                    barkod = barkodkodack
                End If


                cmd.Connection = SQLConnection
                cmd.CommandText = "Select * FROM " & sorgufirmalı & "_UNITBARCODE WHERE BARCODE=@barkod"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@barkod", barkod)
                Dr = cmd.ExecuteReader()
                ' If several barcode rows match, the values of the last row read are kept.
                Do While Dr.Read
                    itemrefr = Dr.Item("ITEMREF")
                    unitlinerefr = Dr.Item("UNITLINEREF")
                    typr = Dr.Item("TYP")
                    wbarcodeshiftr = Dr.Item("WBARCODESHIFT")
                Loop
                Dr.Close()
                If itemrefr > 0 Then
                    If typr = 1 Then
                        Try
                            ' For type 1 barcodes, characters from the eighth onward are taken and
                            ' a comma is inserted at 5 minus the shift. For example, "012345" with
                            ' shift 0 becomes "01234,5", which is 1234.5 under a comma-decimal
                            ' culture. If the text is too short for the insert, the catch falls
                            ' back to 1.
                            miktarımız = Mid(barkodkodack, 8, 12).ToString.Insert(5 - wbarcodeshiftr, ",")
                        Catch ex As Exception
                            miktarımız = 1
                        End Try
                    End If
                    ' The quantity is sent back with a dot as decimal separator, whatever the
                    ' server culture.
                    sonuc = "<barkod>" & itemrefr & "<>" & unitlinerefr & "<>" & miktarımız.ToString.Replace(",", ".") & "<>"
                    GoTo cikis


                End If
                Dim ctrlserItem As Integer = 0
                cmd.Connection = SQLConnection
                cmd.CommandText = "Select * FROM " & sorgufirmalıdonemlı & "_SERILOTN WHERE SLTYPE='2' AND CODE=@kod"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@kod", Trim(barkodkodack))
                Dr = cmd.ExecuteReader()
                Do While Dr.Read
                    ctrlserItem = Dr.Item("ITEMREF")
                Loop
                Dr.Close()
                If ctrlserItem > 0 Then
                    sonuc = "<barkod>" & ctrlserItem & "<>" & 0 & "<>" & 1 & "<>"
                    GoTo cikis
                End If
                ' The search term is passed as a parameter and matched anywhere in the item code
                ' or name.
                sorguwhere = " AND (ITEM.CODE LIKE '%' + @ara + '%' OR ITEM.NAME LIKE '%' + @ara + '%')"
                whereref = " WHERE UNITSETREF=ITEM.UNITSETREF AND MAINUNIT=1"
                ' A barcode row can leave a unit line without a positive item ref. In that case
                ' the unit columns use that exact line; otherwise they use the main unit of the
                ' item's unit set.
                If unitlinerefr > 0 Then whereref = " WHERE LOGICALREF='" & unitlinerefr & "'"
                cmd.Connection = SQLConnection
                ' Returns at most 100 active items with CARDTYPE not 22. The two stock columns sum
                ' ONHAND up to today for the from-store and the to-store, using the store numbers
                ' parsed above.
                cmd.CommandText = ("Select TOP 100 ITEM.LOGICALREF AS LOGICALREF, ITEM.CODE AS CODE, ITEM.NAME AS NAME, " & "BIRIM=ISNULL((SELECT CODE FROM " & sorgufirmalı & "_UNITSETL " & whereref & "),''), " & "BIRIMREF=ISNULL((SELECT LOGICALREF FROM " & sorgufirmalı & "_UNITSETL " & whereref & "),''), " & "ISNULL(UNITSETREF,'0') AS UNITSETREF, " & "CAMBARMIKTAR=ISNULL((SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = '" & ambno & "') AND (STOCKREF = ITEM.LOGICALREF) AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & Date.Now.Date & "')),''), " & "GAMBARMIKTAR=ISNULL((SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = '" & giambno & "') AND (STOCKREF = ITEM.LOGICALREF) AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & Date.Now.Date & "')),'') " & "FROM " & sorgufirmalı & "_ITEMS ITEM WHERE ITEM.ACTIVE=0 AND ITEM.CARDTYPE<>22" & sorguwhere)
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ara", barkodkodack)
                ' The full query text is passed to Log_FisErrorYaz before it runs.
                Log_FisErrorYaz(cmd.CommandText)
                Dr = cmd.ExecuteReader
                dttableson.Load(Dr)
                Dr.Close()
                cmd.Parameters.Clear()
                ' For each found item, one more query builds an HTML table of every store of
                ' firmasec with the item's balance. That is one round trip per item, so up to 100.
                For i = 0 To dttableson.Rows.Count - 1
                    ambartoplam = ("<table class=""table table-striped table-bordered display table-hover dataTableSylechild""><thead><tr style=""background-color: #CCCCCC;""><th style=""width:70%"">Ambar</th><th style=""width:30%"">Bakiye</th></tr></thead><tbody> ")
                    cmd.Connection = SQLConnection
                    cmd.CommandText = ("Select NR,NAME, AMBARTOPLAM=ISNULL((SELECT SUM(ONHAND) AS TOPLAM FROM " & sorgufirmalıdonemlıwiev & "_STINVTOT WITH(NOLOCK) WHERE (INVENNO = AMB.NR) AND (STOCKREF = '" & dttableson.Rows(i)("LOGICALREF") & "') AND (DATE_ > '19.05.1919') AND (DATE_ <= '" & Date.Now.Date & "')),'') FROM L_CAPIWHOUSE AMB Where AMB.FIRMNR='" & firmasec & "' ORDER BY AMB.LOGICALREF ASC")
                    Dr = cmd.ExecuteReader()
                    Do While Dr.Read()
                        ambartoplam = ambartoplam & ("<tr style=""background-color: #FFFFFF;""><td>" & Dr.Item("NR") & "-" & Dr.Item("NAME") & "</td><td>" & Dr.Item("AMBARTOPLAM") & "</td></tr>")
                    Loop
                    Dr.Close()
                    ambartoplam = ambartoplam & "</tbody></table>"
                    ' The HTML table is stored in the ATOPLAM column so it goes into the JSON
                    ' together with the item.
                    dttableson.Rows(i)("ATOPLAM") = ambartoplam
                Next
                dttajson = DataTableToJson(dttableson)

                SQLConnection.Close()
                ' A non-empty JSON string from DataTableToJson is returned with the "<cok>" tag.
                ' Otherwise the result is empty.
                If dttajson <> "" Then
                    sonuc = "<cok>" & dttajson
                    GoTo cikis
                End If
                sonuc = ""
                GoTo cikis
            End If
        Catch ex As Exception
            SQLConnection.Close()
            ' Any failure in the lookup stages is returned to the caller as text after "<err>"
            ' instead of being thrown.
            sonuc = "<err>" & Err.Description
            GoTo cikis
        End Try
        ' Reached only when the input is empty, which gives an empty result.
        sonuc = ""
' Every path jumps here, so the connection is closed once more before the result is returned.
cikis:
        SQLConnection.Close()
        Return sonuc
    End Function

    ''' <summary>
    ''' Counts the DEPOTRANSFIS rows whose ONAY is 1, 2 or 3 by reading each row and adding one per
    ''' row read.
    ''' </summary>
    <WebMethod()> _
      Public Shared Function onaybekleyenyukleme(ByVal sesref As String) As String
        Dim SQLConnection As New SqlConnection
        Dim Dr As SqlDataReader
        Dim cmd As New SqlCommand
        If sqlserveradial = "" Then readsetting()
        SQLConnection.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        SQLConnection.Open()

        Dim stlsay As Integer = 0
        cmd.Connection = SQLConnection
        cmd.CommandText = "Select * FROM DEPOTRANSFIS WHERE ONAY IN(1,2,3)"
        Dr = cmd.ExecuteReader
        Do While Dr.Read
            stlsay = stlsay + 1
        Loop
        Dr.Close()
        SQLConnection.Close()
        ' The Integer count is returned as text through implicit conversion to the String result.
        Return stlsay
    End Function

End Class
