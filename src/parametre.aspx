<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.parametre" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Kullanıcılar ve Yetkiler</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <div id="giris">
            Yönetici şifresi: <input id="userpass" type="password" />
            <button type="button" onclick="giris()">Giriş</button>
            <span id="girismesaj"></span>
        </div>
        <div id="ayarlar" style="display: none">
            Onay şekli:
            <asp:RadioButtonList ID="onayparamlist" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="1">Onay Yok</asp:ListItem>
                <asp:ListItem Value="2">Çıkış Onayı</asp:ListItem>
                <asp:ListItem Value="3">Giriş Onayı</asp:ListItem>
                <asp:ListItem Value="4">Çıkış ve Giriş Onayı</asp:ListItem>
            </asp:RadioButtonList>
            <table border="1" id="kullanicilar"></table>
            <button type="button" onclick="kaydet()">Kaydet</button>
            <button type="button" onclick="kulsil()">Tüm Yetkileri Sil</button>
            <span id="kayitmesaj"></span>
        </div>
    </form>
    <script>
        var users = [];
        function $(id) { return document.getElementById(id); }
        function y1click(el) { el.value = el.checked ? "1" : "0"; }
        function ayetkiclick(el) { el.value = el.checked ? el.name : "no"; }
        var tgyetkiclick = ayetkiclick, toyetkiclick = ayetkiclick;
        function giris() {
            PageMethods.mastergiris($("userpass").value, function (r) {
                if (r != "ok") { $("girismesaj").innerHTML = "Şifre hatalı."; return; }
                $("giris").style.display = "none"; $("ayarlar").style.display = "";
                yukle();
            });
        }
        function yukle() {
            PageMethods.kullaniciyukleme(function (r) {
                users = r == "" ? [] : JSON.parse("[" + r + "]");
                var html = "<tr><th>Kullanıcı</th><th>Şifre</th><th>Yetkiler</th><th>Çıkış / Giriş Ambarı</th><th>Ambarlar</th><th>Çıkış Görür</th><th>Giriş Görür</th><th>Çıkış Onaylar</th><th>Giriş Onaylar</th></tr>";
                users.forEach(function (u, i) {
                    html += "<tr><td>" + u.KUL + "</td><td><input id='pass" + i + "' value='" + u.PASS + "'></td><td>" + u.YETKI + "</td>" +
                        "<td><select id='cisamb" + i + "'>" + u.CISAMB + "</select><br><select id='gisamb" + i + "'>" + u.GISAMB + "</select></td>" +
                        "<td id='ayetki" + i + "'>" + u.AYETKI + "</td><td id='tlcikgy" + i + "'>" + u.TLCIKGY + "</td><td id='tlgirgy" + i + "'>" + u.TLGIRGY +
                        "</td><td id='tlcikoy" + i + "'>" + u.TLCIKOY + "</td><td id='tlgiroy" + i + "'>" + u.TLGIROY + "</td></tr>";
                });
                $("kullanicilar").innerHTML = html;
            });
        }
        function secilen(id) {
            var s = "";
            $(id).querySelectorAll("input").forEach(function (c) { if (c.value != "no") s += c.value; });
            return s;
        }
        function onayparam() {
            var c = document.querySelector("#onayparamlist input:checked");
            return c ? c.value : "1";
        }
        function kaydet() {
            var rows = users.map(function (u, i) {
                var yetki = "";
                for (var y = 1; y <= 6; y++) yetki += $("y" + y + "a" + i).value;
                return [u.LOGICALREF, u.KUL, $("pass" + i).value, yetki, $("cisamb" + i).value, $("gisamb" + i).value, secilen("ayetki" + i),
                    secilen("tlcikgy" + i), secilen("tlgirgy" + i), secilen("tlcikoy" + i), secilen("tlgiroy" + i), onayparam()].join("<1>");
            });
            PageMethods.kaydet(rows, function (r) { $("kayitmesaj").innerHTML = r == "ok" ? "Kaydedildi." : r.replace("<err>", "Hata: "); });
        }
        function kulsil() {
            PageMethods.kulsil(function () { $("kayitmesaj").innerHTML = "Silindi."; yukle(); });
        }
    </script>
</body>
</html>
