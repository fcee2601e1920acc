'Stand-in for the maker's update server: serves the files of a folder over HTTP on 127.0.0.1, by the request's path,
'whether the request line holds a path or, as through a proxy, a whole URL. Usage: UpdateServer.exe <folder> <port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module UpdateServer
    Private root As String

    Sub Main(ByVal args As String())
        root = Path.GetFullPath(args(0))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("Serving " & root & " on 127.0.0.1:" & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine As String = reader.ReadLine()
            If requestLine Is Nothing Then Return
            Dim target As String = requestLine.Split(" "c)(1)
            Do While reader.ReadLine() <> ""
            Loop
            Dim urlPath As String = If(target.StartsWith("/"), target, New Uri(target).AbsolutePath)
            Dim file As String = Path.Combine(root, Uri.UnescapeDataString(urlPath.Split("?"c)(0)).TrimStart("/"c))
            Dim found As Boolean = IO.File.Exists(file)
            Dim body As Byte() = If(found, IO.File.ReadAllBytes(file), New Byte() {})
            Dim status As String = If(found, "200 OK", "404 Not Found")
            Console.WriteLine(status & " " & target)
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub
End Module
