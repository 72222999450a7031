' Stand-in for the SMTP server that PnEmail sends to: not part of the product. It listens on
' 127.0.0.1:25, requires a login over the plain connection, accepts only the account and password
' it was started with, and writes each message it accepts as one .eml file into MAILDIR.
' Usage: SmtpStub ACCOUNT PASSWORD MAILDIR
Imports System.Buffers
Imports System.IO
Imports System.Net
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.ComponentModel
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

Module Program
    Private MailDir As String

    Private Class FileMessageStore
        Inherits MessageStore

        Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
            Dim path As String = System.IO.Path.Combine(MailDir, Guid.NewGuid().ToString("N") & ".eml")
            File.WriteAllBytes(path, buffer.ToArray())
            Console.WriteLine("received " & path)
            Return Task.FromResult(SmtpResponse.Ok)
        End Function
    End Class

    Sub Main(args As String())
        Dim account As String = args(0), password As String = args(1)
        MailDir = args(2)
        Directory.CreateDirectory(MailDir)
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, 25)).AuthenticationRequired(True).AllowUnsecureAuthentication(True)).Build()
        Dim services As New ServiceProvider()
        services.Add(New FileMessageStore())
        services.Add(New DelegatingUserAuthenticator(Function(user As String, pass As String) user = account AndAlso pass = password))
        Dim server As New SmtpServer.SmtpServer(options, services)
        Dim running = server.StartAsync(CancellationToken.None)
        Console.WriteLine("listening on 127.0.0.1:25")
        running.Wait()
    End Sub
End Module
