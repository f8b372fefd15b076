' STAND-IN, not the real server: a small SMTP server replacing the mail server that AlneTor sends
' through. It listens on 127.0.0.1:587, offers STARTTLS (SslStream on a certificate for localhost)
' and AUTH LOGIN, accepts any login, and writes each message it receives, with its envelope
' recipients, to a file in the mail folder.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class SmtpStandIn
    Private Shared certificate As X509Certificate2
    Private Shared mailDir As String
    Private Shared count As Integer

    Public Shared Sub Start(folder As String, pfxPath As String, port As Integer)
        mailDir = folder
        Directory.CreateDirectory(folder)
        certificate = New X509Certificate2(pfxPath, "")
        Listen(port, AddressOf Serve)
    End Sub

    Private Shared Sub Serve(client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim secure As Boolean = False
        Dim recipients As New List(Of String)
        Dim from As String = ""
        Try
            Using client
                writer.WriteLine("220 localhost SMTP stand-in ready")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO", "HELO"
                            If secure Then
                                writer.WriteLine("250-localhost" & vbCrLf & "250 AUTH LOGIN")
                            Else
                                writer.WriteLine("250-localhost" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN")
                            End If
                        Case "STARTTLS"
                            writer.WriteLine("220 Ready to start TLS")
                            Dim ssl As New SslStream(stream, False)
                            ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                            stream = ssl
                            reader = New StreamReader(stream, Encoding.ASCII)
                            writer = New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                            secure = True
                        ' Any mechanism named after AUTH is handled like LOGIN. It sends a
                        ' username prompt unless the command already carries a value, then a
                        ' password prompt, and ignores both answers. A real server runs the
                        ' mechanism it is given and checks the credentials.
                        Case "AUTH"
                            If line.Split(" "c).Length < 3 Then
                                writer.WriteLine("334 VXNlcm5hbWU6")
                                reader.ReadLine()
                            End If
                            writer.WriteLine("334 UGFzc3dvcmQ6")
                            reader.ReadLine()
                            writer.WriteLine("235 Authentication successful")
                        Case "MAIL"
                            from = line.Substring(line.IndexOf(":"c) + 1).Trim()
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim().Trim("<"c, ">"c))
                            writer.WriteLine("250 OK")
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim message As New StringBuilder
                            Do
                                Dim dataLine As String = reader.ReadLine()
                                If dataLine Is Nothing OrElse dataLine = "." Then Exit Do
                                message.Append(If(dataLine.StartsWith(".."), dataLine.Substring(1), dataLine)).Append(vbCrLf)
                            Loop
                            Dim n As Integer = Interlocked.Increment(count)
                            File.WriteAllText(Path.Combine(mailDir, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & n & ".eml"),
                                              "X-Envelope-From: " & from & vbCrLf & "X-Envelope-To: " & String.Join(", ", recipients) & vbCrLf & message.ToString())
                            writer.WriteLine("250 OK: queued")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        ' RSET only answers 250 here and keeps the sender and recipients already
                        ' given, whereas SMTP requires RSET to discard them.
                        Case "RSET", "NOOP"
                            writer.WriteLine("250 OK")
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As IOException
        Catch ex As AuthenticationException
            Console.Error.WriteLine("SMTP stand-in: TLS failed: " & ex.Message)
        End Try
    End Sub
End Class
