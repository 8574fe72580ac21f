Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Configuration

Public Class EncryptionExtension
    Inherits SoapExtension

    ''' <summary>
    ''' Holds the stream that the framework passed to ChainStream. Outgoing messages are finally
    ''' copied into it, and incoming messages are read from it.
    ''' </summary>
    Dim oldStream As Stream
    ''' <summary>
    ''' Holds the MemoryStream that the serializer writes to and the deserializer reads from, in
    ''' place of oldStream.
    ''' </summary>
    Dim newStream As Stream

    Dim currentDecryptMode As DecryptMode
    Dim currentEncryptMode As EncryptMode

    Dim currentTarget As Target

    ' Both settings hold 8 bytes as decimal numbers split by spaces, for example "1 2 3 4 5 6 7 8".
    Dim key() As Byte = ConvertStringToByteArray(ConfigurationManager.AppSettings("EncryptionExtension.Key"))
    Dim IV() As Byte = ConvertStringToByteArray(ConfigurationManager.AppSettings("EncryptionExtension.IV"))

#Region "SoapExtension Overrides"
    ''' <summary>
    ''' Returns the method's EncryptionExtensionAttribute so that Initialize receives it and can
    ''' copy its modes into this instance.
    ''' </summary>
    Public Overrides Function GetInitializer(ByVal methodInfo As LogicalMethodInfo, ByVal attribute As SoapExtensionAttribute) As Object
        Return attribute
    End Function

    Public Overrides Function GetInitializer(ByVal t As Type) As Object

        Return GetType(EncryptionExtension)

    End Function

    Public Overrides Sub Initialize(ByVal initializer As Object)

        Dim attribute As EncryptionExtensionAttribute = initializer
        currentDecryptMode = attribute.Decrypt
        currentEncryptMode = attribute.Encrypt
        currentTarget = attribute.Target

    End Sub

    ''' <summary>
    ''' Runs at each stage of a call. Outgoing text is encrypted after serialization and incoming
    ''' text is decrypted before deserialization, so the serializers only ever see plain values.
    ''' </summary>
    Public Overrides Sub ProcessMessage(ByVal message As SoapMessage)
        Select Case message.Stage
            Case SoapMessageStage.BeforeSerialize
                Exit Select
            Case SoapMessageStage.AfterSerialize
                Encrypt()
                Exit Select
            Case SoapMessageStage.BeforeDeserialize
                Decrypt()
                Exit Select
            Case SoapMessageStage.AfterDeserialize
                Exit Select
            Case Else
                Throw New Exception("invalid stage")
        End Select
    End Sub

    ''' <summary>
    ''' Returning a MemoryStream lets the whole message be buffered and rewritten between the
    ''' serializer and the wire stream.
    ''' </summary>
    Public Overrides Function ChainStream(ByVal stream As Stream) As Stream
        oldStream = stream
        newStream = New MemoryStream
        Return newStream
    End Function

    Private Sub Decrypt()
        Dim received As New MemoryStream()
        ' Any mode other than None decrypts. The incoming message is first buffered whole, because
        ' XmlDocument must load all of it.
        If currentDecryptMode = DecryptMode.Request Or currentDecryptMode = DecryptMode.Response Then
            Dim Reader As New StreamReader(oldStream)
            Dim writer As New StreamWriter(received)
            writer.WriteLine(Reader.ReadToEnd)
            writer.Flush()
            received = DecryptSoap(received)
            Copy(received, newStream)
        Else
            Copy(oldStream, newStream)
        End If
        ' Rewinds so that the deserializer reads the rewritten message from its start.
        newStream.Position = 0
    End Sub

    Private Sub Encrypt()

        ' The serializer leaves newStream at its end. Copy reads from the current position, so
        ' without this rewind the None path would copy nothing.
        newStream.Position = 0

        If (currentEncryptMode = EncryptMode.Request Or currentEncryptMode = EncryptMode.Response) Then
            Me.newStream = EncryptSoap(Me.newStream)
        End If

        Copy(newStream, oldStream)
    End Sub

