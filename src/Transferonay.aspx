<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.Transferonay" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Transfer Onayı</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <asp:Label ID="datatex" runat="server" /> <asp:Label ID="kul" runat="server" /> <span id="onaybekleyen"></span>
        <asp:Label ID="objectbilgitex" runat="server" />
        <asp:HiddenField ID="urlparameter" runat="server" />
        <asp:HiddenField ID="sesrefhidden" runat="server" />
        <asp:HiddenField ID="Hiddenonaytip" runat="server" />
        <asp:HiddenField ID="Hiddenyer" runat="server" />
        <asp:HiddenField ID="miktargncid" runat="server" />
        <div id="onaybutonlari"><%= OnayButtonayarla() %></div>
        <table border="1" id="transferler"></table>
        <div id="serilot"></div>
        <asp:Label ID="mesajlabel" runat="server" />
        <asp:Label ID="onaymesajlabel" runat="server" />
    </form>
    <script>
        var sesref = "<%= GuidRef %>";
        function $(id) { return document.getElementById(id); }
        function esc(v) { var d = document.createElement("div"); d.textContent = v; return d.innerHTML; }
        var query = new URLSearchParams(location.search), kulyet = query.get("kulyet") || "", userid = (query.get("user") || "").split("-")[0];
        $("urlparameter").value = location.search;
        $("kul").innerHTML = query.get("user") || "";
        function mesaj(r) { $("mesajlabel").innerHTML = r.replace("<err>", "Hata: ").replace("<serierr>", ""); }
        function liste(r) { return r == "" ? [] : JSON.parse("[" + r.substring(5) + "]"); }
        PageMethods.ObjectConnection("ConnectionFlag", function (r) {
            if (r == "ConnectionFlagok") PageMethods.ObjectConnection("Connect", function (c) { $("objectbilgitex").innerHTML = c == "Connectionok" ? "Object bağlı" : "Object bağlanamadı"; });
            else if (r == "Connectionok") $("objectbilgitex").innerHTML = "Object bağlı";
        });
        function yukle() {
            PageMethods.onaybekleyenyukleme(sesref, function (r) { $("onaybekleyen").innerHTML = "Onay bekleyen: " + r; });
            PageMethods.girisyukleme(userid, function (r) {
                if (r.indexOf("<err>") == 0) { mesaj(r); return; }
                var html = "<tr><th></th><th>Fiş No</th><th>Tarih</th><th>Çıkış</th><th>Giriş</th><th>Cari</th><th>Teslim Eden / Alan</th><th>Açıklama</th><th>Onay</th><th>Satırlar</th></tr>";
                liste(r).forEach(function (t) {
                    html += "<tr><td><input type='checkbox' value='" + t.ID + "'></td><td>" + t.FISNO + "</td><td>" + t.TARIH + " " + t.SAAT + "</td><td>" + t.CISYERI + " / " + t.CAMBAR +
                        "</td><td>" + t.GISYERI + " / " + t.GAMBAR + "</td><td>" + t.CRKOD + " " + esc(t.CARI) + "</td><td>" + esc(t.TED) + " / " + esc(t.TAL) + "</td><td>" + esc(t.ACK) +
                        "</td><td>" + t.ONAY + "</td><td>" + t.DETAY + "</td></tr>";
                });
                $("transferler").innerHTML = html;
            });
        }
        function menubuttononayla(tip) {
            var ids = [];
            $("transferler").querySelectorAll("input:checked").forEach(function (c) { ids.push(c.value); });
            PageMethods.onaylama(sesref, ids.join(","), kulyet, tip, function (r) { mesaj(r == "ok" ? "Onaylandı." : r); yukle(); });
        }
        $("transferler").addEventListener("click", function (e) {
            var b = e.target.closest("button");
            if (!b) return;
            var v = b.value.split("-");
            if (b.id == "deletebuton") PageMethods.satirsil(v[0], function (r) { if (r != "ok") mesaj(r); yukle(); });
            if (b.id == "miktarsecbuton") PageMethods.miktaryukleme(v[0], v[1], v[2], v[3], v[4], function (r) {
                if (r.indexOf("<cok>") != 0) { mesaj(r); return; }
                var m = prompt("Miktar", r.substring(5));
                if (m != null) PageMethods.miktarkaydet(v[0], m.replace(",", "."), function (k) { if (k != "ok") mesaj(k); yukle(); });
            });
            if (b.id == "lotnosecbuton") PageMethods.serilotyukleme(v[0], v[1], v[2], v[3], v[4], function (r) {
                if (r.indexOf("<cok>") != 0) { mesaj(r); return; }
                var html = "<table border='1' id='serilottablo'><tr><th>Seri/Lot</th><th>Son Kul.</th><th>Kalan</th><th>Miktar</th></tr>";
                liste(r).forEach(function (l) {
                    html += "<tr data-satir='" + [l.SLTRANSREF, l.DTRANSREF, "", l.KMIKTAR, l.ITEMREF, l.SLREF, l.SERILOTNOCODE].join("<>") + "'><td>" + l.SERILOTNOCODE +
                        "</td><td>" + l.EXPDATE + "</td><td>" + l.KMIKTAR + "</td><td><input size='5' value='" + l.TMIKTAR + "'></td></tr>";
                });
                $("serilot").innerHTML = html + "</table><button type='button' onclick='serilotkaydet(" + v[0] + ")'>Kaydet</button>";
            });
        });
        function serilotkaydet(id) {
            var satirlar = [];
            $("serilottablo").querySelectorAll("tr[data-satir]").forEach(function (tr) {
                var f = tr.getAttribute("data-satir").split("<>");
                f[2] = tr.querySelector("input").value.replace(",", ".");
                satirlar.push(f.join("<>"));
            });
            PageMethods.serilotkaydet(id, satirlar.join(","), function (r) { if (r != "ok") mesaj(r); $("serilot").innerHTML = ""; yukle(); });
        }
        yukle();
    </script>
</body>
</html>
