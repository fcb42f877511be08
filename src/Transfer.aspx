<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.Transfer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Transferler</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <asp:Label ID="datatex" runat="server" /> <asp:Label ID="kul" runat="server" /> <span id="onaybekleyen"></span>
        <asp:HiddenField ID="urlparameter" runat="server" />
        <asp:HiddenField ID="sesrefhidden" runat="server" />
        <asp:HiddenField ID="Hiddenyer" runat="server" />
        <asp:HiddenField ID="HiddenField2" runat="server" />
        <div>
            Malzeme: <asp:DropDownList ID="mlzlist" runat="server" />
            Cari: <asp:DropDownList ID="carilist" runat="server" />
            Satış Elemanı: <asp:DropDownList ID="kullist" runat="server" />
            Kaynak: <asp:DropDownList ID="girisyerilist" runat="server" /><br />
            Tarih: <input id="tarih1" type="date" /> - <input id="tarih2" type="date" />
            Çıkış: <select id="isyeri1" onchange="ambarlar(1)"></select> <select id="ambar1"></select>
            Giriş: <select id="isyeri2" onchange="ambarlar(2)"></select> <select id="ambar2"></select>
            <button type="button" onclick="ara()">Ara</button>
        </div>
        <table border="1" id="transferler"></table>
        <button type="button" onclick="sil()">Seçilenleri Sil</button>
        <asp:Label ID="mesajlabel" runat="server" />
        <asp:Label ID="onaymesajlabel" runat="server" />
    </form>
    <script>
        function $(id) { return document.getElementById(id); }
        function esc(v) { var d = document.createElement("div"); d.textContent = v; return d.innerHTML; }
        var query = new URLSearchParams(location.search), kulyet = query.get("kulyet") || "";
        $("urlparameter").value = location.search;
        $("kul").innerHTML = query.get("user") || "";
        function tarih(id) { var t = $(id).value.split("-"); return t.length < 3 ? "" : t[2] + "." + t[1] + "." + t[0]; }
        function secilmis(id) { var s = $(id); return s.selectedIndex < 0 ? "" : s.options[s.selectedIndex].value; }
        PageMethods.isyeri1yukleme(function (r) { $("isyeri1").innerHTML = r; $("isyeri2").innerHTML = r; ambarlar(1); ambarlar(2); });
        PageMethods.Satelyukleme(function (r) { $("kullist").innerHTML = r; });
        PageMethods.onaybekleyenyukleme("", function (r) { $("onaybekleyen").innerHTML = "Onay bekleyen: " + r; });
        function ambarlar(side) { PageMethods.ambaryukle(secilmis("isyeri" + side), function (r) { $("ambar" + side).innerHTML = r; }); }
        function ara() {
            PageMethods.girisyukleme(secilmis("mlzlist"), secilmis("kullist"), tarih("tarih1"), tarih("tarih2"), secilmis("isyeri1"), secilmis("isyeri2"),
                secilmis("ambar1"), secilmis("ambar2"), secilmis("girisyerilist"), secilmis("carilist"), function (r) {
                    if (r.indexOf("<err>") == 0) { $("mesajlabel").innerHTML = r; return; }
                    var html = "<tr><th></th><th>Kaynak</th><th>Fiş No</th><th>Tarih</th><th>Saat</th><th>Çıkış</th><th>Giriş</th><th>Cari</th><th>Kullanıcı</th><th>Teslim Eden / Alan</th><th>Açıklama</th><th>Satırlar</th></tr>";
                    (r == "" ? [] : JSON.parse("[" + r.substring(5) + "]")).forEach(function (t) {
                        html += "<tr><td>" + (t.ISL == "RST" ? "<input type='checkbox' value='" + t.ID + "'>" : "") + "</td><td>" + t.ISL + "</td><td>" + t.FISNO + "</td><td>" + t.TARIH +
                            "</td><td>" + t.SAAT + "</td><td>" + t.CISYERI + " / " + t.CAMBAR + "</td><td>" + t.GISYERI + " / " + t.GAMBAR + "</td><td>" + t.CRKOD + " " + esc(t.CARI) +
                            "</td><td>" + esc(t.KUL) + "</td><td>" + esc(t.TED) + " / " + esc(t.TAL) + "</td><td>" + esc(t.ACK) + "</td><td>" + t.DETAY + "</td></tr>";
                    });
                    $("transferler").innerHTML = html;
                });
        }
        function sil() {
            var ids = [];
            $("transferler").querySelectorAll("input:checked").forEach(function (c) { ids.push(c.value); });
            PageMethods.kayitsilme(ids.join(","), kulyet, function (r) { $("mesajlabel").innerHTML = r == "ok" ? "Silindi." : r.replace("<err>", "Hata: "); ara(); });
        }
    </script>
</body>
</html>
