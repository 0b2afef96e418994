Imports System.IO
Imports System.Threading
Imports Xunit

Public Class ServiceTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly standIns As StandIns

    Public Sub New(ByVal standIns As StandIns)
        Me.standIns = standIns
    End Sub

    <Fact>
    Public Sub StartsItsPartsAndStopsThem()
        Dim service As New TestService
        service.HostStart()
        ' Field reads Service's private fields by reflection, so renaming mem or thrWMI in Service
        ' breaks this test rather than the build.
        Dim mem As MemoryManagement = service.Field("mem")
        Dim pipes As Thread = service.Field("thrWMI")
        Try
            Assert.Equal(0, mem.i)
            Assert.Equal("Invalid Command", Menu.Ask("Welcome", "NoSuchCommand").Last)
        Finally
            service.HostStop()
        End Try
        Assert.Equal(1, mem.i)
        ' After HostStop the pipe thread must have ended within 5 seconds.
        Assert.True(pipes.Join(5000))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub StartsTheMenuOnlyWhenTheRegistryAllowsIt(ByVal allowed As Boolean)
        Dim service As New TestService
        ' A shell script is written as Reboot-To Menu.exe beside the test binary and made
        ' executable; it writes its arguments to the marker file, which shows whether and how the
        ' menu was started.
        Dim menu As String = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "Reboot-To Menu.exe")
        Dim marker As String = Path.Combine(standIns.AppData, "menu-started")
        File.WriteAllText(menu, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & marker & """" & vbLf)
        Process.Start("chmod", "+x """ & menu & """").WaitForExit()
        ' SetValue with the full HKEY_LOCAL_MACHINE path writes the value the service checks
        ' before starting the menu; Finally deletes it so later tests find none.
        Microsoft.Win32.Registry.SetValue(service.regKey, "Reboot-To", allowed)
        Try
            service.HostStart()
            Dim menuThread As Thread = service.Field("thr")
            If allowed Then
                ' The menu thread must end within 5 seconds, but the script may write the marker
                ' later, so the marker is polled up to 50 times at 100 ms, 5 seconds in all.
                Assert.True(menuThread.Join(5000))
                For wait As Integer = 1 To 50
                    If File.Exists(marker) AndAlso File.ReadAllText(marker) <> "" Then Exit For
                    Thread.Sleep(100)
                Next
                Assert.Equal("/servicestart", File.ReadAllText(marker).Trim())
            Else
                ' When the registry forbids it, the thr field is never set.
                Assert.Null(menuThread)
            End If
        Finally
            service.HostStop()
            File.Delete(menu)
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey(service.regKey.Replace("HKEY_LOCAL_MACHINE\", ""), True).DeleteValue("Reboot-To")
        End Try
    End Sub

    <Fact>
    Public Sub CleansUpAfterAnUpdate()
        ' An installer left from an earlier download of the published 4.1.0 must be gone, with its
        ' folder, after one start and stop.
        Dim installer As String = standIns.Installer("4.1.0")
        standIns.Publish("4.1.0", New Byte() {1, 2, 3})
        Directory.CreateDirectory(Path.GetDirectoryName(installer))
        File.WriteAllBytes(installer, New Byte() {1, 2, 3})
        Dim service As New TestService
        service.HostStart()
        service.HostStop()
        Assert.False(File.Exists(installer))
        Assert.False(Directory.Exists(Path.GetDirectoryName(installer)))
    End Sub

    <Fact>
    Public Sub TrimsMemoryEvery15SecondsUntilAborted()
        Dim mem As New MemoryManagement
        ' 16 seconds is one second past the 15-second period, so the thread is checked only after
        ' its loop has gone round once.
        Thread.Sleep(16000) ' one clean has run in the loop
        Dim loopThread As Thread = GetType(MemoryManagement).GetField("thr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(mem)
        Assert.True(loopThread.IsAlive)
        ' abort must stop the loop thread before it returns, since IsAlive is checked at once with
        ' no wait.
        mem.abort()
        Assert.False(loopThread.IsAlive)
    End Sub
End Class
