' Loads the site's settings from ayar.ini in the web root into shared fields and keeps one shared
' UnityApplication session logged in with them. readsetting reads each key through ReadINI, then
' calls firmadonemayarla to turn the company and period numbers into table-name prefixes.
' ObjectBaglan reuses or rebuilds the session with the loaded credentials, and Objectkullan
' reports whether object use is on and working. Every field is Shared, so all requests see the
' same values, and readsetting must run before the prefixes, credentials or session are used.
' Small helpers quote SQL text, swap number separators and append timestamped lines to two log
' files.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Web.Services
Imports UnityObjects

Public Class MyModule1

    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
    (ByVal lpApplicationname As String, ByVal lpKeyname As String, _
    ByVal lpString As String, ByVal lpFileName As String) As Integer

    'dÜ4.00.00 - WinApi Fonksiyonu
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
      ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Shared printgrid As Object
    Public Shared firma As String
    Public Shared donem As String
    ''' <summary>
    ''' Numeric forms of firma and donem, set by firmadonemayarla; they keep their previous value, 0
    ''' at first, when the text does not parse.
    ''' </summary>
    Public Shared firmasec As Integer
    Public Shared donemsec As Integer
    ''' <summary>
    ''' Built by firmadonemayarla: firma "5" with donem "1" gives "LG_005", "LG_005_01" and
    ''' "LV_005_01".
    ''' </summary>
    Public Shared sorgufirmalı As String
    Public Shared sorgufirmalıdonemlı As String
    Public Shared sorgufirmalıdonemlıwiev As String
    Public Shared object_user As String
    Public Shared object_password As String
    Public Shared object_cek As String
    Public Shared onayparam As String
    ''' <summary>
    ''' Nothing until ObjectBaglan first creates it.
    ''' </summary>
    Public Shared lg As UnityObjects.UnityApplication

    Public Shared sqlserveradial As String = ""
    Public Shared sqlserverkulal As String = ""
    Public Shared sqlserversifreal As String = ""
    Public Shared sqlrstveritabanial As String = ""
    Public Shared sqllogoveritabanial As String = ""

    ''' <summary>
    ''' Kept as "0" rather than empty: readsetting also resets it to "0" when the key is missing.
    ''' </summary>
    Public Shared transferonay As String = "0"
    Public Shared userfirma As String = "0"
    Public Shared usergrup1 As String = "0"
    Public Shared usergrup2 As String = "0"
    Public Shared usergrup3 As String = "0"
    Public Shared usergrup4 As String = "0"
    Public Shared usergrup5 As String = "0"


    ''' <summary>
    ''' Missing keys come back as the empty default. The 1024-character buffer bounds what the API
    ''' copies, so longer values are cut. The API's return count is not used, and any exception also
    ''' yields "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String) As String
        Try
            Dim RetVal As Integer
            Dim strBuf As New StringBuilder(1024)

            RetVal = GetPrivateProfileString(iSection, iKeyName, "", strBuf, strBuf.Capacity, iFileName)
            ReadINI = strBuf.ToString()
        Catch ex As Exception
            ReadINI = ""
        End Try
    End Function


    ''' <summary>
    ''' Failures are swallowed, so the caller gets no sign that nothing was written.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Packs the time into one number: hour times 2^24, minute times 2^16 and second times 256. For
    ''' example, 10:30:15 gives 167772160 + 1966080 + 3840 = 169742080. This is an instance member,
    ''' unlike the rest of the class.
    ''' </summary>
    Function logosaattonumeric(time As Date) As String
        Return CStr(time.Hour * 65536 * 256 + time.Minute * 65536 + time.Second * 256)
    End Function

    ''' <summary>
    ''' Returns the file version of the running assembly, or the fixed string when it cannot be
    ''' read.
    ''' </summary>
    Public Shared Function GetVersion() As String
        Try
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
            Return myFileVersionInfo.FileVersion()
        Catch
            Return "1.19.0.1"
        End Try
    End Function

    ''' <summary>
    ''' Needs a current HttpContext to find the web root. Each key missing from section Genel
    ''' becomes "". It returns True once every read is done, since ReadINI turns read failures into
    ''' "" rather than exceptions.
    ''' </summary>
    Public Shared Function readsetting() As Boolean
        
        Dim port As String = ReadINI("Genel", "sqlport", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        Dim server As String = ReadINI("Genel", "Server", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        ' SQL Server takes the port after a comma, as in "server,1433". The shared name gets its
        ' whole value at once, so that another request never reads it half built.
        If (port <> "") Then
            server = server + "," + port
        End If
        sqlserveradial = server
        sqlserverkulal = ReadINI("Genel", "ServerUser", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        sqlserversifreal = ReadINI("Genel", "ServerPass", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        sqlrstveritabanial = ReadINI("Genel", "RstDatabase", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        sqllogoveritabanial = ReadINI("Genel", "LogoDatabase", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")


        firma = ReadINI("Genel", "Firma", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        donem = ReadINI("Genel", "Donem", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")


        userfirma = ReadINI("Genel", "UserFirmaNo", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        usergrup1 = ReadINI("Genel", "UserGroup1", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        usergrup2 = ReadINI("Genel", "UserGroup2", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        usergrup3 = ReadINI("Genel", "UserGroup3", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        usergrup4 = ReadINI("Genel", "UserGroup4", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        usergrup5 = ReadINI("Genel", "UserGroup5", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

        object_user = ReadINI("Genel", "objuser", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        object_password = ReadINI("Genel", "objpasword", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        object_cek = ReadINI("Genel", "objcek", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        onayparam = ReadINI("Genel", "onayparam", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

        transferonay = ReadINI("Genel", "onay", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        If transferonay = "" Then
            transferonay = "0"
        End If


        ' This call must follow the reads of firma and donem, because it parses them into numbers
        ' and prefixes.
        firmadonemayarla()
        Return True
    End Function


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a SQL string literal: O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        sqltirnak = Replace(data, "'", "''")
    End Function

    ''' <summary>
    ''' Turns every dot into a comma, so "12.5" becomes "12,5"; existing commas stay.
    ''' </summary>
    Public Shared Function rakamnv(ByVal rakam As String) As String
        Try
            rakamnv = rakam
            rakamnv = Replace(rakamnv, ".", ",")
        Catch
            rakamnv = "0"
        End Try
    End Function

    ''' <summary>
    ''' Dots are removed first, as thousands marks, and then commas become decimal points:
    ''' "1.234,56" becomes "1234.56". In the reverse order, "1.234,56" would come out as "123456".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Try
            rakamvn = rakam
            If (InStr(rakamvn, ".") > 0) Then
                rakamvn = Replace(rakamvn, ".", "")
            End If
            If (InStr(rakamvn, ",") > 0) Then
                rakamvn = Replace(rakamvn, ",", ".")
            End If

        Catch
            rakamvn = "0"
        End Try
    End Function

    ''' <summary>
    ''' Each step exits on failure. A non-numeric firma leaves donemsec and every prefix at its old
    ''' value, and a non-numeric donem leaves the prefixes unchanged too. The "000" and "00" formats
    ''' pad with zeros but never cut longer numbers.
    ''' </summary>
    Public Shared Sub firmadonemayarla()
        Try
            firmasec = CInt(firma)

        Catch
            Exit Sub
        End Try
        Try
            donemsec = CInt(donem)

        Catch
            Exit Sub
        End Try


        Try
            sorgufirmalı = "LG_" + firmasec.ToString("000")


        Catch
            Exit Sub
        End Try


        Try
            sorgufirmalıdonemlı = "LG_" + firmasec.ToString("000") + "_" + donemsec.ToString("00")
            sorgufirmalıdonemlıwiev = "LV_" + firmasec.ToString("000") + "_" + donemsec.ToString("00")

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' On the first call lg is Nothing, so reading Connected throws; the error is caught and a
    ''' fresh session is built. The old session is logged out and disconnected with errors ignored
    ''' before it is replaced. firma and donem go through CInt again, so non-numeric values end in
    ''' the "Error Try" log line and False.
    ''' </summary>
    Public Shared Function ObjectBaglan() As Boolean
        ' One request at a time, so that none logs out or replaces the session another has just made.
        SyncLock GetType(MyModule1)
        Try
            If lg.Connected Then
                Return True
            End If
        Catch
        End Try

        Try
            lg.CompanyLogout()
            lg.UserLogout()
            lg.Disconnect()
        Catch
        End Try
        Try
            lg = New UnityObjects.UnityApplication()
        Catch
            Log_ObjectErrorYaz("Error New: " + Err.Description)
            ObjectBaglan = False
            Exit Function
        End Try
        Try
            If lg.Login(object_user, object_password, CInt(firma), CInt(donem)) Then
                Return True
            Else
                Log_ObjectErrorYaz("Error Login: " + lg.GetLastErrorString())
                Return False
            End If
        Catch
            Log_ObjectErrorYaz("Error Try: " + Err.Description)
            Return False
        End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns -1 when object use is off (objcek not exactly "True", case included), 1 when a
    ''' session is connected, and 0 when connecting failed.
    ''' </summary>
    Public Shared Function Objectkullan() As Integer
        If (object_cek <> "True") Then Return -1
        If ObjectBaglan() Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Once the file reaches 500000 bytes it is emptied before the new line is added. A missing
    ''' file makes Length throw, which is caught, and AppendAllText then creates it. The timestamp
    ''' uses the current culture's date format, and every error is ignored.
    ''' </summary>
    Public Shared Sub Log_ObjectErrorYaz(ByVal errortex As String)
        Try
            Dim fFile As New System.IO.FileInfo(HttpContext.Current.Server.MapPath("~") + "\Log_FisObject.txt")
            If fFile.Length >= 500000 Then
                System.IO.File.WriteAllText(HttpContext.Current.Server.MapPath("~") + "\Log_FisObject.txt", "")
            End If
        Catch

        End Try
        Try
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log_FisObject.txt", CStr(Now()) & ": " & errortex & vbNewLine)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Works the same way as Log_ObjectErrorYaz, but writes to Log_FisSql.txt.
    ''' </summary>
    Public Shared Sub Log_FisErrorYaz(ByVal errortex As String)
        Try
            Dim fFile As New System.IO.FileInfo(HttpContext.Current.Server.MapPath("~") + "\Log_FisSql.txt")
            If fFile.Length >= 500000 Then
                System.IO.File.WriteAllText(HttpContext.Current.Server.MapPath("~") + "\Log_FisSql.txt", "")
            End If
        Catch

        End Try
        Try
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log_FisSql.txt", CStr(Now()) & ": " & errortex & vbNewLine)
        Catch

        End Try

    End Sub

End Class
