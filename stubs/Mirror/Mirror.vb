' Stand-in for the download mirror (download.appxmirror.example:2082), which can't be had here.
' It serves the files of its data folder by the "path" query parameter, on 127.0.0.1 only. The
' program reaches it through the http_proxy setting, so requests come in proxy form:
' GET http://download.appxmirror.example:2082/?path=valvatro_compatible_appx%2Fversions.txt HTTP/1.1
' Usage: Mirror.exe PORT, serving the folder data/ beside the program.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Mirror
    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Dim data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Mirror serving " & data & " on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client, data))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, data As String)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine = reader.ReadLine()
            Do Until String.IsNullOrEmpty(reader.ReadLine())
            Loop
            Dim target = requestLine.Split(" "c)(1)
            Dim file As String = Nothing
            For Each pair In target.Substring(target.IndexOf("?"c) + 1).Split("&"c)
                If pair.StartsWith("path=") Then file = Path.Combine(data, Uri.UnescapeDataString(pair.Substring(5)))
            Next
            Dim status = "404 Not Found"
            Dim body As Byte() = {}
            If file IsNot Nothing AndAlso IO.File.Exists(file) Then
                status = "200 OK"
                body = IO.File.ReadAllBytes(file)
            End If
            Console.WriteLine(requestLine & " -> " & status)
            Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub
End Module
