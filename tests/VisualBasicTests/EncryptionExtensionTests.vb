Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports EncryptionExtension
Imports Xunit

Public Class EncryptionExtensionTests
    ''' <summary>
    ''' The body holds one Echo element with a single text child, so FirstValue finds "Hello, world"
    ''' in the plain message.
    ''' </summary>
    Const Envelope As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
        "<Echo xmlns=""http://tempuri.org/""><text>Hello, world</text></Echo></soap:Body></soap:Envelope>"

    ''' <summary>
    ''' Walks Envelope, then Body, then the body's first element, then that element's first child,
    ''' and returns that child's text.
    ''' </summary>
    Private Shared Function FirstValue(ByVal stream As Stream) As String
        Dim document As New XmlDocument
        document.Load(stream)
        Return document.DocumentElement.FirstChild.FirstChild.FirstChild.InnerText
    End Function

    <Fact>
    Public Sub EncryptSoapWritesDesBytesThatDecryptSoapReverses()
        Dim extension As New EncryptionExtension.EncryptionExtension
        Dim encrypted As MemoryStream = extension.EncryptSoap(New MemoryStream(Encoding.UTF8.GetBytes(Envelope)))

        Dim numbers As String = FirstValue(encrypted)
        ' After encryption the text is the cipher bytes, written as space-separated decimals of
        ' one to three digits each.
        Assert.Matches("^\d{1,3}( \d{1,3})*$", numbers)
        ' "Hello, world" is 12 bytes; DES pads it to two 8-byte blocks.
        Assert.Equal(16, numbers.Split(" "c).Length)
        ' The key and IV are the settings in this project's App.config.
        Dim bytes() As Byte = Array.ConvertAll(numbers.Split(" "c), Function(n) Byte.Parse(n))
        ' Decrypting by hand with DES, this key and this IV must give back the 12 original bytes
        ' once TransformFinalBlock strips the padding.
        Dim decryptor As ICryptoTransform = New DESCryptoServiceProvider().CreateDecryptor(
            New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, New Byte() {8, 7, 6, 5, 4, 3, 2, 1})
        Assert.Equal("Hello, world", Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 0, bytes.Length)))

        Assert.Equal("Hello, world", FirstValue(extension.DecryptSoap(encrypted)))
    End Sub

    <Fact>
    Public Sub AMessageWithNoValuePassesUnchanged()
        ' The body element has no child, so there is no value for the extension to encrypt.
        Const NoValue As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<PingResponse xmlns=""http://tempuri.org/"" /></soap:Body></soap:Envelope>"
        Dim extension As New EncryptionExtension.EncryptionExtension
        Dim document As New XmlDocument
        document.Load(extension.DecryptSoap(extension.EncryptSoap(New MemoryStream(Encoding.UTF8.GetBytes(NoValue)))))

        ' The round trip must reproduce the envelope exactly, namespaces and the self-closing
        ' element included.
        Assert.Equal(NoValue, document.DocumentElement.OuterXml)
    End Sub
End Class
