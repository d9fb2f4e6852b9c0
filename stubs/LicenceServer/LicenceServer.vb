' Stand-in for the licence server that 005_mint's reg asks (regit.aspx). It refuses every serial:
' each request over HTTPS is answered FAIL, and never OK.
' Start: mono LicenceServer.exe PORT CERTIFICATE.pfx   (on 127.0.0.1; the .pfx has no password)
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module LicenceServer

    Sub Main(ByVal args() As String)
        Dim certificate As New X509Certificate2(args(1), "")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Licence server stand-in on https://127.0.0.1:" & args(0) & "/")
        While True
            Using client As TcpClient = listener.AcceptTcpClient(), tls As New SslStream(client.GetStream())
                Try
                    tls.AuthenticateAsServer(certificate)
                    Dim reader As New StreamReader(tls, Encoding.ASCII)
                    Do
                    Loop Until String.IsNullOrEmpty(reader.ReadLine())
                    Dim reply As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 4" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "FAIL")
                    tls.Write(reply)
                Catch ex As IOException
                Catch ex As System.Security.Authentication.AuthenticationException
                End Try
            End Using
        End While
    End Sub

End Module
