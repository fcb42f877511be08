<%@ Page Language="C#" AutoEventWireup="false" Inherits="LogoDepoTransfer.sayim" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>Sayım</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <asp:Label ID="datatex" runat="server" /> <asp:Label ID="kul" runat="server" /> <span id="onaybekleyen"></span>
        <asp:Label ID="objectbilgitex" runat="server" />
        <asp:HiddenField ID="urlparameter" runat="server" />
        <asp:HiddenField ID="sesrefhidden" runat="server" />
        <asp:HiddenField ID="kulyet" runat="server" />
        <asp:HiddenField ID="Hiddenyer" runat="server" />
        <asp:HiddenField ID="HiddenField2" runat="server" />
        <asp:HiddenField ID="HiddenField3" runat="server" />
        <div id="giris">
            Sayan: <select id="userlist"></select>
            Şifre: <asp:TextBox ID="userpass" runat="server" TextMode="Password" />
            <button type="button" onclick="girisyap()">Giriş</button>
        </div>
        <div id="sayim" style="display: none">
            Ambar: <select id="isyeri1" onchange="ambarlar()"></select> <select id="ambar1"></select><br />
            Ara / Barkod: <asp:TextBox ID="aramatex" runat="server" /> <button type="button" onclick="ara()">Bul</button>
            <div id="bulunanlar"></div>
            <table border="1" id="satirlar"></table>
            <button type="button" onclick="tumunusil()">Tümünü Sil</button>
            <div id="serilot"></div>
            Tarih: <input id="tarih" type="date" />
            Açıklama: <asp:TextBox ID="ack" runat="server" />
            <button type="button" onclick="kaydet()">Sayımı Kaydet</button>
        </div>
        <asp:Label ID="mesajlabel" runat="server" />
        <asp:Label ID="onaymesajlabel" runat="server" />
    </form>
    <script>
        var sesref = "<%= GuidRef %>", user = "", rights = "", items = [];
        function $(id) { return document.getElementById(id); }
        function esc(v) { var d = document.createElement("div"); d.textContent = v; return d.innerHTML; }
        function mesaj(r) { $("mesajlabel").innerHTML = r.replace("<err>", "Hata: ").replace("<serierr>", ""); }
        function liste(r) { return r == "" ? [] : JSON.parse("[" + r.substring(5) + "]"); }
        function secilmis(id) { var s = $(id); return s.selectedIndex < 0 ? "" : s.options[s.selectedIndex].value; }
        $("tarih").valueAsDate = new Date();
        PageMethods.Satelyukleme("0", "", function (r) { $("userlist").innerHTML = r.split("-#-")[0]; });
        PageMethods.onaybekleyenyukleme(sesref, function (r) { $("onaybekleyen").innerHTML = "Onay bekleyen: " + r; });
        PageMethods.ObjectConnection("ConnectionFlag", function (r) {
            if (r == "ConnectionFlagok") PageMethods.ObjectConnection("Connect", function (c) { $("objectbilgitex").innerHTML = c == "Connectionok" ? "Object bağlı" : "Object bağlanamadı"; });
            else if (r == "Connectionok") $("objectbilgitex").innerHTML = "Object bağlı";
        });
        function girisyap() {
            var ref = secilmis("userlist").split("-")[0];
            PageMethods.Satelyukleme(ref, $("userpass").value, function (r) {
                var f = r.split("-#-");
                if (f[5] != "ok") { mesaj("Şifre hatalı."); return; }
                if (f[3].charAt(5) != "1") { mesaj("Kullanıcı Sayım Yetkisi Bulunamadı."); return; }
                user = f[1] + "-" + f[2]; rights = f[3];
                $("kulyet").value = rights; $("kul").innerHTML = f[2];
                $("giris").style.display = "none"; $("sayim").style.display = "";
                PageMethods.isyeri1yukleme(f[1], f[6], function (s) { $("isyeri1").innerHTML = s.split("-#-")[0]; ambarlar(f[7]); });
                yukle();
            });
        }
        function ambarlar(secili) {
            PageMethods.ambaryukle(user.split("-")[0], secilmis("isyeri1"), secili || "", function (r) { $("ambar1").innerHTML = r.split("-#-")[0]; });
        }
        function ara() {
            PageMethods.Stokyukleme($("aramatex").value, secilmis("ambar1"), function (r) {
                $("bulunanlar").innerHTML = "";
                if (r.indexOf("<barkod>") == 0) { ekle(r.substring(8).split("<>").slice(0, 3).join("<>")); return; }
                if (r.indexOf("<cok>") != 0) { mesaj(r == "" ? "Bulunamadı." : r); return; }
                var html = "<table border='1'>";
                liste(r).forEach(function (s) {
                    html += "<tr><td><input type='checkbox' value='" + s.LOGICALREF + "<>" + s.BIRIMREF + "'></td><td>" + esc(s.CODE) + "</td><td>" + esc(s.NAME) + "</td><td>" + s.BIRIM +
                        "</td><td>" + s.AMBARMIKTAR + "</td><td>" + s.ATOPLAM + "</td><td><input size='5' value='1'></td></tr>";
                });
                $("bulunanlar").innerHTML = html + "</table><button type='button' onclick='secilenleriekle()'>Ekle</button>";
            });
        }
        function secilenleriekle() {
            var secilen = [];
            $("bulunanlar").querySelectorAll(":scope > table > tbody > tr").forEach(function (tr) {
                var c = tr.querySelectorAll("input");
                if (c[0].checked) secilen.push(c[0].value + "<>" + c[1].value);
            });
            ekle(secilen.join(","));
        }
        function ekle(secilen) {
            PageMethods.secilenurunyukleme(sesref, user, secilen, secilmis("ambar1"), function (r) { if (r.indexOf("<err>") == 0) mesaj(r); $("bulunanlar").innerHTML = ""; yukle(); });
        }
        function yukle() {
            PageMethods.girisyukleme(sesref, function (r) {
                if (r.indexOf("<err>") == 0) { mesaj(r); return; }
                items = liste(r);
                var html = "<tr><th>Kodu</th><th>Adı</th><th>Birim</th><th>Sayılan</th><th>Ambar Miktarı</th><th></th></tr>";
                items.forEach(function (s, i) {
                    html += "<tr><td>" + esc(s.CODE) + "</td><td>" + esc(s.NAME) + "</td><td><select onchange='birim(" + i + ", this)'>" + s.BIRIM + "</select></td>" +
                        "<td><input size='5' value='" + s.MIKTAR + "' onchange='miktar(" + i + ", this.value)'></td><td>" + s.DMIKTAR + "</td><td>" +
                        (s.TRACKTYPE == "1" || s.TRACKTYPE == "2" ? "<button type='button' onclick='serilotac(" + i + ")'>" + (s.TRACKTYPE == "1" ? "Lot" : "Seri") +
                            (s.SRLOK == "1" ? " ✓" : "") + "</button>" : "") + "<button type='button' onclick='sil(" + i + ")'>Sil</button></td></tr>";
                });
                $("satirlar").innerHTML = html;
            });
        }
        function miktar(i, m) { PageMethods.miktarguncelle(items[i].ID, m, yukle); }
        function birim(i, s) { PageMethods.birimguncelle(items[i].ID, s.options[s.selectedIndex].text, s.value, yukle); }
        function sil(i) { PageMethods.secilenurunsil(items[i].ID, yukle); }
        function tumunusil() { PageMethods.tumurunsil(sesref, yukle); }
        function serilotac(i) {
            var s = items[i];
            PageMethods.serilotyukleme(s.ID, s.TRACKTYPE, s.LOGICALREF, s.BIRIMREF, secilmis("ambar1"), function (r) {
                if (r.indexOf("<cok>") != 0) { mesaj(r); return; }
                var html = "<table border='1' id='serilottablo'><tr><th>Seri/Lot</th><th>Son Kul.</th><th>Kalan</th><th>Sayılan</th></tr>";
                liste(r).forEach(function (l) {
                    html += "<tr data-satir='" + [l.SLTRANSREF, s.ID, "", l.EXPDATE, l.SERILOTNOCODE, l.TIP, l.ITEMREF].join("<>") + "'><td>" + l.SERILOTNOCODE +
                        "</td><td>" + l.EXPDATE + "</td><td>" + l.KMIKTAR + "</td><td><input size='5' value='" + l.TMIKTAR + "'></td></tr>";
                });
                $("serilot").innerHTML = html + "</table><button type='button' onclick='serilotkaydet(" + s.ID + ")'>Kaydet</button>";
            });
        }
        function serilotkaydet(id) {
            var satirlar = [];
            $("serilottablo").querySelectorAll("tr[data-satir]").forEach(function (tr) {
                var f = tr.getAttribute("data-satir").split("<>");
                f[2] = tr.querySelector("input").value.replace(",", ".");
                satirlar.push(f.join("<>"));
            });
            PageMethods.serilotkaydet(id, satirlar.join(","), function (r) { if (r != "ok") mesaj(r); $("serilot").innerHTML = ""; yukle(); });
        }
        function kaydet() {
            var t = $("tarih").value.split("-");
            PageMethods.KayitYap(sesref, secilmis("isyeri1"), secilmis("ambar1"), t[2] + "." + t[1] + "." + t[0], $("ack").value, user, rights, function (r) {
                mesaj(r == "ok" ? "Sayım kaydedildi." : r == "" ? "Kaydedilecek satır yok." : r);
                yukle();
            });
        }
    </script>
</body>
</html>
