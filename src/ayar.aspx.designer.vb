Partial Public Class ayar

    '''<summary>
    '''Head1 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ScriptManager1 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''sqlserver denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents sqlserver As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''sqlport denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents sqlport As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''sauser denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents sauser As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pasword denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents pasword As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rstdatabase denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents rstdatabase As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''logodatabase denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents logodatabase As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''firmano denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents firmano As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''donemno denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents donemno As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulfirma denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulfirma As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulgrup1 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulgrup1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulgrup2 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulgrup2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulgrup3 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulgrup3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulgrup4 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulgrup4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''kulgrup5 denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents kulgrup5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''objuser denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents objuser As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''objpasword denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents objpasword As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''objcek denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents objcek As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''masterpastex denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents masterpastex As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''userpass denetimi.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından bir arka plan kod dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents userpass As Global.System.Web.UI.WebControls.TextBox
End Class
