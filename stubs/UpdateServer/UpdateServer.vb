' Stand-in for the update server: UpdateServer.exe PORT FOLDER answers download.php on 127.0.0.1:PORT,
' which the service reaches through http_proxy. In FOLDER, NAME.txt publishes the version of NAME
' and NAME-VERSION.exe is its installer: ?version=NAME answers the version, ?file=NAME the installer;
' an unknown NAME gets 404. (Mono's HttpListener takes a proxy's requests only when bound to every
' address, so this one reads the request itself on a loopback TcpListener.)
Module UpdateServer
    Sub Main(ByVal args() As String)
        Dim folder As String = args(1)
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Update server stand-in on 127.0.0.1:" & args(0) & ", publishing " & folder)
        While True
            Using client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                Dim stream As System.IO.Stream = client.GetStream()
                Dim reader As New System.IO.StreamReader(stream, System.Text.Encoding.ASCII)
                ' A proxy's request line: GET http://host/download.php?version=NAME HTTP/1.1
                Dim target As New Uri(New Uri("http://127.0.0.1/"), reader.ReadLine().Split(" "c)(1))
                While reader.ReadLine() <> ""
                End While
                Dim query As New Dictionary(Of String, String)
                For Each pair As String In target.Query.TrimStart("?"c).Split("&"c)
                    Dim parts() As String = pair.Split("="c)
                    If parts.Length = 2 Then query(parts(0)) = Uri.UnescapeDataString(parts(1))
                Next
                Dim name As String = If(query.ContainsKey("version"), query("version"), If(query.ContainsKey("file"), query("file"), ""))
                Dim versionFile As String = System.IO.Path.Combine(folder, name & ".txt")
                Dim body() As Byte = Nothing
                If name <> "" AndAlso System.IO.File.Exists(versionFile) Then
                    Dim version As String = System.IO.File.ReadAllText(versionFile).Trim()
                    Dim installer As String = System.IO.Path.Combine(folder, name & "-" & version & ".exe")
                    If query.ContainsKey("version") Then
                        body = System.Text.Encoding.UTF8.GetBytes(version)
                    ElseIf System.IO.File.Exists(installer) Then
                        body = System.IO.File.ReadAllBytes(installer)
                    End If
                End If
                Dim head As String = If(body Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf & _
                    "Content-Length: " & If(body Is Nothing, 0, body.Length) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                stream.Write(System.Text.Encoding.ASCII.GetBytes(head), 0, head.Length)
                If body IsNot Nothing Then stream.Write(body, 0, body.Length)
            End Using
        End While
    End Sub
End Module
