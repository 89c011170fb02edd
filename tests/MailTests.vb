Imports System.Net
Imports System.Net.Sockets
Imports LowLevel

' mySendMail sends to a real SMTP server, Debian's aiosmtpd (package python3-aiosmtpd), started here
' on a free loopback port; it stores each message it receives in a maildir.
Public Class MailTests
    <Fact>
    Public Sub SendMailDeliversSubjectBodyAndAttachment()
        ' With no recipient, SendMail must return EmailDestinatarioMancante.
        Assert.Equal(EnumSendMail.EmailDestinatarioMancante, New mySendMail With {.Email_Mittente = "device@example.com"}.SendMail())

        Dim name = "mail_" & Guid.NewGuid().ToString("N")
        Dim maildir = Path.Combine(Path.GetTempPath(), name)
        Dim attachment = Path.Combine(Path.GetTempPath(), name & ".txt")
        File.WriteAllText(attachment, "99002256DE,24,12,25,10,01,53,I,3")
        ' Port 0 lets the system pick a free port, which is then released for the SMTP server to
        ' bind.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' -n stops aiosmtpd from changing user, -l sets the listen address, and the Mailbox
        ' handler files each message in maildir.
        Dim server = Process.Start(New ProcessStartInfo("aiosmtpd", "-n -l 127.0.0.1:" & port & " -c aiosmtpd.handlers.Mailbox """ & maildir & """") With {.UseShellExecute = False})
        Try
            ' The server needs time to start, so connects are retried every 100 ms. The exception
            ' passes through once 30 seconds have gone or the server has exited.
            Dim deadline = Date.Now.AddSeconds(30)
            Do
                Try
                    Using New TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As SocketException When Date.Now < deadline AndAlso Not server.HasExited
                    Threading.Thread.Sleep(100)
                End Try
            Loop

            Dim mail As New mySendMail With {.Email_Destinatario = "office@example.com", .Email_Mittente = "device@example.com", .NomeDaVisualizzare = "Device NG00001",
                .OggettoMail = "Readings of NG00001", .TestoMail = "One reading attached.", .ServerSMTP = "127.0.0.1", .PortaSMTP = port}
            mail.Allegati.Add(attachment)
            Assert.Equal(EnumSendMail.InviataCorrettamente, mail.SendMail())

            ' The Mailbox handler files each delivered message under new; exactly one is expected.
            Dim message = File.ReadAllText(Directory.GetFiles(Path.Combine(maildir, "new")).Single())
            Assert.Contains("Subject: Readings of NG00001", message)
            Assert.Contains("One reading attached.", message)
            Assert.Contains(name & ".txt", message)
            ' The attachment must appear base64-encoded in the message, along with its file name.
            Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(attachment)), message)
        Finally
            ' The server is stopped and waited for before the maildir and attachment are deleted.
            server.Kill()
            server.WaitForExit()
            File.Delete(attachment)
            If Directory.Exists(maildir) Then Directory.Delete(maildir, True)
        End Try
    End Sub
End Class
