<%@ Page Language="C#" %>
<%@ Import Namespace="System.Web.Services" %>
<%@ Import Namespace="System.Web.Services.Protocols" %>
<%@ Import Namespace="EncryptionExtension" %>
<script runat="server">
[WebServiceBinding(Namespace = "http://tempuri.org/")]
public class EchoProxy : SoapHttpClientProtocol {
    [SoapDocumentMethod("http://tempuri.org/EchoText")]
    [EncryptionExtensionAttribute(Encrypt = EncryptMode.Request, Decrypt = DecryptMode.Response)]
    public string EchoText(string text) {
        return (string)Invoke("EchoText", new object[] { text })[0];
    }
}

void Page_Load(object sender, EventArgs e) {
    EchoProxy proxy = new EchoProxy();
    proxy.Url = new Uri(Request.Url, "Echo.asmx").ToString();
    Answer.Text = Server.HtmlEncode(proxy.EchoText(Request.QueryString["text"]));
}
</script>
<html><body>Echo: <asp:Label id="Answer" runat="server" /></body></html>
