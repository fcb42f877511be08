<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.ayar" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Ayarlar</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <div id="giris">
            Yönetici şifresi: <asp:TextBox ID="userpass" runat="server" TextMode="Password" />
            <button type="button" onclick="giris()">Giriş</button>
            <span id="girismesaj"></span>
        </div>
        <div id="ayarlar" style="display: none">
            <table>
                <tr><td>SQL Server</td><td><asp:TextBox ID="sqlserver" runat="server" /></td></tr>
                <tr><td>SQL Port</td><td><asp:TextBox ID="sqlport" runat="server" /></td></tr>
                <tr><td>Kullanıcı</td><td><asp:TextBox ID="sauser" runat="server" /></td></tr>
                <tr><td>Şifre</td><td><asp:TextBox ID="pasword" runat="server" /></td></tr>
                <tr><td>RST Veritabanı</td><td><asp:TextBox ID="rstdatabase" runat="server" /></td></tr>
                <tr><td>Logo Veritabanı</td><td><asp:TextBox ID="logodatabase" runat="server" /></td></tr>
                <tr><td>Firma No</td><td><asp:TextBox ID="firmano" runat="server" /></td></tr>
                <tr><td>Dönem No</td><td><asp:TextBox ID="donemno" runat="server" /></td></tr>
                <tr><td>Object Kullanıcı</td><td><asp:TextBox ID="objuser" runat="server" /></td></tr>
                <tr><td>Object Şifre</td><td><asp:TextBox ID="objpasword" runat="server" /></td></tr>
                <tr><td>Object Kullan</td><td><asp:CheckBox ID="objcek" runat="server" /></td></tr>
                <tr><td>Yönetici Şifresi</td><td><asp:TextBox ID="masterpastex" runat="server" /></td></tr>
                <tr><td>Kullanıcı Firma No</td><td><asp:TextBox ID="kulfirma" runat="server" /></td></tr>
                <tr><td>Kullanıcı Grup 1</td><td><asp:TextBox ID="kulgrup1" runat="server" /></td></tr>
                <tr><td>Kullanıcı Grup 2</td><td><asp:TextBox ID="kulgrup2" runat="server" /></td></tr>
                <tr><td>Kullanıcı Grup 3</td><td><asp:TextBox ID="kulgrup3" runat="server" /></td></tr>
                <tr><td>Kullanıcı Grup 4</td><td><asp:TextBox ID="kulgrup4" runat="server" /></td></tr>
                <tr><td>Kullanıcı Grup 5</td><td><asp:TextBox ID="kulgrup5" runat="server" /></td></tr>
            </table>
            <button type="button" onclick="kaydet()">Kaydet</button>
            <span id="kayitmesaj"></span>
        </div>
    </form>
    <script>
        function $(id) { return document.getElementById(id); }
        function giris() {
            PageMethods.mastergiris($("userpass").value, function (r) {
                if (r == "ok") { $("giris").style.display = "none"; $("ayarlar").style.display = ""; }
                else { $("girismesaj").innerHTML = "Şifre hatalı."; }
            });
        }
        function kaydet() {
            var v = function (id) { return $(id).value; };
            PageMethods.kaydet(v("sqlserver"), v("sqlport"), v("sauser"), v("pasword"), v("rstdatabase"), v("logodatabase"),
                v("firmano"), v("donemno"), v("objuser"), v("objpasword"), $("objcek").checked ? "True" : "False", v("masterpastex"),
                v("kulfirma"), v("kulgrup1"), v("kulgrup2"), v("kulgrup3"), v("kulgrup4"), v("kulgrup5"), function (r) {
                    $("kayitmesaj").innerHTML = r == "ok" ? "Kaydedildi." : r.replace("<err>", "Hata: ");
                });
        }
    </script>
</body>
</html>
