' Factory functions that each return a new SmtpClient configured in one step. Two groups preset a
' fixed provider's host and port; the other takes the host, port, account, SSL and timeout from
' the caller. The shorter overloads forward to the longest one of their group with preset values.
' A timeout of zero or less leaves the client's own default, except that the two provider groups
' first turn a negative timeout into 10000 ms.
Option Strict On
Imports System.Net.Mail
Public Class SmtpServer

#Region " Sample - GMail Server Setting"
    Public Shared Function GetGMailSmtpSrv( _
                           ByVal parUserName As String, _
                           ByVal parUserPass As String) _
                           As SmtpClient
        ' Zero means the timeout is not assigned, so the client keeps its own default.
        Return GetGMailSmtpSrv(parUserName, parUserPass, 0)
    End Function

    Public Shared Function GetGMailSmtpSrv( _
                           ByVal parUserName As String, _
                           ByVal parUserPass As String, _
                           ByVal parTimeOut As Integer) _
                           As SmtpClient
        Dim tmpSmtp As New SmtpClient
        With tmpSmtp

            ' For example, -1 becomes 10000 ms here, while 0 skips the assignment below and keeps
            ' the default.
            If parTimeOut < 0 Then
                parTimeOut = 10000   '逾時10秒
            End If
            .Host = "smtp.gmail.com"
            ' Port 587 with EnableSsl True means the connection starts plain and is then upgraded
            ' with STARTTLS, which is the only SSL mode SmtpClient uses.
            .Port = 587
            .EnableSsl = True
            .DeliveryMethod = SmtpDeliveryMethod.Network
            ' Default credentials are turned off before the account is attached, because turning
            ' them on would replace these credentials.
            .UseDefaultCredentials = False
            .Credentials = New System.Net.NetworkCredential(parUserName, parUserPass)
            If parTimeOut > 0 Then .Timeout = parTimeOut '//逾時設定
        End With
        Return tmpSmtp
    End Function
#End Region

#Region " Sample - HiNet Server Setting"
    Public Shared Function GetHiNetSmtpSrv() As SmtpClient
        ' No account is given and default credentials are on, so the client authenticates with the
        ' running process's default credentials.
        Return GetHiNetSmtpSrv(Nothing, Nothing, 10000, True)
    End Function
    Public Shared Function GetHiNetSmtpSrv( _
                           ByVal parUserName As String, _
                           ByVal parUserPass As String) _
                           As SmtpClient
        ' Default credentials are off, so the given account is attached provided both of its parts
        ' are non-empty.
        Return GetHiNetSmtpSrv(parUserName, parUserPass, 10000, False)
    End Function

    Public Shared Function GetHiNetSmtpSrv( _
                           ByVal parUserName As String, _
                           ByVal parUserPass As String, _
                           ByVal parTimeOut As Integer, _
                           ByVal parUseDefaultCredentials As Boolean) _
                           As SmtpClient
        Dim tmpSmtp As New SmtpClient
        With tmpSmtp
            If parTimeOut < 0 Then
                parTimeOut = 10000   '逾時10秒
            End If
            .Host = "msa.hinet.net"
            .Port = 25
            .EnableSsl = False
            .DeliveryMethod = SmtpDeliveryMethod.Network
            .UseDefaultCredentials = parUseDefaultCredentials
            If parUseDefaultCredentials = False Then
                ' An account with an empty user name or password is not attached, which leaves the
                ' client without explicit credentials.
                If (parUserName <> Nothing) AndAlso (parUserPass <> Nothing) Then
                    .Credentials = New System.Net.NetworkCredential(parUserName, parUserPass)
                End If
            End If
            If parTimeOut > 0 Then .Timeout = parTimeOut '//逾時設定
        End With
        Return tmpSmtp
    End Function
#End Region

#Region " GetSmtpClient"
    Public Shared Function GetSmtpClient(ByVal parHostName As String) As SmtpClient
        ' Port 25, no SSL, the process's default credentials and a 2000 ms timeout.
        Return GetSmtpClient(parHostName, 25, "", "", True, False, 2000)
    End Function
    ''' <summary>
    ''' Unlike the provider groups, DeliveryMethod is not set and a negative timeout is not
    ''' replaced, so both keep the client's defaults.
    ''' </summary>
    Public Shared Function GetSmtpClient(ByVal parHostName As String, _
                                         ByVal parPortNo As Integer, _
                                         ByVal parUserName As String, _
                                         ByVal parUserPass As String, _
                                         ByVal parUseDefCredentials As Boolean, _
                                         ByVal parEnablesSSL As Boolean, _
                                         ByVal parTimeOut As Integer) As SmtpClient
        Dim tmpSmtp As New SmtpClient
        With tmpSmtp
            .Host = parHostName
            .Port = parPortNo
            .EnableSsl = parEnablesSSL
            .UseDefaultCredentials = parUseDefCredentials
            ' The account is attached only without default credentials, which it would replace.
            If parUseDefCredentials = False Then .Credentials = New System.Net.NetworkCredential(parUserName, parUserPass)
            If parTimeOut > 0 Then .Timeout = parTimeOut '//逾時設定
        End With
        Return tmpSmtp
    End Function

    ''' <summary>
    ''' No host or port is set, so both come from the application's mail configuration; the timeout
    ''' is fixed at 10000 ms.
    ''' </summary>
    Public Shared Function GetSmtpClient(ByVal parEnableSSL As Boolean) As SmtpClient
        Dim tmpSmtp As New SmtpClient
        With tmpSmtp
            .EnableSsl = parEnableSSL
            .Timeout = 10000
        End With
        Return tmpSmtp
    End Function

    ''' <summary>
    ''' Gives the same result as the Boolean overload called with SSL off.
    ''' </summary>
    Public Shared Function GetSmtpClient() As SmtpClient
        Dim tmpSmtp As New SmtpClient
        With tmpSmtp
            .EnableSsl = False
            .Timeout = 10000
        End With
        Return tmpSmtp
    End Function

#End Region

    
End Class
