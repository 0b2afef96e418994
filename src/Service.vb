Imports System.Threading
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
''' <summary>
''' Windows service that, on start, may launch a companion menu program, starts a named-pipe server
''' thread and deletes a leftover installer folder, while a separate object periodically trims the
''' process's memory.
''' </summary>
Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    Public components As System.ComponentModel.IContainer

    Dim mem As MemoryManagement
    ''' <summary>
    ''' OnStart reads this key, and its "Reboot-To" value must equal True for the menu program to be
    ''' launched; the default False makes a missing value skip the launch.
    ''' </summary>
    Public regKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\BrateTra\Reboot-To"

    ''' <summary>
    ''' thr stays Nothing when the menu launch is skipped, which is why OnStop checks it, while
    ''' thrWMI (the pipe server) is created on every start.
    ''' </summary>
    Dim thr As Threading.Thread
    Dim thrWMI As Threading.Thread
    Dim i As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}

        ' Run blocks while the services run, and the service control manager calls OnStart and
        ' OnStop on them.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub InitializeComponent()

        Me.ServiceName = "Service1"

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Constructing MemoryManagement immediately starts its trimming thread, and OnStop relies
        ' on mem being set here.
        mem = New MemoryManagement

        Dim pathToMenu As String



        '' My Code Here
        Dim currentProcess As Process = Process.GetCurrentProcess 
        'Set Processor Affinity to select cores
        currentProcess.ProcessorAffinity = (2 ^ 0)
        ' The affinity mask set above is 2^0 = 1, pinning the process to the first logical
        ' processor; the menu is expected beside the service executable, e.g. C:\X\Service.exe
        ' gives C:\X\Reboot-To Menu.exe.
        Dim mainModule As FileInfo = New FileInfo(currentProcess.MainModule.FileName)
        'Get Directory in String Format
        pathToMenu = mainModule.Directory.FullName
        pathToMenu = pathToMenu & "\Reboot-To Menu.exe"
        ' AndAlso skips the file check when the registry flag is not True.
        If My.Computer.Registry.GetValue(regKey, "Reboot-To", False) = True AndAlso System.IO.File.Exists(pathToMenu) Then
            loadThread(pathToMenu)
        End If


        ' The pipe server thread starts regardless of the flag, and cleanup runs only after both
        ' threads are started.
        loadThread()
        CleanUpAfterUpdate()
        '' End MY Code
    End Sub

    Private Sub CleanUpAfterUpdate()
        ' Builds the same folder and installer name as the DownloadNewerVersion pipe command, so
        ' an installer downloaded for the version INFO.CheckSoftwareVersions reports is found
        ' here.
        Dim appPath As String = Environment.GetEnvironmentVariable("APPDATA") & "\" & "Lakeview Tools Software"
        Dim di As DirectoryInfo = Directory.CreateDirectory(appPath)
        Dim ver As String = INFO.CheckSoftwareVersions
        appPath = appPath & "\" & "GALRAREL-" & ver & "-Setup-Full.exe"
        If File.Exists(appPath) Then File.Delete(appPath)

        ' Removes the folder with everything left in it, not just the one installer file.
        di.Delete(True)

    End Sub

    Private Sub loadThread(ByVal path As String)
        '' At end of main thread executing code.
        thr = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf mainLoop))
        ' Apartment state can only be set before Start is called.
        thr.SetApartmentState(Threading.ApartmentState.STA)
        thr.Start(path)
    End Sub

    Private Sub mainLoop(ByVal obj As Object)

        ' The whole command line, path plus the /servicestart switch, is passed as one string.
        WinAPI.StartProgram(CStr(obj) & " /servicestart")
    End Sub
    Private Sub loadThread()
        '' At end of main thread executing code.
        thrWMI = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf mainWMILoop))
        thrWMI.SetApartmentState(Threading.ApartmentState.STA)
        thrWMI.Start()
    End Sub

    Private Sub mainWMILoop(ByVal obj As Object)
        ' The NamedPipes constructor loops serving clients and does not return normally, so this
        ' thread lives until aborted.
        Dim n As New NamedPipes

    End Sub
    Protected Overrides Sub OnStop()
        ' abort blocks until the trimming thread has exited.
        mem.abort()
        If thr IsNot Nothing Then thr.Abort()
        thrWMI.Abort()
    End Sub
End Class

Public Class MemoryManagement
    Public Declare Function EmptyWorkingSet Lib "psapi.dll" (ByVal hwProc As IntPtr) As Int32
    ''' <summary>
    ''' Run flag: main_loop continues while it is 0 and abort sets it to 1.
    ''' </summary>
    Public i As Integer = 1
    Dim thr As Threading.Thread
    Sub New()
        i = 0
        thr = New Threading.Thread(AddressOf main_loop)
        thr.IsBackground = True
        thr.Name = "MemoryManagementSystems"
        thr.Start()
    End Sub

    Public Sub abort()
        i = 1
        thr.Abort()
        ' Polls every 50 ms so abort returns only once the thread has actually terminated.
        While thr.IsAlive = True
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub clean()
        ' After these collections and finalizers, EmptyWorkingSet asks Windows to trim the
        ' process's resident pages.
        GC.GetTotalMemory(True) 'Runs GC and Compacts the GC
        GC.Collect() 'Runs GC's Garbage Collection
        GC.WaitForPendingFinalizers()
        EmptyWorkingSet(System.Diagnostics.Process.GetCurrentProcess.Handle) 'Runs Windows API command to empty the working set of a process.
    End Sub

    Private Sub main_loop()

        ' Sleeping before clean means the first trim happens 15 seconds after construction.
        While i = 0
            Threading.Thread.Sleep(15000) 'Runs Memory Management procedures every 15 seconds.  Works great.
            clean()
        End While
    End Sub
