Imports System.IO
Imports System.Net
Imports Xunit

' The service running, with a client on its pipe.
Public Class RunningService
    Inherits StandIns

    Private ReadOnly service As New TestService

    Public Sub New()
        service.HostStart()
    End Sub

    Public Overrides Sub Dispose()
        service.HostStop()
        MyBase.Dispose()
    End Sub
End Class

''' <summary>
''' One RunningService is shared by all these tests through IClassFixture, so the service and its
''' pipe start once and stop after the last test; each test must leave the service still serving.
''' </summary>
Public Class PipeTests
    Implements IClassFixture(Of RunningService)

    Private ReadOnly running As RunningService

    Public Sub New(ByVal running As RunningService)
        Me.running = running
    End Sub

    <Fact>
    Public Sub GreetsAndAnswersAnUnknownCommand()
        ' The greeting names the pipe, the welcome line comes back only because Welcome was
        ' written first, and an unknown command is answered with Invalid Command.
        Assert.Equal(New String() {"PelvaNex-OSInfo", "Welcome to the Lakeview Tools Reboot-To service", "Invalid Command"}, Menu.Ask("Welcome", "NoSuchCommand"))
    End Sub

    <Fact>
    Public Sub SkipsTheWelcomeLineForAClientThatDoesNotWriteWelcome()
        Assert.Equal(New String() {"PelvaNex-OSInfo", "Invalid Command"}, Menu.Ask("Hello", "NoSuchCommand"))
    End Sub

    <Fact>
    Public Sub AnswersOSInfoFromWMI()
        ' Boot time is read from /proc/stat the same way the Management stub reads it, so the
        ' expected text matches the LastBootUpTime the service was given, in local time.
        Dim bootSeconds As Long = Long.Parse(File.ReadAllLines("/proc/stat").First(Function(l) l.StartsWith("btime ")).Substring(6))
        Dim boot As DateTime = DateTimeOffset.FromUnixTimeSeconds(bootSeconds).ToLocalTime().DateTime
        Dim osInfo As String = Menu.Ask("Welcome", "QueryOSInfo").Last
        ' The expected uptime is measured against INFO.localDateTime, which the last assert
        ' requires to lie within the past minute.
        Dim sinceBoot As TimeSpan = INFO.localDateTime - boot
        Assert.Contains(" = Last Boot Up Time;" & boot.ToString() & " = ", osInfo)
        Assert.Contains(" = Time Since Last Boot (day:hour:minute);" & sinceBoot.Days & ":" & sinceBoot.Hours & ":" & sinceBoot.Minutes, osInfo)
        Assert.InRange(INFO.localDateTime, DateTime.Now.AddMinutes(-1), DateTime.Now)
    End Sub

    <Fact>
    Public Sub KeepsServingAfterAClientLeavesBeforeItsCommand()
        ' The client reads only the greeting and leaves without writing; the last assert then
        ' checks that the next client is still answered.
        Dim greeting As String = Nothing
        Do While greeting Is Nothing ' under Mono a connection can reach the listener being closed: connect again
            Using pipe As New Pipes.NamedPipeClientStream(".", "PelvaNex-OSInfo", Pipes.PipeDirection.InOut)
                pipe.Connect(10000)
                Try
                    greeting = New StreamString(pipe).ReadString()
                Catch ex As IOException
                End Try
            End Using
        Loop
        Assert.Equal("PelvaNex-OSInfo", greeting)
        Assert.Equal("Invalid Command", Menu.Ask("Welcome", "NoSuchCommand").Last)
    End Sub

    <Theory>
    <InlineData("2.5.0b", "2.5.0B")>
    <InlineData("3.2/beta", "error")> ' names no file in the installer's folder
    Public Sub AnswersThePublishedVersionUpperCased(ByVal published As String, ByVal answer As String)
        ' With Nothing as installer only SFRT.txt is written, so the reply depends on the version
        ' text alone, as 2.5.0b answered as 2.5.0B.
        running.Publish(published, Nothing)
        Assert.Equal(answer, Menu.Ask("Welcome", "QuerySoftwareUpdate").Last)
    End Sub

    <Fact>
    Public Sub AnswersErrorWhenTheUpdateServerIsDown()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        ' A port just freed, with no listener, makes every proxied request fail to connect; the
        ' old proxy is restored in Finally so later tests reach the update server again.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & StandIns.FreePort())
        Try
            Assert.Equal("error", Menu.Ask("Welcome", "QuerySoftwareUpdate").Last)
            Assert.Equal("error", Menu.Ask("Welcome", "DownloadNewerVersion").Last)
        Finally
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsTheNewerVersion()
        ' New Byte(10000) holds 10001 bytes, filled from a fixed seed so the downloaded file can
        ' be compared byte for byte.
        Dim installer() As Byte = New Byte(10000) {}
        Call New Random(7).NextBytes(installer)
        running.Publish("3.0", installer)
        Dim reply As String = Menu.Ask("Welcome", "DownloadNewerVersion").Last
        ' The reply is the quoted installer path under APPDATA, a pipe sign, then silent-install
        ' switches; the file is saved as GALRAREL while the server publishes it as SFRT.
        Assert.Equal("""" & running.AppData & "\Lakeview Tools Software\GALRAREL-3.0-Setup-Full.exe""|/SILENT /CLOSEAPPLICATIONS /NORESTARTAPPLICATIONS", reply)
        Assert.Equal(installer, File.ReadAllBytes(running.Installer("3.0")))
    End Sub
End Class
