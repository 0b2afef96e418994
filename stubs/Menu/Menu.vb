' Stand-in for the menu program: the service starts it with /servicestart, and it is the client
' of the pipe PelvaNex-OSInfo. Each other argument is a command sent on a connection of its own.
Public Module Menu
    Sub Main(ByVal args() As String)
        For Each command As String In args
            If command = "/servicestart" Then
                Console.WriteLine("Reboot-To Menu: started by the service with /servicestart")
            Else
                Console.WriteLine(String.Join(Environment.NewLine, Ask("Welcome", command)))
            End If
        Next
    End Sub

    ' On one connection: reads the greeting, writes first (the welcome line comes back for Welcome),
    ' writes the command and reads the reply. Returns what the server wrote.
    Public Function Ask(ByVal first As String, ByVal command As String) As List(Of String)
        Do
            Using pipe As New System.IO.Pipes.NamedPipeClientStream(".", "PelvaNex-OSInfo", System.IO.Pipes.PipeDirection.InOut)
                pipe.Connect(10000)
                Dim client As New DorleZa.StreamString(pipe)
                Dim lines As New List(Of String)
                Try
                    lines.Add(client.ReadString())
                Catch ex As System.IO.IOException
                    Continue Do ' under Mono: reached the listener the server was closing; connect again
                End Try
                client.WriteString(first)
                If first = "Welcome" Then lines.Add(client.ReadString())
                client.WriteString(command)
                lines.Add(client.ReadString())
                pipe.ReadByte() ' returns when the server has closed this connection
                Return lines
            End Using
        Loop
    End Function
End Module
