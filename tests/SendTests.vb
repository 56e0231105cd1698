''' <summary>
''' Sends through netDumbster on 127.0.0.1 and the port that App.config's mailSettings name.
''' </summary>
Public Class SendTests
    Implements IDisposable

    ''' <summary>
    ''' This must equal the port in App.config's mailSettings, since the configured-client tests
    ''' send there and expect this server to receive the mail.
    ''' </summary>
    Private Const Port As Integer = 2526
    ''' <summary>
    ''' xUnit makes one instance per test, so each test gets its own server and sees only its own
    ''' mail; Dispose stops that server.
    ''' </summary>
    Private ReadOnly server As SimpleSmtpServer =
        Configuration.Configure().WithAddress(Net.IPAddress.Loopback).WithPort(Port).Build()

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
    End Sub

    Private Shared Function NewMessage(ByVal subject As String) As MailMessage
        Return New MailMessage("from@example.com", "to@example.com", subject, "body")
    End Function

    Private Shared Function LocalClient() As SmtpClient
        Return New SmtpClient("127.0.0.1", Port)
    End Function

    Private Function Subjects() As String()
        ' Sorting lets tests compare subjects whatever order the mails arrived in.
        Return server.ReceivedEmail.Select(Function(m) m.Subject).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub MailHelperComposesEveryField()
        Dim helper As New MailHelper With {
            .MailAddressFrom = MailFun.GetEMailAddr("Sender<from@example.com>"),
            .MailAddressTo = MailFun.GetEMailAddrs("to@example.com"),
            .MailAddressCC = MailFun.GetEMailAddrs("cc@example.com"),
            .MailAddressBCC = MailFun.GetEMailAddrs("bcc@example.com"),
            .MailAddressReply = New MailAddress("reply@example.com"),
            .MailAttachment = MailFun.GetEMailAttachments("text", "Note", "txt", False),
            .MailContentFormat = BodyFormat.HTML,
            .MailPriority = MailPriority.High,
            .MailReadNotification = True,
            .MailSubject = "Subject",
            .MailContent = "<b>body</b>"}
        ' The read-notification flag sets Disposition-Notification-To to the From address in
        ' brackets, and the body encoding comes out as UTF8 when none is given.
        Dim message As MailMessage = helper.GetMailMessage()
        Assert.Equal("Sender", message.From.DisplayName)
        Assert.Equal({"to@example.com", "cc@example.com", "bcc@example.com", "reply@example.com"},
                     {message.To(0).Address, message.CC(0).Address, message.Bcc(0).Address, message.ReplyToList(0).Address})
        Assert.Equal("Note.txt", message.Attachments.Single().Name)
        Assert.True(message.IsBodyHtml)
        Assert.Equal(MailPriority.High, message.Priority)
        Assert.Equal("<from@example.com>", message.Headers("Disposition-Notification-To"))
        Assert.Equal(System.Text.Encoding.UTF8, message.BodyEncoding)
    End Sub

    <Fact>
    Public Sub MailHelperListsEveryMissingItem()
        Dim helper As New MailHelper With {.MailAddressTo = MailFun.GetEMailAddrs("to@example.com"), .MailContent = "body"}
        ' Only To and content are set, so the message must hold exactly two numbered problems,
        ' joined by vbCrLf, with no "3.".
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() helper.GetMailMessage())
        Assert.StartsWith("1.", ex.Message)
        Assert.Contains(vbCrLf & "2.", ex.Message)
        Assert.DoesNotContain("3.", ex.Message)
    End Sub

    <Fact>
    Public Sub SendMailFromStringsDeliversAndLogs()
        File.Delete(MailFunTests.LogPath)
        ' The arguments are body, subject, recipients and sender, and the recipients use the same
        ' ";"-separated syntax as GetEMailAddrs.
        MailTool.SendMail("body", "Strings", "a@example.com;B<b@example.com>", "from@example.com")
        Dim received As SmtpMessage = server.ReceivedEmail.Single()
        Assert.Equal({"a@example.com", "b@example.com"}, received.ToAddresses.Select(Function(a) a.Address))
        Assert.Equal("Strings", received.Subject)
        Dim log As String = File.ReadAllText(MailFunTests.LogPath)
        ' A send logs the configured client's host and port along with the message fields.
        Assert.Contains("HostName=127.0.0.1", log)
        Assert.Contains("PortNo=" & Port, log)
        Assert.Contains("<a@example.com>;B<b@example.com>", log)
        Assert.Contains("主旨=Strings", log)
    End Sub

    <Fact>
    Public Sub SendMailWithAndWithoutClientDelivers()
        ' A given client is used as is, and without one a client is built from configuration; both
        ' reach the same local port.
        MailTool.SendMail(NewMessage("given client"), LocalClient())
        MailTool.SendMail(NewMessage("configured client"))
        Assert.Equal({"configured client", "given client"}, Subjects())
    End Sub

    <Fact>
    Public Sub SendMailListsDeliverEveryMessage()
        ' Every message in a list is delivered, whether or not a client is passed.
        MailTool.SendMail(New List(Of MailMessage) From {NewMessage("list 1"), NewMessage("list 2")})
        MailTool.SendMail(New List(Of MailMessage) From {NewMessage("list 3")}, LocalClient())
        Assert.Equal({"list 1", "list 2", "list 3"}, Subjects())
    End Sub

    <Fact>
    Public Sub SendMailAsyncDeliversInTheBackground()
        ' SendMailAsync returns before delivery, so the test polls the server every 50 ms for up
        ' to 20 seconds before checking.
        MailTool.SendMailAsync(New List(Of MailMessage) From {NewMessage("async 1"), NewMessage("async 2")})
        Dim deadline As Date = Now.AddSeconds(20)
        While server.ReceivedEmailCount < 2 AndAlso Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal({"async 1", "async 2"}, Subjects())
    End Sub

    <Fact>
    Public Sub SmtpHelperAppliesItsSettingsAndSends()
        Dim helper As New SmtpHelper("127.0.0.1", Port) With {
            .SmtpUseDefaultCredentials = False, .SmtpEnableSSL = False, .SmtpTimeOut = 5000,
            .SmtpUserName = "user", .SmtpPassWord = "pass"}
        ' This is called after the property setters and before GetSmtpClient, and the asserts then
        ' check that the returned client carries those values.
        helper.ReSetUserSetting()
        Dim client As SmtpClient = helper.GetSmtpClient()
        Assert.Equal({"127.0.0.1", CStr(Port), "False", "5000", "user"},
                     {client.Host, CStr(client.Port), CStr(client.EnableSsl), CStr(client.Timeout),
                      client.Credentials.GetCredential("127.0.0.1", Port, "").UserName})
        helper.SendMail(NewMessage("helper"))
        Assert.Equal({"helper"}, Subjects())
    End Sub

    <Fact>
    Public Sub SmtpServerBuildsClients()
        SmtpServer.GetSmtpClient("127.0.0.1", Port, "", "", False, False, 5000).Send(NewMessage("server"))
        Assert.Equal({"server"}, Subjects())

        ' A timeout of -1 gives 10000 for the GMail preset, while leaving it out keeps
        ' SmtpClient's default. HiNet without a timeout still gets 10000, on port 25 and without
        ' SSL.
        Dim gmail As SmtpClient = SmtpServer.GetGMailSmtpSrv("user", "pass", -1)
        Assert.Equal({"smtp.gmail.com", "587", "True", "10000"}, {gmail.Host, CStr(gmail.Port), CStr(gmail.EnableSsl), CStr(gmail.Timeout)})
        Assert.Equal(New SmtpClient().Timeout, SmtpServer.GetGMailSmtpSrv("user", "pass").Timeout)
        Dim hinet As SmtpClient = SmtpServer.GetHiNetSmtpSrv("user", "pass")
        Assert.Equal({"msa.hinet.net", "25", "False", "10000"}, {hinet.Host, CStr(hinet.Port), CStr(hinet.EnableSsl), CStr(hinet.Timeout)})

        ' With True, host and port come from configuration with SSL on and a 10000 timeout, and
        ' without the argument SSL stays off.
        Dim configured As SmtpClient = SmtpServer.GetSmtpClient(True)
        Assert.Equal({"127.0.0.1", CStr(Port), "True", "10000"}, {configured.Host, CStr(configured.Port), CStr(configured.EnableSsl), CStr(configured.Timeout)})
        Assert.False(SmtpServer.GetSmtpClient().EnableSsl)
    End Sub
End Class
