Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Data.Common.DbDataReader
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization


Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page code-behind that, on each load, reads the configured firm and period from the Logo
    ''' database and shows them in datatex, and on the first request fills carilist with active
    ''' accounts. readsetting must run before any connection is built, because sqlserveradial and
    ''' the other connection values come from it; Cariyukleme and the web method call it themselves
    ''' when sqlserveradial is still empty. Two shared helpers turn a data reader or a DataTable
    ''' into comma-joined JSON objects without the outer brackets. The web method isyeri1yukleme
    ''' builds two HTML option lists of divisions, filtered by a permission string read from the
    ''' second database and joined by "-#-".
    ''' </summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents carilist As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ack As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents aramatex As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents HiddenField3 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents onaymesajlabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents HiddenField2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hiddenyer As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents mesajlabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents userpass As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents urlparameter As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents sesrefhidden As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents kulyet As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents objectbilgitex As Global.System.Web.UI.WebControls.Label
    Protected WithEvents datatex As Global.System.Web.UI.WebControls.Label
    Protected WithEvents kul As Global.System.Web.UI.WebControls.Label

    Public menustr As String = ""
    Public girisbilgi As String = ""
    Public anduygulamalink As String = ""
    ''' <summary>
    ''' Shared fields hold one value for every request in the application domain, not one per page
    ''' instance; vers is overwritten by every Page_Load.
    ''' </summary>
    Public Shared siparistoplami As String = ""
    Public Shared satinalmatoplami As String = ""

    Public Shared isyeriitem As String = ""

    Public Shared ambaritem As String = ""
    Public GuidRef As String = ""
    Public Shared vers As String = ""

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        vers = GetVersion()
        Dim cn As New SqlConnection
        Dim cmd As SqlCommand = New SqlCommand
        Dim dr As SqlDataReader

        readsetting()

        ' Mid is 1-based, so this keeps the first 8 characters of the GUID text, which are the hex
        ' digits before its first hyphen.
        GuidRef = Mid(Guid.NewGuid.ToString(), 1, 8)

        Dim menui As String = ""

        cn.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = "Select FIRM.NR,FIRM.NAME,BEGDATE=(Select FORMAT(BEGDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donem),ENDDATE=(Select FORMAT(ENDDATE, 'dd.MM.yyyy') FROM L_CAPIPERIOD WHERE FIRMNR=FIRM.NR AND NR=@donem) FROM L_CAPIFIRM  FIRM Where NR=@firma"
        ' The trailing & "" turns a Nothing into an empty string, so AddWithValue always receives
        ' a string value.
        cmd.Parameters.AddWithValue("@donem", CStr(donemsec) & "")
        cmd.Parameters.AddWithValue("@firma", CStr(firmasec) & "")
        dr = cmd.ExecuteReader()
        ' Each row overwrites datatex, so only the last row counts; with no matching firm row the
        ' label keeps its previous text.
        Do While dr.Read
            datatex.Text = firmasec & "- " & dr.Item("NAME").ToString() & "   " & donemsec & "- (" & dr.Item("BEGDATE").ToString() & "-" & dr.Item("ENDDATE").ToString & ")   (" & sqllogoveritabanial & ")   (" & sqlrstveritabanial & ") - "
        Loop
        dr.Close()
        cn.Close()

        ' Without this guard, with view state on, each postback would append every account again
        ' on top of the items already restored.
        If Not IsPostBack Then Cariyukleme()

    End Sub

    Sub Cariyukleme()
        Dim cn As New SqlConnection
        Dim dr As SqlDataReader
        Dim cmd As SqlCommand = New SqlCommand

        If sqlserveradial = "" Then readsetting()

        ' The placeholder with value "0" is added first, so it stays at the top of the list above
        ' the accounts.
        carilist.Items.Add(New ListItem("Cari Seçiniz", "0"))
        cn.Close()

        cn.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal
        cn.Open()
        cmd.Connection = cn
        ' The table name is built by prefixing sorgufirmalı to "_CLCARD"; only rows with ACTIVE=0
        ' and CARDTYPE other than 22 are loaded.
        cmd.CommandText = "Select CL.LOGICALREF AS LOGICALREF,CL.CODE AS CODE, CL.DEFINITION_ AS DEFINITION_ FROM " & sorgufirmalı & "_CLCARD CL WHERE CL.ACTIVE=0 AND CL.CARDTYPE<>22"
        dr = cmd.ExecuteReader()
        Do While dr.Read
            ' Display text is CODE, "- " and at most the first 100 characters of DEFINITION_; the
            ' item value is LOGICALREF.
            carilist.Items.Add(New ListItem(dr.Item("CODE") & "- " & Mid(dr.Item("DEFINITION_").ToString(), 1, 100), dr.Item("LOGICALREF")))
        Loop
        dr.Close()
        cn.Close()
    End Sub

    Private Shared Function ConvertDataReaderToJSON(ByVal rdr As SqlDataReader) As String

        Try
            ' numFields is the last column index, not the count: with 3 columns it is 2 and the
            ' arrays hold 3 elements.
            Dim numFields = rdr.FieldCount() - 1
            Dim columnNames = New String(numFields) {}

            For i As Integer = 0 To numFields
                columnNames(i) = rdr.GetName(i)
            Next

            Dim rowSep = "{"
            Dim sb = New StringBuilder()


            While rdr.Read()
                Dim colSep = String.Empty

                Dim aValues = New Object(numFields) {}

                rdr.GetValues(aValues)

                sb.Append(rowSep)
                For i As Integer = 0 To numFields
                    ' Every value is written as a quoted string whatever its column type, after
                    ' each occurrence of My.Resources.tirnak is replaced by an apostrophe; DBNull
                    ' becomes "".
                    sb.AppendFormat("{0}""{1}"":""{2}""", colSep, columnNames(i).ToString(), Replace(aValues(i).ToString(), My.Resources.tirnak, "'"))
                    colSep = ","

                Next

                sb.Append("}")
                ' Objects are separated by commas with no enclosing brackets: two rows of columns
                ' A and B give {"A":"1","B":"x"},{"A":"2","B":"y"}. No rows, or any exception,
                ' gives "".
                rowSep = ",{"
            End While


            Return sb.ToString()
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Shared Function DataTableToJson(ByVal dt As DataTable) As String


        Dim ser = New JavaScriptSerializer()
        ser.MaxJsonLength = Int32.MaxValue - 3

        Dim rows = New List(Of Dictionary(Of String, Object))()
        Dim row As Dictionary(Of String, Object)

        For Each dr As DataRow In dt.Rows

            row = New Dictionary(Of String, Object)()
            For Each col As DataColumn In dt.Columns
                row.Add(col.ColumnName, dr(col))
            Next
            rows.Add(row)

        Next
        ' Mid from position 2 drops the leading "[" and TrimEnd drops the trailing "]", so
        ' [{"A":1}] becomes {"A":1} and an empty table, "[]", becomes "".
        Return Mid(ser.Serialize(rows), 2).TrimEnd("]"c)

    End Function


    <WebMethod()>
    Public Shared Function isyeri1yukleme(ByVal userid As String, ByVal isyeri1 As String, ByVal isyeri2 As String) As String

        Dim cn As New SqlConnection
        Dim dr As SqlDataReader
        Dim cmd As SqlCommand = New SqlCommand
        Dim cn1 As New SqlConnection
        Dim cmd1 As SqlCommand = New SqlCommand
        ' Shared web methods have no page instance, so settings are loaded here when
        ' sqlserveradial is still empty.
        If sqlserveradial = "" Then readsetting()
        cn.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal
        cn.Open()
        cn1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal
        cn1.Open()

        Dim sonuc As String = ""
        Dim sonuc1 As String = ""
        Dim depokodu As Double = 0.0
        Dim kullanicidepolari As String = ""

        cmd1.Connection = cn1
        cmd1.CommandText = "Select AYETKI FROM DEPOUSER WHERE REF=@ref"
        ' A Nothing userid is sent as "", which normally matches no user; in that case
        ' kullanicidepolari stays empty and the method returns just "-#-".
        cmd1.Parameters.AddWithValue("@ref", If(userid, ""))
        dr = cmd1.ExecuteReader()
        Do While dr.Read
            ' If several DEPOUSER rows share the REF, the last one read wins.
            kullanicidepolari = dr.Item("AYETKI")

        Loop
        dr.Close()


        cmd.Connection = cn
        cmd.CommandText = "Select * FROM L_CAPIDIV Where FIRMNR=@firma ORDER BY LOGICALREF ASC"
        cmd.Parameters.AddWithValue("@firma", CStr(firmasec) & "")
        dr = cmd.ExecuteReader()


        Do While dr.Read

            ' depokodu is a Double, so "-" & depokodu below uses its plain text form, e.g. 5 gives
            ' "-5_"; ToString("000") pads it to "005" for display.
            depokodu = dr.Item("NR")

            ' A division is listed only when the permission string contains "-NR_"; "-5_" does not
            ' match inside "-15_" because the hyphen must directly precede the number.
            If InStr(kullanicidepolari, "-" & depokodu & "_") > 0 Then

                ' Both lists hold the same divisions; isyeri1 marks the selected option in the
                ' first and isyeri2 in the second, compared against the exact text "005, NAME".
                If isyeri1 = (depokodu.ToString("000") & ", " & dr.Item("NAME")) Then
                    sonuc = sonuc & "<option selected value='" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "'>" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "</Option>"
                Else
                    sonuc = sonuc & "<option value='" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "'>" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "</Option>"
                End If

                If isyeri2 = (depokodu.ToString("000") & ", " & dr.Item("NAME")) Then
                    sonuc1 = sonuc1 & "<option selected value='" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "'>" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "</Option>"
                Else
                    sonuc1 = sonuc1 & "<option value='" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "'>" & depokodu.ToString("000") & ", " & dr.Item("NAME") & "</Option>"
                End If

            End If

        Loop
        dr.Close()
        cn.Close()
        cn1.Close()

        ' The caller splits the two option lists on "-#-", the first for isyeri1 and the second
        ' for isyeri2.
        Return sonuc & "-#-" & sonuc1


    End Function

End Class
