' Collects the parts of an e-mail in fields set through properties. GetMailMessage checks them
' with ChkInputData, copies them into the one MailMessage created by the constructor, and returns
' that same instance. Recipients, reply address, attachments and notification options are added
' only when set. Subject, body, format and both encodings are always written, the encodings
' converted by MailFun.GetEncodingData. The caller sets the properties, calls GetMailMessage,
' sends the result and calls Dispose last, which releases the message.
Option Strict On
Imports System.Net.Mail
Imports MyEMailTools.EnumFun
Public Class MailHelper

#Region "Inner Parameter Definition"

    ''' <summary>
    ''' The one message this helper fills: it is created in the constructor and released only by
    ''' Dispose, so GetMailMessage always returns this instance.
    ''' </summary>
    Private objMail As System.Net.Mail.MailMessage
    Private objDefMailAddrFrom As System.Net.Mail.MailAddress
    Private objDefMailAddrTo As List(Of System.Net.Mail.MailAddress)
    Private objDefMailAddrCC As List(Of System.Net.Mail.MailAddress)
    Private objDefMailAddrBCC As List(Of System.Net.Mail.MailAddress)
    Private objDefMailAddrReply As System.Net.Mail.MailAddress
    Private objDefMailAttachment As List(Of System.Net.Mail.Attachment)
    Private strDefMailSubject As String
    Private strDefMailContent As String
    Private enuDefContentFormat As EnumFun.BodyFormat
    Private enuDefContentEncoding As EnumFun.MailEncoding
    Private enuDefSubjectEncoding As EnumFun.MailEncoding
    ''' <summary>
    ''' Normal and None are the values a new MailMessage already has, so GetMailMessage copies these
    ''' two only when a caller has changed them.
    ''' </summary>
    Private objMailPriority As System.Net.Mail.MailPriority = MailPriority.Normal
    Private objDNO As System.Net.Mail.DeliveryNotificationOptions = _
        System.Net.Mail.DeliveryNotificationOptions.None
    ''' <summary>
    ''' When True, GetMailMessage adds a header asking the receiving client for a read receipt
    ''' addressed to the sender.
    ''' </summary>
    Private bolReadNotification As Boolean = False
    Private strDefGroupNo As String
    Private strDefDataSourCode As String
#End Region

