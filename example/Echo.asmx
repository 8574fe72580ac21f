<%@ WebService Language="C#" Class="Echo" %>
using System.Web.Services;
using EncryptionExtension;

public class Echo : WebService {
    [WebMethod]
    [EncryptionExtensionAttribute(Decrypt = DecryptMode.Request, Encrypt = EncryptMode.Response)]
    public string EchoText(string text) {
        return text;
    }
}
