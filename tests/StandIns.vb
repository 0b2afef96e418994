Imports System.IO
Imports System.Net
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The service as the host drives it.
Public Class TestService
    Inherits Service

    Public Sub HostStart()
        OnStart(New String() {})
    End Sub

    Public Sub HostStop()
        ' OnStop aborts the pipe thread: give it time to close the last connection and wait for the
        ' next, or the aborted pipe stays open and the next start in this process can't create it.
        Threading.Thread.Sleep(200)
        OnStop()
    End Sub

    Public Function Field(ByVal name As String) As Object
        Return GetType(Service).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me)
    End Function
End Class

' APPDATA in a temporary folder, and the update server stand-in on a loopback port as the proxy.
Public Class StandIns
    Implements IDisposable

    Public ReadOnly AppData As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly published As String = Path.Combine(AppData, "published")
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(published)
        Environment.SetEnvironmentVariable("APPDATA", AppData)
        Dim port As Integer = FreePort()
        Dim start As New ProcessStartInfo("mono", "UpdateServer.exe " & port & " """ & published & """")
        start.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        server = Process.Start(start)
        server.StandardOutput.ReadLine() ' listening
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Publish(ByVal version As String, ByVal installer() As Byte)
        File.WriteAllText(Path.Combine(published, "SFRT.txt"), version)
        If installer IsNot Nothing Then File.WriteAllBytes(Path.Combine(published, "SFRT-" & version & ".exe"), installer)
    End Sub

    Public Function Installer(ByVal version As String) As String
        Return Path.Combine(AppData, "Lakeview Tools Software", "GALRAREL-" & version & "-Setup-Full.exe")
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        Directory.Delete(AppData, True)
    End Sub
End Class
