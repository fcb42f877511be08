Imports System.Web.Services
Imports System.Web

''' <summary>
''' Settings page that shows the values of the "Genel" section of ayar.ini in its controls, and
''' exposes two page methods to script: one unlocks saving for the session and one writes the edited
''' values back.
''' </summary>
Public Class ayar
    Inherits System.Web.UI.Page
    Public GuidRef As String = ""
    ''' <summary>
    ''' Shared, so there is one value for the whole application rather than one per page instance;
    ''' each page load overwrites it with GetVersion's result.
    ''' </summary>
    Public Shared vers As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        vers = GetVersion()
        ' Every setting comes from the same path, built by appending \ayar.ini to the mapped
        ' application root, and each value goes straight into its matching control.
        sqlserver.Text = ReadINI("Genel", "Server", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'sqlserver
        sqlport.Text = ReadINI("Genel", "sqlport", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'sqlport
        sauser.Text = ReadINI("Genel", "ServerUser", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'sauser
        pasword.Text = ReadINI("Genel", "ServerPass", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'pasword
        rstdatabase.Text = ReadINI("Genel", "RstDatabase", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'dbname
        logodatabase.Text = ReadINI("Genel", "LogoDatabase", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'dbname

        firmano.Text = ReadINI("Genel", "Firma", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'firmano
        donemno.Text = ReadINI("Genel", "Donem", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'donemno

        objuser.Text = ReadINI("Genel", "objuser", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'objuser
        objpasword.Text = ReadINI("Genel", "objpasword", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'objpasword
        masterpastex.Text = ReadINI("Genel", "masterpassword", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'masterpassword

        kulfirma.Text = ReadINI("Genel", "UserFirmaNo", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'UserFirmaNo
        kulgrup1.Text = ReadINI("Genel", "UserGroup1", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        kulgrup2.Text = ReadINI("Genel", "UserGroup2", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        kulgrup3.Text = ReadINI("Genel", "UserGroup3", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        kulgrup4.Text = ReadINI("Genel", "UserGroup4", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        kulgrup5.Text = ReadINI("Genel", "UserGroup5", HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
        Try
            ' The stored text is converted with CType, so "True" or "False" sets the box; text
            ' that does not convert, such as "abc", throws, and the empty Catch leaves Checked
            ' unchanged.
            objcek.Checked = CType(ReadINI("Genel", "objcek", HttpContext.Current.Server.MapPath("~") + "\ayar.ini"), Boolean) 'objcek
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' EnableSession:=True makes HttpContext.Current.Session available inside this shared page
    ''' method; without it Session would be Nothing and the assignment below would fail.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function mastergiris(ByVal password As String) As String
        Dim masterpassword As String = ReadINI("Genel", "masterpassword", HttpContext.Current.Server.MapPath("~") + "\ayar.ini") 'masterpassword
        ' Plain string equality against the stored masterpassword value; "ok" and "err" are the
        ' literal replies the calling script receives.
        If password = masterpassword Then
            ' Only the presence of this key matters, because kaydet tests it against Nothing;
            ' mastergiris must succeed earlier in the same session before any save is accepted.
            HttpContext.Current.Session("master") = True
            Return "ok"
        Else
            Return "err"
        End If
    End Function

    <WebMethod(EnableSession:=True)>
    Public Shared Function kaydet(ByVal sqlserver As String, ByVal sqlport As String, ByVal sauser As String, ByVal pasword As String, ByVal rstdatabase As String, ByVal logodatabase As String, ByVal firmano As String, ByVal donemno As String, ByVal objuser As String, ByVal objpasword As String, ByVal objcek As String, ByVal masterpastextex As String, ByVal kulfirmatex As String, ByVal kulgruptex1 As String, ByVal kulgruptex2 As String, ByVal kulgruptex3 As String, ByVal kulgruptex4 As String, ByVal kulgruptex5 As String) As String
        If HttpContext.Current.Session("master") Is Nothing Then Return "<err>Ana Şifre Girilmedi."

        ' Keys are written one at a time in this order; if a write throws, the keys before it stay
        ' written and the rest are skipped, so the file can end up partly updated.
        Try
            WriteINI("Genel", "Server", sqlserver, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "sqlport", sqlport, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "ServerUser", sauser, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "ServerPass", pasword, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "RstDatabase", rstdatabase, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

            WriteINI("Genel", "LogoDatabase", logodatabase, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "Firma", firmano, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "Donem", donemno, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

            WriteINI("Genel", "objuser", objuser, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "objpasword", objpasword, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            ' objcek arrives as a string and is stored as sent; Page_Load later converts it back
            ' with CType to Boolean.
            WriteINI("Genel", "objcek", objcek, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

            ' Saving also replaces the master password, so the value sent here is what mastergiris
            ' compares against on later calls.
            WriteINI("Genel", "masterpassword", masterpastextex, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

            WriteINI("Genel", "UserFirmaNo", kulfirmatex, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "UserGroup1", kulgruptex1, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "UserGroup2", kulgruptex2, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "UserGroup3", kulgruptex3, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "UserGroup4", kulgruptex4, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")
            WriteINI("Genel", "UserGroup5", kulgruptex5, HttpContext.Current.Server.MapPath("~") + "\ayar.ini")

        Catch
            ' The "<err>" prefix lets the caller tell a failure from the "ok" reply, followed by
            ' the caught exception's message.
            Return "<err>" + Err.Description
        End Try
        Return "ok"
    End Function

End Class
