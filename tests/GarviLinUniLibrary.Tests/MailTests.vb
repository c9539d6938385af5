Imports System.Net

''' <summary>The local mail server (mailserver.py), started for the mail tests and stopped after them.</summary>
Public Class MailServer
    Implements IDisposable
    ''' <summary>
    ''' The fixed port is what Mailer connects to. Folder is a fresh temp folder, handed to the
    ''' script, where cert.pem and the maildir are read from.
    ''' </summary>
    Public Const Port As Integer = 18725
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly mProcess As Process

    Public Sub New()
        ' The script gets the port, the folder and one account, the same user name and password
        ' that Mailer("Secret#1") logs in with.
        mProcess = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Join(" ", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mailserver.py"), Port, Folder, "mailer", "Secret#1")) With {.UseShellExecute = False})
        Dim waited = Stopwatch.StartNew()
        ' A TCP connect is tried every 200 ms until one succeeds or 20 s pass, and the code goes
        ' on either way.
        While waited.ElapsedMilliseconds < 20000
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit While
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        End While
        ' Only the certificate this server made is accepted.
        Dim hash = New System.Security.Cryptography.X509Certificates.X509Certificate2(IO.Path.Combine(Folder, "cert.pem")).GetCertHashString()
        ' The callback is process-wide, so it governs every TLS connection the tests make,
        ' including PushNotification's; Dispose clears it again.
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) cert.GetCertHashString() = hash
    End Sub

    ''' <summary>The mails delivered so far, as raw text.</summary>
    Public Function Delivered() As String()
        Dim newMail = IO.Path.Combine(Folder, "maildir", "new")
        ' Delivered mail lands in maildir/new; before the first delivery that folder may not
        ' exist, which gives an empty array.
        Return If(IO.Directory.Exists(newMail), IO.Directory.GetFiles(newMail).Select(Function(f) IO.File.ReadAllText(f)).ToArray(), {})
    End Function

    ''' <summary>The text of a delivered mail's base64 body.</summary>
    Public Shared Function Body(ByVal mail As String) As String
        ' The body is everything after the first blank line, read as one base64 block, so this
        ' fits only single-part mails with a base64 body.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbLf & vbLf)).Trim()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        mProcess.Kill()
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit build one MailServer for the whole class and dispose it after the last
''' test. Mail therefore piles up across tests, so each test finds its own mail by subject or
''' recipient, or compares counts.
''' </summary>
Public Class MailTests
    Implements IClassFixture(Of MailServer)
    Private ReadOnly mServer As MailServer

    Public Sub New(ByVal server As MailServer)
        mServer = server
    End Sub

    Private Function Mailer(ByVal password As String) As PushNotification
        Return New PushNotification("127.0.0.1", MailServer.Port.ToString(), "mailer", password)
    End Function

    <Fact>
    Public Sub SendEmailDeliversToEveryRecipient()
        ' Recipients are separated by both a comma and a semicolon, with a trailing separator, yet
        ' the mail shows just the two addresses.
        Assert.True(Mailer("Secret#1").SendEmail("dao.tao@x.example", "a@x.example, b@x.example;", "Lich thi HK1", "<b>Lịch thi</b> đã có"))
        Dim mail = mServer.Delivered().Single(Function(m) m.Contains("Lich thi HK1"))
        Assert.Contains("X-RcptTo: a@x.example, b@x.example", mail)
        Assert.Contains("Content-Type: text/html", mail)
        Assert.Equal("<b>Lịch thi</b> đã có", MailServer.Body(mail))
    End Sub

    <Fact>
    Public Sub SendEmailFailsOnWrongCredentials()
        ' Counting before and after shows that a failed login delivers nothing, and SendEmail
        ' reports the failure as False rather than throwing.
        Dim before = mServer.Delivered().Length
        Assert.False(Mailer("wrong").SendEmail("dao.tao@x.example", "a@x.example", "Sai mat khau", "x"))
        Assert.Equal(before, mServer.Delivered().Length)
    End Sub

    <Fact>
    Public Sub SendEmailToUserSendsTheAccount()
        Mailer("Secret#1").SendEmailToUser("Nguyễn Văn An", "an@x.example", "an.nv", "Mk@123")
        Dim mail = mServer.Delivered().Single(Function(m) m.Contains("X-RcptTo: an@x.example"))
        ' No sender is passed in, so this From address comes from SendEmailToUser itself.
        Assert.Contains("From: admin@mail.example", mail)
        Dim text = MailServer.Body(mail)
        Assert.Contains("Chào A/C Nguyễn Văn An", text)
        Assert.Contains("Tên đăng nhập: an.nv Mật khẩu: Mk@123", text)
    End Sub
End Class
