' Stands in for the program's web site, http://dynatrax.registration.example/, which can't be
' reached here: its registration server and the files that the update checks fetch. It is an
' HTTP proxy on 127.0.0.1 (the program reaches it through http_proxy) that answers for any host:
' the registration path always refuses; any other path is answered with the file of that path
' under the folder given, "<file>.md5" with the md5 of <file> computed, else 404.
' Usage: WebStandIn.exe <folder> [port]; it prints the port it listens on (0: any free port),
' then the target of each request.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Module WebStandIn
    Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 0))
        listener.Start()
        Console.WriteLine(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                Console.WriteLine(target)
                Do While reader.ReadLine() <> ""
                Loop
                Dim name As String = Path.Combine(args(0), Uri.UnescapeDataString(New Uri(New Uri("http://localhost/"), target).AbsolutePath).TrimStart("/"c))
                Dim status As String = "200 OK"
                Dim body As Byte()
                If target.Contains("/register/index.php") Then
                    body = Encoding.ASCII.GetBytes("REFUSED" & vbCrLf)
                ElseIf File.Exists(name) Then
                    body = File.ReadAllBytes(name)
                ElseIf name.EndsWith(".md5") AndAlso File.Exists(name.Substring(0, name.Length - 4)) Then
                    Using m As MD5 = MD5.Create()
                        body = Encoding.ASCII.GetBytes(BitConverter.ToString(m.ComputeHash(File.ReadAllBytes(name.Substring(0, name.Length - 4)))).Replace("-", "").ToLower & vbCrLf)
                    End Using
                Else
                    status = "404 Not Found"
                    body = Encoding.ASCII.GetBytes("Not found" & vbCrLf)
                End If
                Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub
End Module
