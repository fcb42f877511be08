<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.sayimfis" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Sayım Onayı</title>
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
        <table border="1" id="sayimlar"></table>
        <button type="button" onclick="onayla()">Onayla</button>
        <asp:Label ID="mesajlabel" runat="server" />
        <asp:Label ID="onaymesajlabel" runat="server" />
    </form>
    <script>
        var sesref = "<%= GuidRef %>";
        function $(id) { return document.getElementById(id); }
        function esc(v) { var d = document.createElement("div"); d.textContent = v; return d.innerHTML; }
        var query = new URLSearchParams(location.search);
        $("urlparameter").value = location.search;
        $("kul").innerHTML = query.get("user") || "";
        PageMethods.ObjectConnection("ConnectionFlag", function (r) {
            if (r == "ConnectionFlagok") PageMethods.ObjectConnection("Connect", function (c) { $("objectbilgitex").innerHTML = c == "Connectionok" ? "Object bağlı" : "Object bağlanamadı"; });
            else if (r == "Connectionok") $("objectbilgitex").innerHTML = "Object bağlı";
        });
        function yukle() {
            PageMethods.onaybekleyenyukleme(sesref, function (r) { $("onaybekleyen").innerHTML = "Onay bekleyen: " + r; });
            PageMethods.girisyukleme((query.get("user") || "").split("-")[0], function (r) {
                if (r.indexOf("<err>") == 0) { $("mesajlabel").innerHTML = r; return; }
                var html = "<tr><th></th><th>Fiş No</th><th>Tarih</th><th>Ambar</th><th>Sayan</th><th>Açıklama</th><th>Satırlar</th></tr>";
                (r == "" ? [] : JSON.parse("[" + r.substring(5) + "]")).forEach(function (s) {
                    html += "<tr><td><input type='checkbox' value='" + s.ID + "'></td><td>" + s.FISNO + "</td><td>" + s.TARIH + " " + s.SAAT + "</td><td>" + s.ISYERI + " / " + s.AMBAR +
                        "</td><td>" + esc(s.KUL) + "</td><td>" + esc(s.ACK) + "</td><td>" + s.DETAY + "</td></tr>";
                });
                $("sayimlar").innerHTML = html;
            });
        }
        function onayla() {
            var ids = [];
            $("sayimlar").querySelectorAll("input:checked").forEach(function (c) { ids.push(c.value); });
            PageMethods.onaylama(sesref, ids.join(","), function (r) {
                $("mesajlabel").innerHTML = r == "ok" ? "Onaylandı." : r.replace("<err>", "Hata: ").replace("<serierr>", "");
                yukle();
            });
        }
        yukle();
    </script>
</body>
</html>