#End Region
    ''' <summary>
    ''' Turns decimal text split by single spaces into bytes, e.g. "12 0 255" gives {12, 0, 255}. A
    ''' value above 255, an empty token from a doubled space, or a null string throws, which makes
    ''' construction fail when a setting is absent.
    ''' </summary>
    Private Function ConvertStringToByteArray(ByVal s As String) As Byte()
        Dim theStrings As String()
        Dim theBytes() As Byte
        theStrings = s.Split(" ")
        ReDim theBytes(theStrings.Length - 1)
        For n As Integer = 0 To theBytes.Length - 1
            theBytes(n) = Byte.Parse(theStrings(n))
        Next
        Return theBytes
    End Function

#Region "Encrypt/Decrypt"

    ''' <summary>
    ''' Reverses Encrypt. The text is parsed back into ciphertext, and FlushFinalBlock removes the
    ''' padding, throwing a CryptographicException when key, IV or text do not match.
    ''' </summary>
    Private Function Decrypt(ByVal stringToDecrypt As String) As Byte()
        Dim DES As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte = ConvertStringToByteArray(stringToDecrypt)
        Dim memory As New MemoryStream
        Dim crStream As New CryptoStream(memory, DES.CreateDecryptor(Me.key, Me.IV), CryptoStreamMode.Write)
        crStream.Write(inputByteArray, 0, inputByteArray.Length)
        crStream.FlushFinalBlock()
        Return memory.ToArray
    End Function

    ''' <summary>
    ''' DES works on 8-byte blocks with padding, so 5 bytes of UTF-8 text become 8 bytes of
    ''' ciphertext and 8 bytes become 16.
    ''' </summary>
    Private Function Encrypt(ByVal stringToEncrypt As String) As Byte()
        Dim DES As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
        Dim memory As New MemoryStream
        Dim crStream As New CryptoStream(memory, DES.CreateEncryptor(Me.key, Me.IV), CryptoStreamMode.Write)
        crStream.Write(inputByteArray, 0, inputByteArray.Length)
        crStream.FlushFinalBlock()
        Return memory.ToArray
    End Function

    Public Function EncryptSoap(ByVal streamToEncrypt As Stream) As MemoryStream

        streamToEncrypt.Position = 0
        Dim reader As New Xml.XmlTextReader(streamToEncrypt)
        reader.DtdProcessing = DtdProcessing.Prohibit
        Dim document As New Xml.XmlDocument
        document.Load(reader)

        Dim nsManager As New Xml.XmlNamespaceManager(document.NameTable)
        Dim node As Xml.XmlNode

        nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
        ' Expects a SOAP 1.1 envelope. The Body's first child is the method or response element,
        ' and its first child is the first parameter or return value, which is the only value
        ' transformed.
        node = document.SelectSingleNode("//soap:Body", nsManager)
        node = node.FirstChild.FirstChild

        ' A method with no parameters or no return value has no first value to encrypt.
        If node IsNot Nothing Then
            Dim theBytes() As Byte = Encrypt(node.InnerText)


            ' Writes the ciphertext as decimal bytes split by spaces, e.g. {10, 200, 3} becomes
            ' "10 200 3", the form that ConvertStringToByteArray reads back.
            Dim sb As New StringBuilder
            For n As Integer = 0 To theBytes.Length - 1
                If n = theBytes.Length - 1 Then
                    sb.Append(theBytes(n))
                Else
                    sb.Append(theBytes(n) & " ")
                End If
            Next

            ' Setting InnerText drops any child elements of the value and leaves only the
            ' ciphertext text.
            node.InnerText = sb.ToString
        End If

        Dim mstream As New MemoryStream
        document.Save(mstream)
        mstream.Position = 0
        Return mstream

    End Function

    Public Function DecryptSoap(ByVal streamToDecrypt As Stream) As MemoryStream
        streamToDecrypt.Position = 0
        Dim reader As New Xml.XmlTextReader(streamToDecrypt)
        reader.DtdProcessing = DtdProcessing.Prohibit
        Dim document As New Xml.XmlDocument
        document.Load(reader)

        Dim nsManager As New Xml.XmlNamespaceManager(document.NameTable)
        Dim node As Xml.XmlNode

        nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
        node = document.SelectSingleNode("//soap:Body", nsManager)
        node = node.FirstChild.FirstChild

        If node IsNot Nothing Then
            Dim theBytes() As Byte = Decrypt(node.InnerText)
            Dim decrypted As String

            ' Decodes as UTF-8 because Encrypt encoded the plain text as UTF-8.
            decrypted = Encoding.UTF8.GetString(theBytes)
            node.InnerText = decrypted
        End If

        Dim mstream As New MemoryStream
        mstream.Position = 0
        document.Save(mstream)
        mstream.Position = 0
        Return mstream

    End Function

    ''' <summary>
    ''' Copies from the current position of from to its end and adds a line break. The reader and
    ''' writer are not disposed, because disposing them would close both streams, which are still in
    ''' use.
    ''' </summary>
    Sub Copy(ByVal from As Stream, ByVal toStream As Stream)
        Dim reader As New StreamReader(from)
        Dim writer As New StreamWriter(toStream)
        writer.WriteLine(reader.ReadToEnd)
        writer.Flush()
    End Sub
#End Region

End Class
