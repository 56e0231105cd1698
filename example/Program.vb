''' <summary>
''' Composes a mail from the command line and sends it through the SMTP server that App.config names.
''' </summary>
Module Program
    ''' <summary>
    ''' Fewer than four arguments prints the usage line and returns 2, which keeps a usage error
    ''' apart from the 1 returned for a failed compose or send.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: MyEMailTools.Example TO FROM SUBJECT BODY [ATTACHMENTS]")
            Return 2
        End If
        Try
            Dim helper As New MailHelper With {
                .MailAddressTo = MailFun.GetEMailAddrs(args(0)),
                .MailAddressFrom = MailFun.GetEMailAddr(args(1)),
                .MailSubject = args(2),
                .MailContent = args(3)}
            ' The fifth argument is optional, and False makes its files regular attachments rather
            ' than inline ones, as the tests check.
            If args.Length > 4 Then helper.MailAttachment = MailFun.GetEMailAttachments(args(4), False)
            Dim message As MailMessage = helper.GetMailMessage()
            MailTool.SendMail(message)
            ' Addresses are formatted back through GetEMailAddr, so display names show up in the
            ' report.
            Console.WriteLine("Sent """ & message.Subject & """ from " & MailFun.GetEMailAddr(message.From) &
                              " to " & MailFun.GetEMailAddr(message.To) & " attachments: " &
                              String.Join(", ", message.Attachments.Select(Function(a) a.Name)))
            Return 0
        Catch ex As Exception
            ' Any exception from parsing, composing or sending ends here, and only its message is
            ' printed.
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
