Imports System.Net.Mail
Imports System.Configuration
Imports System.Text

''' <summary>
''' Holds only Shared members and no fields, so every method is called directly on the class, in any
''' order.
''' </summary>
Public Class MailFun


#Region "Function --- Public --- "

    ''' <summary>
    ''' 取得郵件內容編碼物件
    ''' </summary>
    ''' <param name="parEncoding">郵件內容編碼參數</param>
    ''' <returns>郵件編碼物件</returns>
    Public Shared Function GetEncodingData(ByVal parEncoding As EnumFun.MailEncoding) As Encoding
        ' Only ASCII and Unicode have their own mapping; every other MailEncoding value, Big5 and
        ' UTF8 included, falls to Case Else and yields Encoding.UTF8.
        Select Case parEncoding
            Case EnumFun.MailEncoding.ASCII
                Return Encoding.ASCII
            Case EnumFun.MailEncoding.Unicode
                Return Encoding.Unicode
            Case Else
                Return Encoding.UTF8
        End Select
    End Function

    ''' <summary>
    ''' 將設定檔的字串轉為郵件內容格式參數
    ''' </summary>
    ''' <param name="parValue">設定檔的郵件內容是否為HTML格式</param>
    ''' <returns>郵件內容是否為HTML格式</returns>
    Public Shared Function GetEMailContentFormat(ByVal parValue As String) As EnumFun.BodyFormat
        ' "1" or "true" in any letter case means HTML, and anything else means text, Nothing
        ' (a missing setting) included.
        If parValue = "1" OrElse (parValue & "").ToLower() = "true" Then
            Return EnumFun.BodyFormat.HTML
        Else
            Return EnumFun.BodyFormat.Text
        End If
    End Function
    ''' <summary>
    ''' 將設定檔的布林數值轉為郵件內容格式參數
    ''' </summary>
    ''' <param name="parValue">設定檔的郵件內容是否為HTML格式</param>
    ''' <returns>郵件內容是否為HTML格式</returns>
    Public Shared Function GetEMailContentFormat(ByVal parValue As Boolean) As EnumFun.BodyFormat
        If parValue Then
            Return EnumFun.BodyFormat.HTML
        Else
            Return EnumFun.BodyFormat.Text
        End If
    End Function

    ''' <summary>
    ''' 將設定檔的字串轉為郵件內容編碼參數
    ''' </summary>
    ''' <param name="parValue">設定檔的郵件內容編碼設定值</param>
    ''' <returns>郵件內容編碼參數</returns>
    Public Shared Function GetEMailContentEncoding(ByVal parValue As String) As EnumFun.MailEncoding
        ' The setting is compared against the numbers 0 to 3: "1" gives Big5, "2" gives Unicode,
        ' "3" gives ASCII, and "0" or any other number gives UTF8.
        Select Case parValue
            Case 0
                Return EnumFun.MailEncoding.UTF8
            Case 1
                Return EnumFun.MailEncoding.Big5
            Case 2
                Return EnumFun.MailEncoding.Unicode
            Case 3
                Return EnumFun.MailEncoding.ASCII
            Case Else
                Return EnumFun.MailEncoding.UTF8
        End Select
    End Function
    ''' <summary>
    ''' 將設定檔的字串轉為郵件優先順序參數
    ''' </summary>
    ''' <param name="parValue">設定檔的郵件優先順序設定值</param>
    ''' <returns>郵件優先順序</returns>
    Public Shared Function GetEMailPriority(ByVal parValue As String) As MailPriority
        ' Uses the same numeric comparison as GetEMailContentEncoding: "1" gives Low, "2" gives
        ' High, and any other number, "0" included, gives Normal.
        Select Case parValue
            Case 1
                Return MailPriority.Low
            Case 2
                Return MailPriority.High
            Case Else
                Return MailPriority.Normal
        End Select
    End Function

    ''' <summary>
    ''' 將郵件地址字串轉為MailAddress集合
    ''' </summary>
    ''' <param name="parEMailAdrr">郵件地址字串</param>
    ''' <returns>郵件地址集合</returns>
    Public Shared Function GetEMailAddrs(ByVal parEMailAdrr As String) As List(Of MailAddress)
        Try
            Dim EMailAddrs As New List(Of MailAddress)
            ' Visual Basic compares Nothing and "" as equal here, so both return an empty list
            ' rather than Nothing.
            If parEMailAdrr <> Nothing Then
                parEMailAdrr = parEMailAdrr.Replace(";", ",")
                Dim arrMail() As String = parEMailAdrr.Split(",")
                For Each strMail As String In arrMail
                    ' An empty piece makes GetEMailAddr return Nothing, so it is dropped here; a
                    ' piece that MailAddress cannot parse raises an exception, and that ends the
                    ' whole list.
                    Dim EMailAddr As MailAddress = GetEMailAddr(strMail)
                    If EMailAddr IsNot Nothing Then
                        EMailAddrs.Add(EMailAddr)
                    End If
                Next
            End If
            Return EMailAddrs
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 將郵件地址字串轉為MailAddress物件
    ''' </summary>
    ''' <param name="parEMailAdrr">郵件地址字串</param>
    ''' <returns>郵件地址物件</returns>
    Public Shared Function GetEMailAddr(ByVal parEMailAdrr As String) As MailAddress
        Return GetEMailAddr(parEMailAdrr, "<", ">")
    End Function
    ''' <summary>
    ''' Splits one string into an address and a display name using the given start and end symbols;
    ''' a Nothing or empty string returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function GetEMailAddr(ByVal parEMailAdrr As String, ByVal parSSymbol As String, ByVal parESymbol As String) As MailAddress
        Try
            Dim EMailAddr As MailAddress = Nothing
            If String.IsNullOrEmpty(parEMailAdrr) = False Then
                Dim MailAddr As String = ""
                Dim DisplayName As String = ""
                ' IndexOf returns -1 when a symbol is missing; with no start symbol, intSS + 2 in
                ' the Mid call below becomes 1, so the whole string is taken as the address.
                Dim intSS As Integer = parEMailAdrr.IndexOf(parSSymbol)
                Dim intES As Integer = parEMailAdrr.IndexOf(parESymbol)
                Dim intLen As Integer
                ' When the end symbol is missing or comes before the start symbol, the length is
                ' the whole string and Mid simply stops at the end; otherwise it is the count of
                ' characters strictly between the symbols.
                If intES = -1 OrElse intES < intSS Then
                    intLen = Len(parEMailAdrr)
                Else
                    intLen = intES - intSS - 1
                End If
                MailAddr = Mid(parEMailAdrr, intSS + 2, intLen).Trim
                DisplayName = parEMailAdrr.Replace(MailAddr, "").Replace(parSSymbol, "").Replace(parESymbol, "").Trim()
                ' The MailAddress constructor validates the address text and throws a
                ' FormatException when it cannot parse it.
                EMailAddr = New MailAddress(MailAddr.Trim, DisplayName.Trim)
            End If
            Return EMailAddr
        Catch ex As Exception
            ' The caught exception is replaced by a plain Exception that carries only the message,
            ' so callers cannot catch by the original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' 將郵件地址物件轉為郵件地址字串
    ''' </summary>
    ''' <param name="parEMailAddr">郵件地址物件</param>
    ''' <returns>郵件地址字串</returns>
    Public Shared Function GetEMailAddr(ByVal parEMailAddr As MailAddress) As String
        Dim strAddr As String = ""
        If parEMailAddr IsNot Nothing Then
            strAddr = parEMailAddr.DisplayName & "<" & parEMailAddr.Address & ">"
        End If
        ' A Nothing argument yields an empty string.
        Return strAddr
    End Function
    ''' <summary>
    ''' 將郵件地址集合轉為郵件地址字串
    ''' </summary>
    ''' <param name="parEMailAddr">郵件地址集合</param>
    ''' <returns>郵件地址字串</returns>
    Public Shared Function GetEMailAddr(ByVal parEMailAddr As List(Of MailAddress)) As String
        Dim strAddr As String = ""
        If parEMailAddr IsNot Nothing Then
            For Each oEMailAddr As MailAddress In parEMailAddr
                ' Separated by ";", so GetEMailAddrs parses the string back.
                If strAddr <> "" Then strAddr &= ";"
                strAddr &= GetEMailAddr(oEMailAddr)
            Next
        End If
        Return strAddr
    End Function
    ''' <summary>
    ''' 將郵件地址集合轉為郵件地址字串
    ''' </summary>
    ''' <param name="parEMailAddr">郵件地址集合</param>
    ''' <returns>郵件地址字串</returns>
    Public Shared Function GetEMailAddr(ByVal parEMailAddr As MailAddressCollection) As String
        ' Works like the List overload, but for the MailAddressCollection type of MailMessage.To,
        ' CC and Bcc; WriteLog formats recipients this way.
        Dim strAddr As String = ""
        If parEMailAddr IsNot Nothing Then
            For Each oEMailAddr As MailAddress In parEMailAddr
                ' Separated by ";", so GetEMailAddrs parses the string back.
                If strAddr <> "" Then strAddr &= ";"
                strAddr &= GetEMailAddr(oEMailAddr)
            Next
        End If
        Return strAddr
    End Function

    ''' <summary>
    ''' 將郵件附件路徑字串轉為郵件附件集合
    ''' </summary>
    ''' <param name="parFullFilePath">郵件附件路徑字串</param>
    ''' <returns>郵件附件集合</returns>
    Public Shared Function GetEMailAttachments(ByVal parFullFilePath As String, ByVal parInlineFlag As Boolean) As List(Of Attachment)
        ' The list is created outside the Try so that the Catch can reach and dispose whatever was
        ' built before the failure.
        Dim EMailAttachments As New List(Of Attachment)
        Try
            ' As with addresses, Nothing and "" both skip parsing and give an empty list.
            If parFullFilePath <> Nothing Then
                parFullFilePath = parFullFilePath.Replace(";", ",")
                ' As in address lists, the empty piece left by a trailing ";" is skipped.
                Dim arrPath() As String = parFullFilePath.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each strPath As String In arrPath
                    ' A path may be written as "Name <path>" to set the file name shown in the
                    ' mail.
                    Dim EMailAttachment As Attachment = GetEMailAttachment(strPath, parInlineFlag)
                    If EMailAttachment IsNot Nothing Then
                        EMailAttachments.Add(EMailAttachment)
                    End If
                Next
            End If
            Return EMailAttachments
        Catch ex As Exception
            ' The files already opened are closed before the failure is passed on.
            For Each EMailAttachment As Attachment In EMailAttachments
                EMailAttachment.Dispose()
            Next
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 將郵件附件路徑字串轉為Attachment物件
    ''' </summary>
    ''' <param name="parFullFilePath">郵件附件路徑字串</param>
    ''' <returns>郵件附件</returns>
    Public Shared Function GetEMailAttachment(ByVal parFullFilePath As String, ByVal parInlineFlag As Boolean) As Attachment
        Try
            Dim Attachment As Attachment
            Dim FullFilePath As String = ""
            Dim FileName As String = ""
            ' Parsed the same way as GetEMailAddr, with fixed "<" and ">": "Report <C:\tmp\r.pdf>"
            ' gives the path "C:\tmp\r.pdf" and the name "Report".
            Dim intSS As Integer = parFullFilePath.IndexOf("<")
            Dim intES As Integer = parFullFilePath.IndexOf(">")
            Dim intLen As Integer
            If intES = -1 OrElse intES < intSS Then
                intLen = Len(parFullFilePath)
            Else
                intLen = intES - intSS - 1
            End If
            FullFilePath = Mid(parFullFilePath, intSS + 2, intLen).Trim
            FileName = parFullFilePath.Replace("<", "").Replace(">", "").Replace(FullFilePath, "").Trim
            ' With no name before the brackets, or with a bare path, the name falls back to the
            ' file part of the path, so "C:\tmp\r.pdf" is attached as "r.pdf".
            If FileName & "" = "" Then
                FileName = System.IO.Path.GetFileName(FullFilePath)
            End If
            ' The Attachment takes its content from the file at FullFilePath, so a missing or
            ' unreadable file fails here. The caller owns the returned object and must dispose it
            ' to release the file.
            Attachment = New Attachment(FullFilePath) With {.Name = FileName}
            ' Inline and DispositionType are set together so the Content-Disposition header says
            ' "inline" or "attachment" consistently with the flag.
            If parInlineFlag Then
                Attachment.ContentDisposition.Inline = True
                Attachment.ContentDisposition.DispositionType = "inline"
            Else
                Attachment.ContentDisposition.Inline = False
                Attachment.ContentDisposition.DispositionType = "attachment"
            End If
            Return Attachment
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 將資料轉成郵件附件
    ''' </summary>
    ''' <param name="parAttachment">附件資料</param>
    ''' <param name="parFileName">附件名稱</param>
    ''' <param name="parFileExtension">附件副檔名</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件</returns>
    ''' <remarks>僅支援個人電子郵件格式附件</remarks>
    Public Shared Function GetEMailAttachment(ByVal parAttachment() As Byte _
                                              , ByVal parFileName As String, ByVal parFileExtension As String _
                                              , ByVal parInlineFlag As Boolean) As Attachment
        ' The stream wraps the given array without copying it and is not closed here, because the
        ' Attachment reads from it when the mail is sent; disposing the Attachment disposes the
        ' stream.
        Dim objMemoryStream As New System.IO.MemoryStream(parAttachment)
        Try
            '初始化附件檔名及副檔名
            If parFileName.Trim = "" Then parFileName = "AttachmentFile"
            ' An extension without a leading dot gets one, and an empty extension becomes ".txt":
            ' ("", "csv") gives "AttachmentFile.csv" and ("report", "") gives "report.txt".
            If parFileExtension.Trim <> "" Then
                If Left(parFileExtension.Trim, 1) <> "." Then parFileExtension = "." & parFileExtension
            Else
                parFileExtension = ".txt"
            End If
            ' The content type follows the extension: ".txt" is text/plain and ".pdf" is
            ' application/pdf.
            Dim oMailAttachment As New Attachment(objMemoryStream, parFileName & parFileExtension, System.Web.MimeMapping.GetMimeMapping(parFileName & parFileExtension))
            If parInlineFlag Then
                oMailAttachment.ContentDisposition.Inline = True
                oMailAttachment.ContentDisposition.DispositionType = "inline"
            Else
                oMailAttachment.ContentDisposition.Inline = False
                oMailAttachment.ContentDisposition.DispositionType = "attachment"
            End If
            Return oMailAttachment
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    ''' <summary>
    ''' 將資料轉成郵件附件
    ''' </summary>
    ''' <param name="parAttachment">附件資料</param>
    ''' <param name="parFileName">附件名稱</param>
    ''' <param name="parFileExtension">附件副檔名</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件集合</returns>
    ''' <remarks>僅支援個人電子郵件格式附件</remarks>
    Public Shared Function GetEMailAttachments(ByVal parAttachment() As Byte _
                                           , ByVal parFileName As String, ByVal parFileExtension As String _
                                           , ByVal parInlineFlag As Boolean) As List(Of Attachment)
        Try
            Dim EMailAttachments As New List(Of Attachment)
            ' The list holds exactly one item, because the byte-array builder either returns an
            ' Attachment or throws.
            Dim objAttachment As Attachment = GetEMailAttachment(parAttachment, parFileName, parFileExtension, parInlineFlag)
            If objAttachment IsNot Nothing Then
                EMailAttachments.Add(objAttachment)
            End If
            Return EMailAttachments
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 將資料轉成郵件附件
    ''' </summary>
    ''' <param name="parAttchmentContent">附件資料</param>
    ''' <param name="parFileName">附件名稱</param>
    ''' <param name="parFileExtension">附件副檔名</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件</returns>
    Public Shared Function GetEMailAttachment(ByVal parAttchmentContent As String _
                                              , ByVal parFileName As String, ByVal parFileExtension As String _
                                              , ByVal parInlineFlag As Boolean) As Attachment
        ' The text is encoded as UTF-8 bytes, without a byte-order mark, before it goes through
        ' the byte-array builder.
        Return GetEMailAttachment(System.Text.Encoding.UTF8.GetBytes(parAttchmentContent), parFileName, parFileExtension, parInlineFlag)
    End Function
    ''' <summary>
    ''' 將資料轉成郵件附件
    ''' </summary>
    ''' <param name="parAttchmentContent">附件資料</param>
    ''' <param name="parFileName">附件名稱</param>
    ''' <param name="parFileExtension">附件副檔名</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件集合</returns>
    Public Shared Function GetEMailAttachments(ByVal parAttchmentContent As String _
                                               , ByVal parFileName As String, ByVal parFileExtension As String _
                                               , ByVal parInlineFlag As Boolean) As List(Of Attachment)
        Try
            Dim EMailAttachments As New List(Of Attachment)
            ' Converts the text in the same way as the string overload of GetEMailAttachment and
            ' wraps the result in a one-item list.
            Dim objAttachment As Attachment = GetEMailAttachment(System.Text.Encoding.UTF8.GetBytes(parAttchmentContent), parFileName, parFileExtension, parInlineFlag)
            If objAttachment IsNot Nothing Then
                EMailAttachments.Add(objAttachment)
            End If
            Return EMailAttachments
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 將資料表的資料轉成郵件附件
    ''' </summary>
    ''' <param name="parDT">資料表</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件集合</returns>
    Public Shared Function GetEMailAttachments(ByRef parDT As DataTable, ByVal parInlineFlag As Boolean) As List(Of Attachment)
        Try
            Dim EMailAttachments As New List(Of Attachment)
            ' Rows whose attContent is DBNull give Nothing and are left out, so the list can be
            ' shorter than the table, or empty.
            For Each objRow As DataRow In parDT.Rows
                Dim Attachment As Attachment = GetEMailAttachment(objRow, parInlineFlag)
                If Attachment IsNot Nothing Then
                    EMailAttachments.Add(Attachment)
                End If
            Next
            Return EMailAttachments
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 將資料列的資料轉成郵件附件
    ''' </summary>
    ''' <param name="parRow">資料列</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件集合</returns>
    Public Shared Function GetEMailAttachments(ByRef parRow As DataRow, ByVal parInlineFlag As Boolean) As List(Of Attachment)
        Try
            Dim EMailAttachments As New List(Of Attachment)
            ' The result is a one-item list, or an empty list when the row's attContent is DBNull.
            Dim Attachment As Attachment = GetEMailAttachment(parRow, parInlineFlag)
            If Attachment IsNot Nothing Then
                EMailAttachments.Add(Attachment)
            End If
            Return EMailAttachments
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 將資料列的資料轉成郵件附件
    ''' </summary>
    ''' <param name="parRow">資料列</param>
    ''' <param name="parInlineFlag">郵件附件是否內嵌於郵件內容旗號</param>
    ''' <returns>郵件附件</returns>
    Public Shared Function GetEMailAttachment(ByRef parRow As DataRow, ByVal parInlineFlag As Boolean) As Attachment
        Try
            Dim objAttachment As Attachment = Nothing
            ' The row must have the columns attContent, attNo, attFileName and attExtension, and
            ' attContent must hold a byte array.
            If IsDBNull(parRow("attContent")) = False Then
                Dim arrContent() As Byte = parRow("attContent")
                ' The name joins the number and the file name: attNo 3, attFileName "invoice" and
                ' attExtension "pdf" give "3_invoice.pdf".
                objAttachment = GetEMailAttachment(arrContent, parRow("attNo") & "_" & parRow("attFileName"), parRow("attExtension"), parInlineFlag)
            End If
            Return objAttachment
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 取得郵件記錄檔
    ''' </summary>
    ''' <returns>郵件記錄檔路徑字串</returns>
    Private Shared Function GetMailLogFilePath() As String
        Dim LogFilePath As String = ""
        ' When the MailLogFile setting is unset or empty, the path stays "", and every WriteLog
        ' overload then skips writing.
        Dim LogFile As String = System.Configuration.ConfigurationManager.AppSettings("MailLogFile")
        If LogFile & "" <> "" Then
            Try
                ' MapPath resolves the setting against the web application, for example
                ' "~/Logs/mail.log". Outside a web request HttpContext.Current is Nothing, so the
                ' call throws and the path stays "".
                LogFilePath = System.Web.HttpContext.Current.Server.MapPath(LogFile)
            Catch ex As Exception
                LogFilePath = ""
            End Try
            If LogFilePath = "" Then
                Try
                    ' Only a setting that contains "~" is resolved against the process's current
                    ' directory; any other setting without a web context leaves the path "", and
                    ' logging is skipped.
                    If LogFile.IndexOf("~") >= 0 Then
                        LogFilePath = System.IO.Directory.GetCurrentDirectory()
                        If Right(LogFilePath, 1) <> "\" Then LogFilePath = LogFilePath & "\"
                        LogFile = LogFile.Replace("~", "").Replace("/", "\")
                        If Left(LogFile, 1) = "\" Then LogFile = Right(LogFile, Len(LogFile) - 1)
                        ' Example: current directory "C:\app" and setting "~/Logs/mail.log" give
                        ' "C:\app\" plus "Logs\mail.log", that is "C:\app\Logs\mail.log".
                        LogFilePath = LogFilePath & LogFile
                    End If
                Catch ex As Exception
                    LogFilePath = ""
                End Try
            End If
            If LogFilePath <> "" Then
                Dim LogFileInfo = New System.IO.FileInfo(LogFilePath)
                ' A log larger than 2 × 1,024,000 = 2,048,000 bytes is deleted, so the next append
                ' starts a new file; the check runs on every call, before each write.
                If LogFileInfo.Exists AndAlso LogFileInfo.Length / 1024000 > 2 Then
                    LogFileInfo.Delete()
                End If
            End If
        End If
        Return LogFilePath
    End Function

    ''' <summary>
    ''' 寫入郵件記錄檔
    ''' </summary>
    ''' <param name="parSmtpSrv">電子郵件物件</param>
    Public Shared Sub WriteLog(ByRef parSmtpSrv As System.Net.Mail.SmtpClient)
        ' Passing Nothing as the message makes the two-argument overload log only the SMTP
        ' settings.
        WriteLog(Nothing, parSmtpSrv)
    End Sub
    ''' <summary>
    ''' 寫入郵件內容記錄檔
    ''' </summary>
    ''' <param name="parMailMessage">郵件訊息物件</param>
    Public Shared Sub WriteLog(ByRef parMailMessage As MailMessage)
        ' Passing Nothing as the client makes the two-argument overload log only the recipients
        ' and the subject.
        WriteLog(parMailMessage, Nothing)
    End Sub
    ''' <summary>
    ''' 寫入郵件記錄檔
    ''' </summary>
    ''' <param name="parMailMessage">郵件訊息物件</param>
    ''' <param name="parSmptSrv">電子郵件物件</param>
    Public Shared Sub WriteLog(ByRef parMailMessage As MailMessage, ByVal parSmptSrv As SmtpClient)
        Dim fleLogFile As String = GetMailLogFilePath()
        Dim sbrLog As New System.Text.StringBuilder
        With sbrLog
            ' Each entry opens with a header line holding the local time, formatted with the
            ' "yyyy/MM/dd HH:mm:ss" pattern.
            .Append("===執行時間==" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "=============" & vbCrLf)
            ' The SMTP block and the message block are each written only when their argument is
            ' not Nothing, so an entry can hold either one, both or neither.
            If parSmptSrv IsNot Nothing Then
                .Append("HostName=" & parSmptSrv.Host.ToString & vbCrLf)
                .Append("PortNo=" & parSmptSrv.Port.ToString & vbCrLf)
                .Append("EnableSSL=" & parSmptSrv.EnableSsl.ToString & vbCrLf)
                .Append("UseDefaultCredentials=" & parSmptSrv.UseDefaultCredentials.ToString & vbCrLf)
                .Append("Timeout=" & parSmptSrv.Timeout.ToString & vbCrLf)
                .Append("DeliveryMethod=" & parSmptSrv.DeliveryMethod.ToString & vbCrLf & vbCrLf)
            End If
            If parMailMessage IsNot Nothing Then
                ' Recipients use the ";"-separated "Name<address>" form from the
                ' MailAddressCollection overload of GetEMailAddr; the body and the attachments are
                ' not logged.
                .Append("收件人：" & GetEMailAddr(parMailMessage.To) & vbCrLf)
                .Append("副本：" & GetEMailAddr(parMailMessage.CC) & vbCrLf)
                .Append("密件副本：" & GetEMailAddr(parMailMessage.Bcc) & vbCrLf)
                .Append("主旨=" & parMailMessage.Subject & vbCrLf)
            End If
            .Append("==================================================" & vbCrLf & vbCrLf)
        End With
        Dim fs As System.IO.StreamWriter = Nothing
        Try
            If fleLogFile <> Nothing Then
                Try
                    ' The writer opens in append mode and creates the file when it is absent.
                    fs = New System.IO.StreamWriter(fleLogFile, True)
                Catch ex As Exception
                    If fs IsNot Nothing Then
                        fs.Close()
                        fs.Dispose()
                    End If
                    ' If opening fails, the file is deleted and opened once more; if that also
                    ' fails, the outer Catch takes over.
                    System.IO.File.Delete(fleLogFile)
                    fs = New System.IO.StreamWriter(fleLogFile, True)
                End Try
                fs.Write(sbrLog.ToString())
                fs.Close()
            End If
        Catch ex As Exception
            ' Any failure inside the Try is swallowed after the writer is closed, so it does not
            ' reach the caller. Errors from GetMailLogFilePath, which is called before the Try,
            ' are not caught here.
            If fs IsNot Nothing Then fs.Close()
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' 寫入郵件記錄檔
    ''' </summary>
    ''' <param name="parText">寫入郵件記錄檔內容</param>
    Public Shared Sub WriteLog(ByVal parText As String)
        ' Resolves the path, retries opening and handles errors as the MailMessage overload does,
        ' but the entry holds free text.
        Dim fleLogFile As String = GetMailLogFilePath()
        Dim fs As System.IO.StreamWriter = Nothing
        Try
            If fleLogFile <> Nothing Then
                Try
                    fs = New System.IO.StreamWriter(fleLogFile, True)
                Catch ex As Exception
                    If fs IsNot Nothing Then
                        fs.Close()
                        fs.Dispose()
                    End If
                    System.IO.File.Delete(fleLogFile)
                    fs = New System.IO.StreamWriter(fleLogFile, True)
                End Try
                ' The time here comes from DateTime.ToString in the current culture's format, not
                ' from the pattern used by the other overload.
                fs.Write("--執行時間--  " & DateTime.Now().ToString())
                fs.Write(vbCrLf)
                fs.Write(parText & vbCrLf)
                fs.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                fs.Close()
            End If
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
        Finally
        End Try
    End Sub

#End Region


End Class
