''' <summary>
''' The SMTP client secommon.SendEmailMessage sends with (host, port, timeout, credentials, SSL).
''' </summary>
Public Class SmtpClientEx
    Inherits System.Net.Mail.SmtpClient
End Class
