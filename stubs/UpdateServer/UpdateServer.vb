' Stands in for the vendor's web server: https://<server>/Downloads/Versions.txt,
' https://<server>/Downloads/scripts/basicdownload.php?prod=MT940&Upd=<name> and http://<server>/buynow.html,
' served on this machine (the server names point here through hosts entries made by setup.sh).
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>
''' Main reads two file paths, a .pfx certificate opened with an empty password, and optional HTTPS
''' and HTTP ports (443 and 80 by default), then listens on loopback only. It sets the three module
''' fields before either listener starts, so the pool threads only ever read them. HTTP connections
''' are accepted on a background thread and HTTPS ones on the main thread, whose endless loop keeps
''' the process alive. Each connection gets one response on the thread pool and is then closed.
''' Answer uses TLS 1.2 for HTTPS and reads the request line, then skips the headers. HTTPS serves
''' Versions.txt and, when the query holds prod=MT940, the installer. HTTP serves the buynow page,
''' and any other request gets 404.
''' </summary>
Module UpdateServer

    Private versionsPath As String
    Private installerPath As String
    Private certificate As X509Certificate2

    ''' <summary>
    ''' UpdateServer.exe Versions.txt installer server.pfx [https port] [http port]
    ''' Serves the given Versions.txt and installer over HTTPS and buynow.html over HTTP until killed.
    ''' </summary>
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono UpdateServer.exe <Versions.txt> <installer> <server.pfx> [https port] [http port]")
            Environment.Exit(2)
        End If
        versionsPath = Path.GetFullPath(args(0))
        installerPath = Path.GetFullPath(args(1))
        certificate = New X509Certificate2(args(2), String.Empty)
        Dim httpsPort As Integer = If(args.Length > 3, Integer.Parse(args(3)), 443)
        Dim httpPort As Integer = If(args.Length > 4, Integer.Parse(args(4)), 80)

        Dim httpsListener As New TcpListener(IPAddress.Loopback, httpsPort)
        Dim httpListener As New TcpListener(IPAddress.Loopback, httpPort)
        httpsListener.Start()
        httpListener.Start()
        Console.WriteLine($"UpdateServer: https port {httpsPort}, http port {httpPort}")

        Dim httpThread As New Thread(Sub() Accept(httpListener, False)) With {.IsBackground = True}
        httpThread.Start()
        Accept(httpsListener, True)
    End Sub

    ''' <summary>Accepts connections for ever, each one answered on the thread pool.</summary>
    Private Sub Accept(listener As TcpListener, secure As Boolean)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Answer(client, secure))
        Loop
    End Sub

    ''' <summary>Reads one GET request from the connection and writes the response.</summary>
    Private Sub Answer(client As TcpClient, secure As Boolean)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                If secure Then
                    Dim ssl As New SslStream(stream, False)
                    ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                    stream = ssl
                End If
                Using stream
                    Dim requestLine As String = ReadLine(stream)
                    Do While ReadLine(stream).Length > 0
                    Loop

                    Dim parts As String() = requestLine.Split(" "c)
                    Dim target As String = If(parts.Length > 1, parts(1), String.Empty)
                    Dim urlPath As String = target.Split("?"c)(0)
                    Dim query As String = If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), String.Empty)

                    Dim status As String = "404 Not Found"
                    Dim contentType As String = "text/plain"
                    Dim body As Byte() = Encoding.ASCII.GetBytes("Not found.")
                    If parts(0) = "GET" Then
                        If secure AndAlso urlPath = "/Downloads/Versions.txt" Then
                            status = "200 OK"
                            body = File.ReadAllBytes(versionsPath)
                        ElseIf secure AndAlso urlPath = "/Downloads/scripts/basicdownload.php" AndAlso
                            Array.IndexOf(query.Split("&"c), "prod=MT940") >= 0 Then
                            status = "200 OK"
                            contentType = "application/octet-stream"
                            body = File.ReadAllBytes(installerPath)
                        ElseIf Not secure AndAlso urlPath = "/buynow.html" Then
                            status = "200 OK"
                            contentType = "text/html"
                            body = Encoding.ASCII.GetBytes("<html><head><title>Buy now</title></head><body><h1>Buy now</h1></body></html>")
                        End If
                    End If

                    Dim head As String = $"HTTP/1.1 {status}{vbCrLf}Content-Type: {contentType}{vbCrLf}" &
                        $"Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}"
                    stream.Write(Encoding.ASCII.GetBytes(head), 0, head.Length)
                    stream.Write(body, 0, body.Length)
                    stream.Flush()
                    Console.WriteLine($"{DateTime.Now:s} {If(secure, "https", "http")} {requestLine} -> {status}")
                End Using
            End Using
        Catch ex As IOException
            Console.Error.WriteLine($"{DateTime.Now:s} {If(secure, "https", "http")} ERR: {ex.Message}")
        Catch ex As AuthenticationException
            Console.Error.WriteLine($"{DateTime.Now:s} {If(secure, "https", "http")} ERR: {ex.Message}")
        Catch ex As SocketException
            Console.Error.WriteLine($"{DateTime.Now:s} {If(secure, "https", "http")} ERR: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Reads one CRLF-ended header line byte by byte, so that nothing after the headers is consumed.</summary>
    Private Function ReadLine(stream As Stream) As String
        Dim line As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then
                If line.Length = 0 Then Throw New IOException("Connection closed before the request ended.")
                Exit Do
            End If
            If b = 10 Then Exit Do
            If b <> 13 Then line.Append(ChrW(b))
        Loop
        Return line.ToString()
    End Function

End Module