End Class

Public Class NamedPipes
    Sub New()
        Dim StreamForPipes As System.IO.Pipes.NamedPipeServerStream
        ' Each iteration serves one client: a new pipe instance is created, awaited, used and
        ' closed.
        While (True)
            Try
                StreamForPipes = New System.IO.Pipes.NamedPipeServerStream("PelvaNex-OSInfo", System.IO.Pipes.PipeDirection.InOut)  '1 Thread Bug Fix
                StreamForPipes.WaitForConnection()  '1 Thread Bug Fix
            Catch eP As Exception
                If StreamForPipes IsNot Nothing Then StreamForPipes.Close()
                Continue While
            End Try

            Try
                Dim server As StreamString '1 Thread Bug Fix
                server = New StreamString(StreamForPipes)
                ' Handshake: the server sends the pipe name, replies with the welcome text only if
                ' the client answers "Welcome", and the next message is the command.
                server.WriteString("PelvaNex-OSInfo")
                If server.ReadString() = "Welcome" Then server.WriteString("Welcome to the Lakeview Tools Reboot-To service")
                Dim tmpStr As String
                ' Both sides are lowercased, so commands match regardless of case.
                tmpStr = server.ReadString.ToLower
                If tmpStr = "QueryOSInfo".ToLower Then
                    Dim str As String
                    str = INFO.readOSINfo()
                    server.WriteString(str)
                ElseIf tmpStr = "QuerySoftwareUpdate".ToLower Then
                    Dim str As String
                    str = INFO.CheckSoftwareVersions()
                    server.WriteString(str)
                ElseIf tmpStr = "DownloadNewerVersion".ToLower Then
                    Dim appPath As String = Environment.GetEnvironmentVariable("APPDATA") & "\" & "Lakeview Tools Software"
                    Dim di As DirectoryInfo = Directory.CreateDirectory(appPath)
                    Dim ver As String = INFO.CheckSoftwareVersions
                    appPath = appPath & "\" & "GALRAREL-" & ver & "-Setup-Full.exe"
                    If File.Exists(appPath) Then File.Delete(appPath)
                    Dim installer As Byte() = INFO.DownloadNewerVersion()
                    If installer Is Nothing Then
                        server.WriteString("error")
                    Else
                        File.WriteAllBytes(appPath, installer)
                        ' The reply is the quoted installer path, a "|" separator, then the
                        ' installer switches.
                        server.WriteString("""" & appPath & """|/SILENT /CLOSEAPPLICATIONS /NORESTARTAPPLICATIONS")
                    End If
                ElseIf tmpStr = "BetaCheck" Then
                Else
                    server.WriteString("Invalid Command")
                End If


                StreamForPipes.Close()
            Catch ex As System.IO.IOException
                StreamForPipes.Close()
            End Try
        End While

    End Sub


End Class

' Defines the data protocol for reading and writing strings on our stream
Public Class StreamString
    Private ioStream As System.IO.Stream
    Private streamEncoding As System.Text.UnicodeEncoding

    Public Sub New(ByVal ioStream As System.IO.Stream)
        Me.ioStream = ioStream
        ' UTF-16 little-endian with no byte order mark.
        streamEncoding = New System.Text.UnicodeEncoding(False, False)
    End Sub

    Public Function ReadString() As String
        Dim len As Integer
        len = 0

        ' Two-byte big-endian length prefix: bytes 1 and 2 give 1*256+2 = 258 payload bytes; a -1
        ' from ReadByte in the first byte makes len negative.
        len = ioStream.ReadByte * 256
        len = len + ioStream.ReadByte()
        If len < 0 Then Throw New EndOfStreamException()
        Dim inBuffer As System.Array
        inBuffer = Array.CreateInstance(GetType(Byte), len)
        Dim count As Integer = 0
        ' Read may return fewer bytes than requested, so it loops until len bytes arrive, and a
        ' zero read means the peer closed early.
        While count < len
            Dim read As Integer = ioStream.Read(inBuffer, count, len - count)
            If read = 0 Then Throw New EndOfStreamException()
            count = count + read
        End While

        Return streamEncoding.GetString(inBuffer)
    End Function

    Public Function WriteString(ByVal outString As String) As Integer
        Dim outBuffer() As Byte = streamEncoding.GetBytes(outString)
        Dim len As Integer = outBuffer.Length
        ' The prefix holds at most 65535, so longer payloads are cut to that many bytes.
        If len > UInt16.MaxValue Then
            len = UInt16.MaxValue
        End If
        ' High byte then low byte, matching ReadString; e.g. 300 is written as 1 and 44.
        ioStream.WriteByte(CType(len \ 256, Byte))
        ioStream.WriteByte(CType(len And 255, Byte))
        ioStream.Write(outBuffer, 0, len)
        ioStream.Flush()

        ' Count includes the two prefix bytes.
        Return len + 2
    End Function
End Class
