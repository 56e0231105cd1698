' Sends ready MailMessage objects through an SmtpClient. The client is either passed in by the
' caller and left open, or created and disposed by the overload itself. Every overload calls
' MailFun.WriteLog before each Send, so a message is logged even when its send then fails. The
' string overload builds its message with MailHelper. SendMailAsync runs the list overload on a
' delegate, and SendMailAsyncCallBack collects the result.
Option Strict On
Public Class MailTool
#Region "SendMail Sub area"

    Public Overloads Shared Sub SendMail(ByRef parMailMessage As System.Net.Mail.MailMessage, _
                                         ByRef parSmtp As System.Net.Mail.SmtpClient)
        Try
            Call MailFun.WriteLog(parMailMessage, parSmtp)
            parSmtp.Send(parMailMessage)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Overloads Shared Sub SendMail(ByRef parMailMessage As System.Net.Mail.MailMessage)
        ' A client created with no arguments takes its host and other settings from the
        ' application's mail configuration, so this overload depends on that configuration.
        Dim objSmtp As New System.Net.Mail.SmtpClient
        Try
            Call MailFun.WriteLog(parMailMessage, objSmtp)
            objSmtp.Send(parMailMessage)
        Catch ex As Exception
            Throw ex
        Finally
            objSmtp.Dispose()
            objSmtp = Nothing
        End Try
    End Sub

    Public Overloads Shared Sub SendMail(ByVal parMsgContent As String, _
                                         ByVal parMsgTitle As String, _
                                         ByVal parMailTo As String, _
                                         ByVal parMailFrom As String)
        ' MailFun.GetEMailAddrs turns the single To string into the list MailHelper expects.
        ' Format, encodings and priority keep MailHelper's defaults.
        Dim oMail As New MyEMailTools.MailHelper
        Dim objSmtp As New System.Net.Mail.SmtpClient
        Try
            With oMail
                .MailSubject = parMsgTitle
                .MailContent = parMsgContent
                .MailAddressFrom = MailFun.GetEMailAddr(parMailFrom)
                .MailAddressTo = MailFun.GetEMailAddrs(parMailTo)
            End With
            Dim objMailMsg As System.Net.Mail.MailMessage = oMail.GetMailMessage
            Call MailFun.WriteLog(objMailMsg, objSmtp)
            objSmtp.Send(objMailMsg)
        Catch ex As Exception
            Throw ex
        Finally
            objSmtp.Dispose()
            objSmtp = Nothing
            ' This comes after Send in the Finally block because disposing the helper also
            ' disposes the message that was sent.
            oMail.Dispose()
        End Try
    End Sub


    Public Overloads Shared Sub SendMail(ByVal parMailMsgList As List(Of System.Net.Mail.MailMessage))
        ' One client serves the whole list and is disposed once at the end. An exception from any
        ' message stops the loop, so later messages in the list are not sent.
        Using objSmtp As New System.Net.Mail.SmtpClient
            For Each objMailMsg As System.Net.Mail.MailMessage In parMailMsgList
                SendMail(objMailMsg, objSmtp)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The same loop as the overload above, but it uses the caller's client and leaves it
    ''' undisposed.
    ''' </summary>
    Public Overloads Shared Sub SendMail(ByVal parMailMsgList As List(Of System.Net.Mail.MailMessage), _
                                          ByRef parSmtp As System.Net.Mail.SmtpClient)
        For Each objMailMsg As System.Net.Mail.MailMessage In parMailMsgList
            Call MailFun.WriteLog(objMailMsg, parSmtp)
            parSmtp.Send(objMailMsg)
        Next
    End Sub

    Delegate Sub dlg_SendMailAsync(ByVal parMailMsgList As List(Of System.Net.Mail.MailMessage))
    Public Shared Sub SendMailAsync(ByVal parMailMsgList As List(Of System.Net.Mail.MailMessage))

        ' AddressOf SendMail picks the overload whose signature matches the delegate, the
        ' single-list one, so the batch runs on a client of its own. The delegate is passed as the
        ' state object so the callback can call EndInvoke on it.
        Dim objDLG As New dlg_SendMailAsync(AddressOf SendMail)
        Dim objCB As New AsyncCallback(AddressOf SendMailAsyncCallBack)
        objDLG.BeginInvoke(parMailMsgList, objCB, objDLG)
    End Sub

    Public Shared Sub SendMailAsyncCallBack(ByVal isr As System.IAsyncResult)
        ' EndInvoke ends the batch. Its errors are not passed back to the caller of SendMailAsync,
        ' so they are written to the mail log.
        Dim objDlg As dlg_SendMailAsync = CType(isr.AsyncState, dlg_SendMailAsync)
        Try
            objDlg.EndInvoke(isr)
        Catch ex As Exception
            MailFun.WriteLog(ex.Message)
        End Try
    End Sub
#End Region

End Class
