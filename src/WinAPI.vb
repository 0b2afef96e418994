Public Class WinAPI
    ' Starts the program named by a Windows command line. As Windows does with an unquoted path,
    ' each part up to a space is tried in turn as the program; the rest are its arguments.
    Public Shared Sub StartProgram(ByVal commandLine As String)
        Dim pos As Integer = commandLine.IndexOf(" "c)
        While pos <> -1
            If System.IO.File.Exists(commandLine.Substring(0, pos)) Then
                Process.Start(commandLine.Substring(0, pos), commandLine.Substring(pos + 1))
                Exit Sub
            End If
            pos = commandLine.IndexOf(" "c, pos + 1)
        End While
        Process.Start(commandLine)
    End Sub
End Class
