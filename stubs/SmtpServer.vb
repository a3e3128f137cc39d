' Stand-in for the mail server (smtp.gmail.com can't be had here): a small SMTP server that offers STARTTLS
' with the certificate for localhost that make-cert writes, takes AUTH LOGIN or PLAIN, and writes each
' message that it is given, whole, into a folder as an .eml file.
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Public Class SmtpServer
    Private ReadOnly folder As String
    Private ReadOnly certificate As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "")

    Public Sub New(mailFolder As String)
        folder = mailFolder
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Serve(s As Stream)
        Dim reader As New StreamReader(s)
        Dim writer As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
        writer.WriteLine("220 localhost stand-in ready")
        Do
            Dim line = reader.ReadLine()
            If line Is Nothing Then Return
            Dim words = line.Split(" "c)
            Select Case words(0).ToUpper()
                Case "EHLO", "HELO"
                    writer.WriteLine("250-localhost" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN PLAIN")
                Case "STARTTLS"
                    writer.WriteLine("220 Go ahead")
                    Dim tls As New SslStream(s)
                    tls.AuthenticateAsServer(certificate, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                    reader = New StreamReader(tls)
                    writer = New StreamWriter(tls) With {.AutoFlush = True, .NewLine = vbCrLf}
                Case "AUTH" ' LOGIN asks for user and password, PLAIN for both at once, unless given on the line
                    For i = words.Length To If(words(1).ToUpper() = "LOGIN", 3, 2)
                        writer.WriteLine("334 ")
                        reader.ReadLine()
                    Next
                    writer.WriteLine("235 Authenticated")
                Case "DATA"
                    writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim message As New StringBuilder()
                    line = reader.ReadLine()
                    While line <> "."
                        message.Append(If(line.StartsWith(".."), line.Substring(1), line)).Append(vbCrLf)
                        line = reader.ReadLine()
                    End While
                    File.WriteAllText(Path.Combine(folder, Guid.NewGuid().ToString() & ".eml"), message.ToString())
                    writer.WriteLine("250 Queued")
                Case "QUIT"
                    writer.WriteLine("221 Bye")
                    Return
                Case Else ' MAIL, RCPT, RSET, NOOP
                    writer.WriteLine("250 OK")
            End Select
        Loop
    End Sub
End Class
