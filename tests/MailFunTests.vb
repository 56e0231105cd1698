<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Both this class and SendTests read and delete the same mail.log, and the assembly attribute
''' above turns off parallel test runs so they do not race on it.
''' </summary>
Public Class MailFunTests

    ''' <summary>The file that MailLogFile "~/mail.log" names: the current directory plus "\mail.log".</summary>
    Friend Shared ReadOnly Property LogPath As String
        Get
            ' This must match where MailFun writes its log, because tests delete and read this
            ' file directly.
            Return Directory.GetCurrentDirectory() & "\mail.log"
        End Get
    End Property

    Private Shared Function TempFile(ByVal content As String) As String
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, content)
        Return path
    End Function

    Private Shared Function ReadAll(ByVal att As Attachment) As String
        ' Rewinds to the start so that the whole content is read, wherever the stream's position
        ' was left.
        att.ContentStream.Position = 0
        Return New StreamReader(att.ContentStream).ReadToEnd()
    End Function

    <Fact>
    Public Sub SettingStringsBecomeOptions()
        ' "1" and "TRUE" map to HTML, but "yes" falls back to Text.
        Assert.Equal(BodyFormat.HTML, MailFun.GetEMailContentFormat("1"))
        Assert.Equal(BodyFormat.HTML, MailFun.GetEMailContentFormat("TRUE"))
        Assert.Equal(BodyFormat.Text, MailFun.GetEMailContentFormat("yes"))
        Assert.Equal(BodyFormat.HTML, MailFun.GetEMailContentFormat(True))
        Assert.Equal(BodyFormat.Text, MailFun.GetEMailContentFormat(False))
        Assert.Equal(MailEncoding.Unicode, MailFun.GetEMailContentEncoding("2"))
        ' "9" names no MailEncoding member and comes back as UTF8.
        Assert.Equal(MailEncoding.UTF8, MailFun.GetEMailContentEncoding("9"))
        ' Priority settings map as "1" to Low, "2" to High and "0" to Normal.
        Assert.Equal(MailPriority.Low, MailFun.GetEMailPriority("1"))
        Assert.Equal(MailPriority.High, MailFun.GetEMailPriority("2"))
        Assert.Equal(MailPriority.Normal, MailFun.GetEMailPriority("0"))
        ' Big5 resolves to the UTF8 encoding object.
        Assert.Equal(System.Text.Encoding.UTF8, MailFun.GetEncodingData(MailEncoding.Big5))
        Assert.Equal(System.Text.Encoding.ASCII, MailFun.GetEncodingData(MailEncoding.ASCII))
    End Sub

    <Fact>
    Public Sub AddressesAreParsedAndFormattedBack()
        ' Both ";" and "," separate addresses, a trailing ";" adds no empty entry, and
        ' "Name<addr>" supplies a display name.
        Dim addrs As List(Of MailAddress) = MailFun.GetEMailAddrs("Ann<ann@example.com>;bob@example.com,cy@example.com;")
        Assert.Equal({"ann@example.com", "bob@example.com", "cy@example.com"}, addrs.Select(Function(a) a.Address))
        Assert.Equal("Ann", addrs(0).DisplayName)
        Assert.Equal("Ann<ann@example.com>", MailFun.GetEMailAddr(addrs(0)))
        Assert.Equal("Ann<ann@example.com>;<bob@example.com>;<cy@example.com>", MailFun.GetEMailAddr(addrs))
        Dim collection As New MailAddressCollection From {addrs(0), addrs(1)}
        Assert.Equal("Ann<ann@example.com>;<bob@example.com>", MailFun.GetEMailAddr(collection))
        ' Nothing gives an empty list, while an invalid bracketed address throws; Assert.Throws
        ' requires exactly Exception, not a subtype.
        Assert.Empty(MailFun.GetEMailAddrs(Nothing))
        Assert.Throws(Of Exception)(Function() MailFun.GetEMailAddr("Ann<not an address>"))
    End Sub

    <Fact>
    Public Sub FilePathsBecomeAttachments()
        Dim first As String = TempFile("one"), second As String = TempFile("two")
        ' The trailing ";" is ignored again, and each attachment is named after its path's file
        ' name.
        Dim atts As List(Of Attachment) = MailFun.GetEMailAttachments(first & ";" & second & ";", False)
        Assert.Equal({System.IO.Path.GetFileName(first), System.IO.Path.GetFileName(second)}, atts.Select(Function(a) a.Name))
        Assert.Equal("two", ReadAll(atts(1)))
        Assert.Equal("attachment", atts(0).ContentDisposition.DispositionType)
        Dim inline As Attachment = MailFun.GetEMailAttachment(first, True)
        Assert.True(inline.ContentDisposition.Inline)
        Assert.Equal("inline", inline.ContentDisposition.DispositionType)
        ' A missing file throws instead of returning a shorter list.
        Assert.Throws(Of Exception)(Function() MailFun.GetEMailAttachments(first & ".missing", False))
    End Sub

    <Fact>
    Public Sub NamedPathKeepsTheGivenName()
        Dim path As String = TempFile("a,b")
        ' With "Name<path>", Name becomes the attachment name and path supplies the content, and
        ' the comma in the file's text is not treated as a separator.
        Dim att As Attachment = MailFun.GetEMailAttachments("Quarterly report.csv<" & path & ">", False).Single()
        Assert.Equal("Quarterly report.csv", att.Name)
        Assert.Equal("a,b", ReadAll(att))
        ' An empty name before "<" falls back to the path's file name.
        Assert.Equal(System.IO.Path.GetFileName(path), MailFun.GetEMailAttachment("<" & path & ">", False).Name)
    End Sub

    <Fact>
    Public Sub BytesAndTextBecomeAttachments()
        ' A blank name " " falls back to "AttachmentFile", and the extension gains a dot, so "pdf"
        ' gives "AttachmentFile.pdf".
        Dim fromBytes As Attachment = MailFun.GetEMailAttachments(System.Text.Encoding.UTF8.GetBytes("data"), " ", "pdf", False).Single()
        Assert.Equal("AttachmentFile.pdf", fromBytes.Name)
        Assert.Equal("data", ReadAll(fromBytes))
        Dim fromText As Attachment = MailFun.GetEMailAttachments("報價 text", "Note", " ", True).Single()
        ' A blank extension gives ".txt", and the next line shows that ".pdf", already dotted, is
        ' not doubled.
        Assert.Equal("Note.txt", fromText.Name)
        Assert.Equal("報價 text", ReadAll(fromText))
        Assert.Equal("Note.pdf", MailFun.GetEMailAttachment("x", "Note", ".pdf", False).Name)
    End Sub

    <Fact>
    Public Sub TableRowsBecomeAttachments()
        Dim table As New DataTable()
        table.Columns.Add("attContent", GetType(Byte()))
        table.Columns.Add("attNo")
        table.Columns.Add("attFileName")
        table.Columns.Add("attExtension")
        ' Names are built as attNo_attFileName.attExtension, so 7, Quote and pdf give
        ' "7_Quote.pdf". The DBNull row is skipped, so the table yields one attachment and that
        ' row alone yields none.
        table.Rows.Add(System.Text.Encoding.UTF8.GetBytes("quote"), "7", "Quote", "pdf")
        table.Rows.Add(DBNull.Value, "8", "Empty", "pdf")
        Dim att As Attachment = MailFun.GetEMailAttachments(table, False).Single()
        Assert.Equal("7_Quote.pdf", att.Name)
        Assert.Equal("quote", ReadAll(att))
        Assert.Equal("7_Quote.pdf", MailFun.GetEMailAttachments(table.Rows(0), False).Single().Name)
        Assert.Empty(MailFun.GetEMailAttachments(table.Rows(1), False))
    End Sub

    <Fact>
    Public Sub WriteLogTextAppendsAndStartsAnOversizedLogAnew()
        ' The test expects a log of 2048001 characters to be replaced rather than appended to, so
        ' none of the x's remain.
        File.WriteAllText(LogPath, New String("x"c, 2048001))
        MailFun.WriteLog("first entry")
        MailFun.WriteLog("second entry")
        Dim log As String = File.ReadAllText(LogPath)
        Assert.DoesNotContain("xxx", log)
        ' After the reset, entries are appended in call order.
        Assert.True(log.IndexOf("first entry") < log.IndexOf("second entry"))
    End Sub

    <Fact>
    Public Sub WriteLogMessageAloneWritesRecipientsAndSubject()
        ' Deleting first leaves only this entry in the log. A message logged without a client
        ' carries bracketed recipients and the "主旨=" subject, but no HostName= field.
        File.Delete(LogPath)
        Using message As New MailMessage("from@example.com", "to@example.com", "Log subject", "body")
            MailFun.WriteLog(message)
        End Using
        Dim log As String = File.ReadAllText(LogPath)
        Assert.Contains("<to@example.com>", log)
        Assert.Contains("主旨=Log subject", log)
        Assert.DoesNotContain("HostName=", log)
    End Sub
End Class