#Region "Property Setting area"
    Public Property MailAddressFrom() As System.Net.Mail.MailAddress
        Get
            Return objDefMailAddrFrom
        End Get
        Set(ByVal value As System.Net.Mail.MailAddress)
            objDefMailAddrFrom = value
        End Set
    End Property
    Public Property MailAddressTo() As List(Of System.Net.Mail.MailAddress)
        Get
            Return objDefMailAddrTo
        End Get
        Set(ByVal value As List(Of System.Net.Mail.MailAddress))
            objDefMailAddrTo = value
        End Set
    End Property
    Public Property MailAddressCC() As List(Of System.Net.Mail.MailAddress)
        Get
            Return objDefMailAddrCC
        End Get
        Set(ByVal value As List(Of System.Net.Mail.MailAddress))
            objDefMailAddrCC = value
        End Set
    End Property

    Public Property MailAddressBCC() As List(Of System.Net.Mail.MailAddress)
        Get
            Return objDefMailAddrBCC
        End Get
        Set(ByVal value As List(Of System.Net.Mail.MailAddress))
            objDefMailAddrBCC = value
        End Set
    End Property

    Public Property MailAddressReply() As System.Net.Mail.MailAddress
        Get
            Return objDefMailAddrReply
        End Get
        Set(ByVal value As System.Net.Mail.MailAddress)
            objDefMailAddrReply = value
        End Set
    End Property
    Public Property MailContentFormat() As BodyFormat
        Get
            Return enuDefContentFormat
        End Get
        Set(ByVal value As BodyFormat)
            enuDefContentFormat = value
        End Set
    End Property
    Public Property MailSubjectEncoding() As MailEncoding
        Get
            Return enuDefSubjectEncoding
        End Get
        Set(ByVal value As MailEncoding)
            enuDefSubjectEncoding = value
        End Set
    End Property
    Public Property MailContentEncoding() As MailEncoding
        Get
            Return enuDefContentEncoding
        End Get
        Set(ByVal value As MailEncoding)
            enuDefContentEncoding = value
        End Set
    End Property

    Public Property MailPriority() As System.Net.Mail.MailPriority
        Get
            Return objMailPriority
        End Get
        Set(ByVal value As System.Net.Mail.MailPriority)
            objMailPriority = value
        End Set
    End Property

    ''' <summary>
    ''' The same Attachment objects in this list are added to the message in GetMailMessage.
    ''' </summary>
    Public Property MailAttachment() As List(Of System.Net.Mail.Attachment)
        Get
            Return objDefMailAttachment
        End Get
        Set(ByVal value As List(Of System.Net.Mail.Attachment))
            objDefMailAttachment = value
        End Set
    End Property
    Public Property MailDeliveryNotification() As System.Net.Mail.DeliveryNotificationOptions
        Get
            Return objDNO
        End Get
        Set(ByVal value As System.Net.Mail.DeliveryNotificationOptions)
            objDNO = value
        End Set
    End Property

    Public Property MailReadNotification() As Boolean
        Get
            Return bolReadNotification
        End Get
        Set(ByVal value As Boolean)
            bolReadNotification = value
        End Set
    End Property

    Public Property MailSubject() As String
        Get
            Return strDefMailSubject
        End Get
        Set(ByVal value As String)
            strDefMailSubject = value
        End Set
    End Property

    Public Property MailContent() As String
        Get
            Return strDefMailContent
        End Get
        Set(ByVal value As String)
            strDefMailContent = value
        End Set
    End Property

    Public Property MailGroupNo() As String
        Get
            Return strDefGroupNo
        End Get
        Set(ByVal value As String)
            strDefGroupNo = value
        End Set
    End Property

    Public Property MailDataSourCode() As String
        Get
            Return strDefDataSourCode
        End Get
        Set(ByVal value As String)
            strDefDataSourCode = value
        End Set
    End Property
#End Region

#Region "Constructors Area"
    ''' <summary>
    ''' Only the message is created here: every list stays Nothing until a caller assigns it, and
    ''' GetMailMessage skips any list that is Nothing.
    ''' </summary>
    Public Sub New()
        objMail = New System.Net.Mail.MailMessage()
    End Sub

#End Region

#Region "GetMailInstance area"
    ''' <summary>
    ''' ChkInputData runs first, so a missing sender, recipients, subject or body throws before
    ''' anything is copied. Lists are appended to the message's own collections rather than
    ''' replacing them, so each call adds its entries to whatever the same message already holds.
    ''' </summary>
    Public Function GetMailMessage() As MailMessage
        With objMail
            Try

                ChkInputData()
                .From = objDefMailAddrFrom
                ' Nothing and empty lists are both skipped, so a message can go to CC or BCC
                ' recipients only.
                If (objDefMailAddrTo IsNot Nothing) AndAlso (objDefMailAddrTo.Count > 0) Then
                    For Each objItemTo As MailAddress In objDefMailAddrTo
                        .To.Add(objItemTo)
                    Next
                End If
                If (objDefMailAddrCC IsNot Nothing) AndAlso (objDefMailAddrCC.Count > 0) Then
                    For Each objItemCC As MailAddress In objDefMailAddrCC
                        .CC.Add(objItemCC)
                    Next
                End If
                If (objDefMailAddrBCC IsNot Nothing) AndAlso (objDefMailAddrBCC.Count > 0) Then
                    For Each objItemBCC As MailAddress In objDefMailAddrBCC
                        .Bcc.Add(objItemBCC)
                    Next
                End If
                If objDefMailAddrReply IsNot Nothing Then .ReplyTo = objDefMailAddrReply
                If (objDefMailAttachment IsNot Nothing) AndAlso (objDefMailAttachment.Count > 0) Then
                    For Each objItemAttachment As Attachment In objDefMailAttachment
                        .Attachments.Add(objItemAttachment)
                    Next
                End If

                If objMailPriority <> MailPriority.Normal Then
                    .Priority = objMailPriority
                End If

                If objDNO <> System.Net.Mail.DeliveryNotificationOptions.None Then
                    .DeliveryNotificationOptions = objDNO
                End If
                ' The header value is the sender's address in angle brackets. ChkInputData has
                ' already required From to be set, so reading its Address cannot meet Nothing
                ' here.
                If bolReadNotification = True Then
                    .Headers.Add("Disposition-Notification-To", _
                                 "<" & objDefMailAddrFrom.Address & ">")
                End If

                .Subject = strDefMailSubject
                ' The enum is converted to Boolean by its numeric value: a member equal to 0 gives
                ' a plain-text body and any other value gives HTML.
                .IsBodyHtml = CBool(enuDefContentFormat)
                ' Both encodings are assigned even when never set, in which case the enum's
                ' default value 0 is passed to GetEncodingData.
                .SubjectEncoding = MailFun.GetEncodingData(enuDefSubjectEncoding)
                .BodyEncoding = MailFun.GetEncodingData(enuDefContentEncoding)
                .Body = strDefMailContent


                Return objMail
            Catch ex As Exception
                Throw ex
            Finally

            End Try
        End With
    End Function

    ''' <summary>
    ''' Gathers every missing item into one numbered text before throwing, so the caller sees all
    ''' problems at once. For example, with From and To set but subject and body empty, the text
    ''' holds item 1 for the subject and item 2 for the body, each followed by a line break.
    ''' </summary>
    Private Sub ChkInputData()
        Dim intErrNo As Integer
        Dim strMsg As String = ""
        intErrNo = 0
        Try
            If (objDefMailAddrFrom Is Nothing) Then
                intErrNo += 1
                strMsg &= intErrNo & ".無寄件地址。" & vbCrLf
            End If
            ' Fails only when all three lists are Nothing. A list that exists but is empty passes
            ' this check.
            If (objDefMailAddrTo Is Nothing) AndAlso _
                (objDefMailAddrCC Is Nothing) AndAlso _
                 (objDefMailAddrBCC Is Nothing) Then
                intErrNo += 1
                strMsg &= intErrNo & ".無收件者地址。" & vbCrLf
            End If
            ' A subject or body made only of spaces counts as missing, since Trim leaves an empty
            ' string.
            If (strDefMailSubject Is Nothing) OrElse (strDefMailSubject.Trim = "") Then
                intErrNo += 1
                strMsg &= intErrNo & ".無主旨。" & vbCrLf
            End If
            If (strDefMailContent Is Nothing) OrElse (strDefMailContent.Trim = "") Then
                intErrNo += 1
                strMsg &= intErrNo & ".無內容。" & vbCrLf
            End If
            ' Visual Basic compares a String with Nothing as if Nothing were an empty string, so
            ' this is true exactly when at least one problem was recorded.
            If strMsg <> Nothing Then
                Throw New Exception(strMsg)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Empties the message's attachment collection and disposes it before disposing the message,
    ''' then sets the field to Nothing. This must therefore be the last call on the helper: a later
    ''' GetMailMessage or Dispose reaches Nothing.
    ''' </summary>
    Public Sub Dispose()
        objMail.Attachments.Clear()
        objMail.Attachments.Dispose()
        objMail.Dispose()
        objMail = Nothing
    End Sub
#End Region

End Class
