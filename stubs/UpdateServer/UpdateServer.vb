' A stand-in for jalvedor's update server (www.tonekey.example), which is not to be had here. It
' serves one release that the user gives it: the version API, the download link (a 302 to the
' zip) and the zip itself. jalvedor reaches it as its http_proxy: plain requests come with their
' whole address, https ones through CONNECT, answered with TLS and the certificate given.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Module UpdateServer
    Private ver, upver, info, zipPath As String
    Private certificate As X509Certificate2

    Sub Main(args As String())
        If args.Length <> 6 Then
            Console.Error.WriteLine("usage: UpdateServer.exe PORT CERT.pfx VER UPVER INFO ZIP")
            Environment.Exit(2)
        End If
        certificate = New X509Certificate2(args(1), "")
        ver = args(2)
        upver = args(3)
        info = args(4)
        zipPath = args(5)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head As String() = ReadHead(stream)
                Dim scheme As String = "http"
                If head(0).StartsWith("CONNECT ") Then
                    Send(stream, "200 Connection established", "", New Byte() {})
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(certificate)
                    stream = tls
                    head = ReadHead(stream)
                    scheme = "https"
                End If
                ' Kept alive: the client may send its next request on the same connection.
                Do While head IsNot Nothing
                    Answer(stream, head, scheme)
                    stream.Flush()
                    head = ReadHead(stream)
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
        End Try
    End Sub

    ' The request line and headers, up to the blank line; Nothing when the client has closed.
    Private Function ReadHead(stream As Stream) As String()
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 AndAlso bytes.Count = 0 Then Return Nothing
            If b < 0 Then Throw New IOException("connection closed")
            bytes.Add(CByte(b))
        Loop Until bytes.Count >= 4 AndAlso bytes(bytes.Count - 1) = 10 AndAlso bytes(bytes.Count - 3) = 10
        Return Encoding.UTF8.GetString(bytes.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub Answer(stream As Stream, head As String(), scheme As String)
        Dim target As String = head(0).Split(" "c)(1)
        Dim host As String = head.First(Function(h) h.StartsWith("Host:", StringComparison.OrdinalIgnoreCase)).Substring(5).Trim()
        If Not target.StartsWith("/") Then target = New Uri(target).PathAndQuery
        Console.WriteLine(scheme & " " & host & " " & head(0).Split(" "c)(0) & " " & target)
        Dim site As String = scheme & "://" & host
        If target.StartsWith("/api/pcver/") Then
            Dim release = New With {.hlupdate = New With {ver, upver, info, .downurl = site & "/download/"}}
            Send(stream, "200 OK", "Content-Type: application/json" & vbCrLf, Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(release)))
        ElseIf target = "/download/" Then
            Send(stream, "302 Found", "Location: " & site & "/files/" & Path.GetFileName(zipPath) & vbCrLf, New Byte() {})
        ElseIf target = "/files/" & Path.GetFileName(zipPath) Then
            Send(stream, "200 OK", "Content-Type: application/zip" & vbCrLf, File.ReadAllBytes(zipPath))
        Else
            Send(stream, "404 Not Found", "", New Byte() {})
        End If
    End Sub

    Private Sub Send(stream As Stream, status As String, headers As String, body As Byte())
        If Not status.StartsWith("200 Connection") Then headers &= "Content-Length: " & body.Length & vbCrLf
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & headers & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub
End Module
