''' <summary>
''' Options that MailFun and MailHelper turn into MailMessage settings.
''' </summary>
Public Class EnumFun
    ''' <summary>
    ''' Numbered as the MailEncoding setting values that GetEMailContentEncoding reads.
    ''' </summary>
    Public Enum MailEncoding
        UTF8 = 0
        Big5 = 1
        Unicode = 2
        ASCII = 3
    End Enum
    ''' <summary>
    ''' Text is 0 and HTML is 1, so CBool of the value tells whether the body is HTML.
    ''' </summary>
    Public Enum BodyFormat
        Text = 0
        HTML = 1
    End Enum
End Class
