Imports System.Web.Services.Protocols

''' <summary>
''' EncryptionExtension treats Request and Response alike, and only None leaves that direction
''' untouched.
''' </summary>
Public Enum EncryptMode
    None
    Response
    Request
End Enum

Public Enum DecryptMode
    None
    Response
    Request
End Enum

Public Enum Target
    Envelope
    Body
    Method
End Enum

''' <summary>
''' Placed on a web method to attach EncryptionExtension to it. With the defaults, both modes are
''' None and messages pass through unchanged.
''' </summary>
<AttributeUsage(AttributeTargets.Method)> _
Public Class EncryptionExtensionAttribute
    Inherits SoapExtensionAttribute
    ' Beginning of XML Web Services source code. Note
    ' that the returned System.Type is the type of the
    ' SoapExtension that is run on the server.
    Dim _priority As Integer


    Private encryptionMode As EncryptMode = EncryptMode.None
    Private decryptionMode As DecryptMode = DecryptMode.None

    Private _target As Target = Target.Method

    Public Overrides ReadOnly Property ExtensionType() As System.Type
        Get
            Return GetType(EncryptionExtension)
        End Get
    End Property

    ''' <summary>
    ''' Orders this extension among other SOAP extensions on the same method. The value is only
    ''' stored here.
    ''' </summary>
    Public Overrides Property Priority() As Integer
        Get
            Return _priority

        End Get
        Set(ByVal Value As Integer)

            _priority = Value

        End Set

    End Property

    ''' <summary>
    ''' EncryptionExtension.Initialize reads this property together with Decrypt and Target.
    ''' </summary>
    Public Property Encrypt() As EncryptMode
        Get
            Return encryptionMode
        End Get
        Set(ByVal Value As EncryptMode)
            encryptionMode = Value
        End Set
    End Property

    Public Property Decrypt() As DecryptMode
        Get
            Return decryptionMode
        End Get
        Set(ByVal Value As DecryptMode)
            decryptionMode = Value
        End Set
    End Property


    Public Property Target() As Target
        Get
            Return _target
        End Get
        Set(ByVal Value As Target)
            _target = Value
        End Set
    End Property

End Class
