Option Explicit On
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Object
Imports System.Web.Services
Imports System.Xml.XPath
''' <summary>
''' Code-behind for a parameters page; its shared web methods are gated by a session flag that only
''' mastergiris sets, and they read and replace user permission rows in DEPOUSER.
''' </summary>
Public Class parametre
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set on each load to the first 8 characters of a new GUID; in the standard hyphenated text
    ''' form that is exactly the first group, with no hyphen.
    ''' </summary>
    Public GuidRef As String = ""
    ''' <summary>
    ''' Being Shared, this value is common to every request and session in the application, and each
    ''' page load overwrites it.
    ''' </summary>
    Public Shared vers As String = ""
    ''' <summary>
    ''' Preselects the approval option from the onayparam key in ayar.ini at the site root. Values
    ''' "1" to "4" select items 0 to 3 of onayparamlist; any other value leaves the list's selection
    ''' as the markup defines it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        vers = GetVersion()
        GuidRef = Mid(System.Guid.NewGuid.ToString(), 1, 8)
        ' This is the same file and key that kaydet writes, so the selection shown reflects the
        ' last saved record set.
        Dim onaparam As String = ReadINI("Genel", "onayparam", HttpContext.Current.Server.MapPath("~") & "\ayar.ini")

        If onaparam = "1" Then
            onayparamlist.Items(0).Selected = True
        End If

        If onaparam = "2" Then
            onayparamlist.Items(1).Selected = True
        End If

        If onaparam = "3" Then
            onayparamlist.Items(2).Selected = True
        End If


        If onaparam = "4" Then
            onayparamlist.Items(3).Selected = True
        End If


    End Sub

    ''' <summary>
    ''' Turns each row into a dictionary keyed by column name and serializes the list as a JSON
    ''' array. It then strips the leading "[" with Mid and the trailing "]" with TrimEnd, so the
    ''' caller receives bare comma-separated objects. For example, two rows give "{...},{...}" and
    ''' an empty table gives "[]", which becomes "".
    ''' </summary>
    Public Shared Function DataTableToJson(dt As DataTable) As String
        Dim serializer As New JavaScriptSerializer()
        ' The limit is raised close to Int32.MaxValue because the rows carry long HTML fragments
        ' that could exceed the serializer's default length limit and make Serialize throw.
        serializer.MaxJsonLength = Int32.MaxValue - 3
        Dim rowList As New List(Of Dictionary(Of String, Object))()
        For Each dr As DataRow In dt.Rows
            Dim row As New Dictionary(Of String, Object)()
            For Each col As DataColumn In dt.Columns
                row.Add(col.ColumnName, dr(col))
            Next
            rowList.Add(row)
        Next
        ' TrimEnd removes only trailing "]" characters, and the last object ends with "}", so only
        ' the array's closing bracket is removed.
        Return Mid(serializer.Serialize(rowList), 2).TrimEnd("]"c)
    End Function
    ''' <summary>
    ''' Compares the given password with masterpassword from ayar.ini. On a match it sets
    ''' Session("master"), which kullaniciyukleme, kulsil and kaydet all require. A mismatch returns
    ''' "err" without touching the session, so an earlier successful login stays in effect.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
   Public Shared Function mastergiris(ByVal password As String) As String
        Dim masterpassword As String = ReadINI("Genel", "masterpassword", HttpContext.Current.Server.MapPath("~") & "\ayar.ini")
        If password = masterpassword Then
            HttpContext.Current.Session("master") = True
            Return "ok"
        Else
            Return "err"
        End If
    End Function
    ''' <summary>
    ''' Requires the session flag and returns "" without it. It opens one connection to the
    ''' sqllogoveritabanial catalog (L_CAPIUSER, L_CAPIWHOUSE, L_CAPIDIV) and one to
    ''' sqlrstveritabanial (DEPOUSER). It builds one row per user whose fields hold HTML checkboxes
    ''' and options, and returns them through DataTableToJson.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
Public Shared Function kullaniciyukleme() As String
        If HttpContext.Current.Session("master") Is Nothing Then Return ""
        Dim SqlConnection1 As New SqlConnection()
        Dim sqlconn1 As New SqlConnection()
        Dim myReader As SqlDataReader
        Dim myCommand As SqlCommand = New SqlCommand()
        Dim myCommand2 As SqlCommand = New SqlCommand()

        ' Connection settings are loaded only when the shared server name is still empty; later
        ' calls reuse the loaded values.
        If sqlserveradial = "" Then
            readsetting()
        End If

        SqlConnection1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqllogoveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal + ""
        SqlConnection1.Open()

        sqlconn1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal + ""
        sqlconn1.Open()

        Dim sonuc As String = ""
        Dim tablo As New DataTable()
        ' Columns are predefined as strings with defaults. The user query returns no CISAMB or
        ' GISAMB, so after Load those keep "" until the DEPOUSER lookup fills them.
        tablo.Columns.Add("LOGICALREF", Type.GetType("System.String")).DefaultValue = "0"
        tablo.Columns.Add("KUL", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("PASS", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("YETKI", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("CISAMB", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("GISAMB", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("AYETKI", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("TLCIKGY", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("TLGIRGY", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("TLCIKOY", Type.GetType("System.String")).DefaultValue = ""
        tablo.Columns.Add("TLGIROY", Type.GetType("System.String")).DefaultValue = ""

        Dim yetkiset As String = ""
        yetkiset = yetkiset & "<input id=""y1aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transfer Yapabilir<br>"
        yetkiset = yetkiset & "<input id=""y2aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transferi Silebilir<br>"
        yetkiset = yetkiset & "<input id=""y3aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transferi Onaylayabilir<br>"
        yetkiset = yetkiset & "<input id=""y4aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transferi Onaya Sunulsun<br>"
        yetkiset = yetkiset & "<input id=""y5aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Parametreleri Değiştirebilir<br>"
        yetkiset = yetkiset & "<input id=""y6aref"" type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Sayım Yapabilir<br>"

        ' A condition is appended for each of userfirma and usergrup1 to usergrup5 that is neither
        ' empty nor "-1". The value goes inside IN(...) as given, so it must already be a
        ' comma-separated list; for example, "1,2" adds " AND FIRMNR IN(1,2)".
        Dim yetkileriniz As String = ""
        If userfirma <> "" And userfirma <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND FIRMNR IN(" & userfirma & ")"
        End If
        If usergrup1 <> "" And usergrup1 <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND GROUPS1 IN(" & usergrup1 & ")"
        End If
        If usergrup2 <> "" And usergrup2 <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND GROUPS2 IN(" & usergrup2 & ")"
        End If
        If usergrup3 <> "" And usergrup3 <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND GROUPS3 IN(" & usergrup3 & ")"
        End If
        If usergrup4 <> "" And usergrup4 <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND GROUPS4 IN(" & usergrup4 & ")"
        End If
        If usergrup5 <> "" And usergrup5 <> "-1" Then
            yetkileriniz = yetkileriniz & "  AND GROUPS5 IN(" & usergrup5 & ")"
        End If


        myCommand.Connection = SqlConnection1
        ' Ordering by LOGICALREF fixes each user's row index i, and i is used in every generated
        ' checkbox id. Rows with LOGICALREF 0 are excluded.
        myCommand.CommandText = "Select LOGICALREF AS LOGICALREF, NAME AS KUL, PASS='', YETKI='', AYETKI='', TLCIKGY='', TLGIRGY='', TLCIKOY='', TLGIROY='' From L_CAPIUSER Where LOGICALREF<>0 " & yetkileriniz & " ORDER BY LOGICALREF ASC"
        myReader = myCommand.ExecuteReader()
        ' Load fills the predefined columns by name, and the placeholder columns selected as ''
        ' arrive empty.
        tablo.Load(myReader)
        myReader.Close()

        Dim yetkidiv As String = ""
        Dim kulyetkiambnr As Integer = 0
        Dim kulyetkidivnr As Integer = 0
        Dim kulcisamb As String = ""
        Dim kulgisamb As String = ""
        Dim AYETKIS As String = ""
        Dim TLCIKGYS As String = ""
        Dim TLGIRGYS As String = ""
        Dim TLCIKOYS As String = ""
        Dim TLGIROYS As String = ""

        ' Counts warehouses within one user and is reset to 0 per user. Ids join the user index
        ' and this counter as text; for example, user 0 with warehouse 3 gives "ayetki03".
        Dim yaz As Integer = 0
        For i As Integer = 0 To tablo.Rows.Count - 1
            tablo.Rows(i).Item("YETKI") = Replace(yetkiset, "ref", i)
            myCommand2.Connection = sqlconn1
            ' The lookup is parameterized by the user's LOGICALREF. If several rows match, each
            ' read overwrites the fields, so the last row read wins.
            myCommand2.CommandText = "Select * FROM DEPOUSER WHERE REF=@ref"
            myCommand2.Parameters.Clear()
            myCommand2.Parameters.AddWithValue("@ref", tablo.Rows(i).Item("LOGICALREF"))
            myReader = myCommand2.ExecuteReader()
            While myReader.Read()
                ' Each DEPOUSER row read starts a new div, so earlier content is not appended to.
                yetkidiv = "<div>"
                tablo.Rows(i).Item("PASS") = myReader("PASS").ToString
                tablo.Rows(i).Item("CISAMB") = myReader("CISAMB").ToString
                tablo.Rows(i).Item("GISAMB") = myReader("GISAMB").ToString
                tablo.Rows(i).Item("AYETKI") = myReader("AYETKI").ToString
                tablo.Rows(i).Item("TLCIKGY") = myReader("TLCIKGY").ToString
                tablo.Rows(i).Item("TLGIRGY") = myReader("TLGIRGY").ToString
                tablo.Rows(i).Item("TLCIKOY") = myReader("TLCIKOY").ToString
                tablo.Rows(i).Item("TLGIROY") = myReader("TLGIROY").ToString


                ' In DEPOUSER, YETKI is read as positional flags: characters 1 to 6 each mean
                ' granted when "1". Mid past the end returns "", so a short string leaves the
                ' remaining boxes unchecked. For example, "101001" checks boxes 1, 3 and 6.
                If Mid(myReader("YETKI"), 1, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y1a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Transfer Yapma<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y1a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transfer Yapma<br>"

                End If

                If Mid(myReader("YETKI"), 2, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y2a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Transfer Silme<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y2a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transfer Silme<br>"

                End If

                If Mid(myReader("YETKI"), 3, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y3a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Transfer Onaylama<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y3a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transfer Onaylama<br>"

                End If

                If Mid(myReader("YETKI"), 4, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y4a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Transferi Onaylansın<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y4a" & i & """  type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Transferi Onaylansın<br>"

                End If


                If Mid(myReader("YETKI"), 5, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y5a" & i & """ type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Parametreleri Değiştirebilir<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y5a" & i & """ type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Parametreleri Değiştirebilir<br>"

                End If
                If Mid(myReader("YETKI"), 6, 1) = "1" Then
                    yetkidiv = yetkidiv & "<input id=""y6a" & i & """ type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""1"" checked> Sayım Yapabilir<br>"
                Else
                    yetkidiv = yetkidiv & "<input id=""y6a" & i & """ type=""checkbox"" onclick=""y1click(this)"" name=""v1"" value=""0""> Sayım Yapabilir<br>"

                End If
                yetkidiv = yetkidiv & "</div>"
                tablo.Rows(i).Item("YETKI") = yetkidiv
            End While
            myReader.Close()


            ' These accumulators are reset per user so one user's warehouse lists never carry into
            ' the next.
            kulcisamb = ""
            kulgisamb = ""
            AYETKIS = ""
            TLCIKGYS = ""
            TLGIRGYS = ""
            TLCIKOYS = ""
            TLGIROYS = ""

            yaz = 0
            myCommand.Connection = SqlConnection1
            ' Lists every warehouse of the selected firm (firmasec), joined to its division on
            ' number within the same firm. Ordering by warehouse LOGICALREF keeps the yaz counter,
            ' and thus the ids, stable between loads.
            myCommand.CommandText = "Select AMB.NR AMBNR, AMB.NAME AS AMBNAME,DIV.NR AS DIVNR, DIV.NAME AS DIVNAME FROM L_CAPIWHOUSE AMB LEFT OUTER JOIN L_CAPIDIV DIV WITH(NOLOCK) ON (AMB.DIVISNR  =  DIV.NR AND DIV.FIRMNR=@firma) Where AMB.FIRMNR=@firma ORDER BY AMB.LOGICALREF ASC"
            myCommand.Parameters.Clear()
            myCommand.Parameters.AddWithValue("@firma", CStr(firmasec) & "")
            myReader = myCommand.ExecuteReader()
            While myReader.Read()
                ' Each warehouse is labelled with both numbers padded to three digits. DIVNR 1 and
                ' AMBNR 5 give "001, <division name>_005, <warehouse name>". CISAMB and GISAMB
                ' must equal this whole label, names included, for the option to be marked
                ' selected.
                kulyetkidivnr = CInt(myReader("DIVNR"))
                kulyetkiambnr = CInt(myReader("AMBNR"))

                'CISAMB
                If tablo.Rows(i).Item("CISAMB") = kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") Then
                    ' The stored value matched, so this warehouse's option is emitted as selected;
                    ' every warehouse still gets an option in the list.
                    kulcisamb = kulcisamb & "<option selected value='" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "'>" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "</Option>"
                Else
                    kulcisamb = kulcisamb & "<option value='" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "'>" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "</Option>"
                End If

                'GISAMB
                If tablo.Rows(i).Item("GISAMB") = kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") Then
                    ' Same matching as for CISAMB, against the separately stored GISAMB value.
                    kulgisamb = kulgisamb & "<option selected value='" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "'>" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "</Option>"
                Else
                    kulgisamb = kulgisamb & "<option value='" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "'>" & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "</Option>"
                End If

                'AYETKI
                If InStr(tablo.Rows(i).Item("AYETKI"), "-" & kulyetkidivnr & "_" & kulyetkiambnr & "-") > 0 Then
                    ' AYETKI is stored as concatenated "-div_amb-" tokens with unpadded numbers,
                    ' such as "-1_5-". Searching for the full token with both dashes keeps "-1_5-"
                    ' from matching "-11_5-" or "-1_50-". Checked boxes carry the token as value,
                    ' unchecked ones carry "no", and the name always holds the token.
                    AYETKIS = AYETKIS & "<input id=""ayetki" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""ayetkiclick(this)"" value=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- checked> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                Else
                    AYETKIS = AYETKIS & "<input id=""ayetki" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""ayetkiclick(this)"" value=""no""> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                End If

                'TLCIKGY
                If InStr(tablo.Rows(i).Item("TLCIKGY"), "-" & kulyetkidivnr & "_" & kulyetkiambnr & "-") > 0 Then
                    ' Uses the same token test as AYETKI. These boxes call tgyetkiclick, while the
                    ' TLGIRGY, TLCIKOY and TLGIROY boxes below call toyetkiclick.
                    TLCIKGYS = TLCIKGYS & "<input id=""TLCIKGY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""tgyetkiclick(this)"" value=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- checked> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                Else
                    TLCIKGYS = TLCIKGYS & "<input id=""TLCIKGY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""tgyetkiclick(this)"" value=""no""> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                End If

                'TLGIRGY
                If InStr(tablo.Rows(i).Item("TLGIRGY"), "-" & kulyetkidivnr & "_" & kulyetkiambnr & "-") > 0 Then
                    TLGIRGYS = TLGIRGYS & "<input id=""TLGIRGY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- checked> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                Else
                    TLGIRGYS = TLGIRGYS & "<input id=""TLGIRGY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=""no""> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                End If

                'TLCIKOY
                If InStr(tablo.Rows(i).Item("TLCIKOY"), "-" & kulyetkidivnr & "_" & kulyetkiambnr & "-") > 0 Then
                    TLCIKOYS = TLCIKOYS & "<input id=""TLCIKOY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- checked> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                Else
                    TLCIKOYS = TLCIKOYS & "<input id=""TLCIKOY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=""no""> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                End If

                'TLGIROY
                If InStr(tablo.Rows(i).Item("TLGIROY"), "-" & kulyetkidivnr & "_" & kulyetkiambnr & "-") > 0 Then
                    TLGIROYS = TLGIROYS & "<input id=""TLGIROY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- checked> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                Else
                    TLGIROYS = TLGIROYS & "<input id=""TLGIROY" & i & yaz & """ type=""checkbox"" name=-" & kulyetkidivnr & "_" & kulyetkiambnr & "- onclick=""toyetkiclick(this)"" value=""no""> " & kulyetkidivnr.ToString("000") & ", " & myReader("DIVNAME") & "_" & kulyetkiambnr.ToString("000") & ", " & myReader("AMBNAME") & "<br>"
                End If


                ' Advances the per-user warehouse counter after all six lists have used it, so
                ' every list gives the same warehouse the same suffix.
                yaz = yaz + 1
            End While
            myReader.Close()
            ' The raw stored values read from DEPOUSER are replaced by the generated HTML, so the
            ' JSON carries markup, not the stored tokens.
            tablo.Rows(i).Item("CISAMB") = kulcisamb
            tablo.Rows(i).Item("GISAMB") = kulgisamb
            tablo.Rows(i).Item("AYETKI") = AYETKIS
            tablo.Rows(i).Item("TLCIKGY") = TLCIKGYS
            tablo.Rows(i).Item("TLGIRGY") = TLGIRGYS
            tablo.Rows(i).Item("TLCIKOY") = TLCIKOYS
            tablo.Rows(i).Item("TLGIROY") = TLGIROYS

        Next
        ' Marks all rows unchanged; serialization reads the current values either way.
        tablo.AcceptChanges()

        ' The result has no outer brackets, as produced by DataTableToJson.
        sonuc = (DataTableToJson(tablo))

        SqlConnection1.Close()
        sqlconn1.Close()
        Return sonuc
    End Function

    ''' <summary>
    ''' With the session flag set, it deletes every DEPOUSER row. Without the flag it returns
    ''' silently, and the caller gets no indication either way.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Shared Sub kulsil()
        If HttpContext.Current.Session("master") Is Nothing Then Exit Sub
        Dim sqlconn1 As New SqlConnection()
        Dim myCommand2 As SqlCommand = New SqlCommand()
        If sqlserveradial = "" Then
            readsetting()
        End If

        sqlconn1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal + ""
        sqlconn1.Open()

        myCommand2.Connection = sqlconn1
        myCommand2.CommandText = "DELETE FROM DEPOUSER"
        myCommand2.ExecuteNonQuery()
        sqlconn1.Close()

    End Sub
    ''' <summary>
    ''' Each element of datatex is one record with fields separated by "&lt;1&gt;". Fields 0 to 10
    ''' become the INSERT values, and field 11 is written to onayparam in ayar.ini, so every record
    ''' needs at least 12 fields. Any exception, such as a short record, rolls back and returns
    ''' "&lt;err&gt;" plus the message. Success returns "ok".
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Shared Function kaydet(ByVal datatex() As String) As String
        If HttpContext.Current.Session("master") Is Nothing Then Return "<err>Ana Şifre Girilmedi."
        Dim sonuc As String
        Dim sqlconn1 As New SqlConnection()
        Dim myCommand2 As SqlCommand = New SqlCommand()
        If sqlserveradial = "" Then
            readsetting()
        End If

        sqlconn1.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal + ""
        sqlconn1.Open()
        ' The old users go only if all the new ones are stored.
        Dim islem As SqlTransaction = sqlconn1.BeginTransaction()
        Try

            Dim listkayit As New List(Of String)
            ' Copies the array into a list; it is only read, never modified.
            listkayit = datatex.ToList

            myCommand2.Connection = sqlconn1
            myCommand2.Transaction = islem
            myCommand2.CommandText = "DELETE FROM DEPOUSER"
            ' The delete runs inside the transaction, so a failed insert later also restores the
            ' deleted rows.
            myCommand2.ExecuteNonQuery()

            For k As Integer = 0 To listkayit.Count - 1
                ' This is written once per record, so the file keeps field 11 of the last record.
                ' The file write is outside the SQL transaction, so a rollback does not undo it.
                WriteINI("Genel", "onayparam", Split(listkayit(k), "<1>")(11), HttpContext.Current.Server.MapPath("~") & "\ayar.ini")
                myCommand2.Connection = sqlconn1
                ' The INSERT has no column list, so @d0 to @d10 must follow DEPOUSER's column
                ' order exactly.
                myCommand2.CommandText = "INSERT INTO DEPOUSER VALUES(@d0,@d1,@d2,@d3,@d4,@d5,@d6,@d7,@d8,@d9,@d10)"
                myCommand2.Parameters.Clear()
                For p As Integer = 0 To 10
                    ' Fields beyond index 10 are not inserted; index 11 is used only for the INI
                    ' value above.
                    myCommand2.Parameters.AddWithValue("@d" & p, Split(listkayit(k), "<1>")(p))
                Next
                myCommand2.ExecuteNonQuery()
            Next

        Catch
            ' Err.Description holds the message of the exception that reached this Catch.
            sonuc = "<err>" & Err.Description
            ' Rolling back also undoes the DELETE, so the previous user rows remain when any
            ' record fails.
            islem.Rollback()
            sqlconn1.Close()
            Return sonuc
        End Try
        ' Commit runs only after every record has been inserted, replacing the whole user set at
        ' once.
        islem.Commit()
        sqlconn1.Close()
        sonuc = "ok"

        Return sonuc

    End Function
End Class
