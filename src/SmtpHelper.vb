' Holds SMTP settings in fields and applies them to one SmtpClient only when ReSetUserSetting is
' called; setting the properties alone leaves the client unchanged. The client comes from a
' constructor, either passed in or created with an optional host and port. ReSetDefaultSetting can
' replace it with a new client. SendMail and GetSmtpClient both work on that same client, and
' Dispose releases it, after which neither can use it.
Option Strict On
Imports System.Net.Mail
Public Class SmtpHelper

#Region "Inner Property"
    Private objSmtp As SmtpClient
    Private strDefHostName As String = ""
    Private bolDefEnableSsl As Boolean = True
    Private bolUseDefaultCredentials As Boolean = True

    ''' <summary>
    ''' 25 and 100000 ms match SmtpClient's own defaults, so a helper left unchanged applies the
    ''' same port and timeout a new client already has.
    ''' </summary>
    Private intDefPortNo As Integer = 25
    Private strDefSmtpUserName As String
    Private strDefSmtpPassWord As String

    Private intDefSmtpTimeOut As Integer = 100000
    Private objDefDeliveryMethod As SmtpDeliveryMethod = SmtpDeliveryMethod.Network
    Private bolReadySmtpFlag As Boolean = False
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The passed client is kept as it is, but the host field stays empty, so SmtpHostName must be
    ''' set before ReSetUserSetting is called.
    ''' </summary>
    Public Sub New(ByRef parSmtp As System.Net.Mail.SmtpClient)
        objSmtp = parSmtp
        bolReadySmtpFlag = True
    End Sub

    Public Sub New()
        objSmtp = New SmtpClient
    End Sub

    Public Sub New(ByVal parHostName As String)
        objSmtp = New SmtpClient(parHostName)
        strDefHostName = parHostName
    End Sub

    Public Sub New(ByVal parHostName As String, ByVal parPortNo As Integer)
        objSmtp = New SmtpClient(parHostName, parPortNo)
        strDefHostName = parHostName
        intDefPortNo = parPortNo
    End Sub
#End Region    '//建構子相關處理

#Region "Public Property" '//相關可使用的屬性
    '-------------------------------------------------------------------------------------
    Public Property SmtpHostName() As String
        Get
            Return strDefHostName
        End Get
        Set(ByVal value As String)
            strDefHostName = value
        End Set
    End Property
    Public Property SmtpEnableSSL() As Boolean
        Get
            Return bolDefEnableSsl
        End Get
        Set(ByVal value As Boolean)
            bolDefEnableSsl = value
        End Set
    End Property
    Public Property SmtpPortNo() As Integer
        Get
            Return intDefPortNo
        End Get
        Set(ByVal value As Integer)
            intDefPortNo = value
        End Set
    End Property
    Public Property SmtpDeliveryMethod() As SmtpDeliveryMethod
        Get
            Return objDefDeliveryMethod
        End Get
        Set(ByVal value As SmtpDeliveryMethod)
            objDefDeliveryMethod = value
        End Set
    End Property
    Public Property SmtpUserName() As String
        Get
            Return strDefSmtpUserName
        End Get
        Set(ByVal value As String)
            strDefSmtpUserName = value
        End Set
    End Property
    Public Property SmtpPassWord() As String
        Get
            Return strDefSmtpPassWord
        End Get
        Set(ByVal value As String)
            strDefSmtpPassWord = value
        End Set
    End Property
    Public Property SmtpUseDefaultCredentials() As Boolean
        Get
            Return bolUseDefaultCredentials
        End Get
        Set(ByVal value As Boolean)
            bolUseDefaultCredentials = value
        End Set
    End Property
    Public Property SmtpTimeOut() As Integer
        Get
            Return intDefSmtpTimeOut
        End Get
        Set(ByVal value As Integer)
            intDefSmtpTimeOut = value
        End Set
    End Property

#End Region

#Region "Resetting Setting Zone"
    ''' <summary>
    ''' Copies every stored field to the client in one pass, so it belongs after the properties are
    ''' set and before SendMail. An empty SmtpHostName makes the Host assignment throw, since
    ''' SmtpClient rejects an empty host.
    ''' </summary>
    Public Sub ReSetUserSetting()
        With objSmtp
            .Host = strDefHostName
            .Port = intDefPortNo
            .EnableSsl = bolDefEnableSsl
            .DeliveryMethod = objDefDeliveryMethod
            ' A user name or password that is set replaces the default credentials that True
            ' installs. With neither set, True keeps the default credentials.
            .UseDefaultCredentials = bolUseDefaultCredentials
            ' For example, with SmtpUseDefaultCredentials False and no user name or password, the
            ' condition is still true, and credentials with no name and no password are assigned.
            If bolUseDefaultCredentials = False OrElse strDefSmtpUserName <> Nothing OrElse strDefSmtpPassWord <> Nothing Then
                .Credentials = New System.Net.NetworkCredential(strDefSmtpUserName, strDefSmtpPassWord)
            End If
            .Timeout = intDefSmtpTimeOut '//逾時設定
        End With
    End Sub

    ''' <summary>
    ''' The new client is built with no arguments, so it starts from the application's mail
    ''' configuration. The stored fields are untouched, and a later ReSetUserSetting applies them to
    ''' the new client.
    ''' </summary>
    Public Sub ReSetDefaultSetting()
        objSmtp = New SmtpClient
    End Sub
#End Region

#Region "SendMail"
    Public Sub SendMail(ByVal parMailMessage As System.Net.Mail.MailMessage)
        Try
            With objSmtp
                .Send(parMailMessage)
            End With
        Catch ex As Exception
            Throw ex
        End Try
        
    End Sub
#End Region

#Region "Dispose"
    Public Sub Dispose()
        Try
            With objSmtp
                ' Cutting the service point's idle time to 1 ms lets its pooled connection close
                ' almost at once rather than staying open after the client is disposed.
                .ServicePoint.MaxIdleTime = 1
                .Timeout = 1
                .Dispose()

                objSmtp = Nothing
            End With
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
#End Region

#Region "Get Smtp Client"
    ''' <summary>
    ''' Returns the held client itself, so changes made through it affect this helper, and this
    ''' helper's Dispose disposes it too.
    ''' </summary>
    Public Function GetSmtpClient() As SmtpClient
        Return objSmtp
    End Function
#End Region
End Class
