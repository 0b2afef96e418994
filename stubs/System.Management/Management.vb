' Stand-in for WMI (System.Management) off Windows: answers SELECT * FROM Win32_OperatingSystem
' in root\CIMV2 with values read from this machine; any other namespace or class throws
' ManagementException, as WMI does.

Public Class ManagementException
    Inherits SystemException

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ManagementObject
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            ' A property name that was not set here throws KeyNotFoundException in this stub,
            ' unlike WMI, which throws ManagementException.
            Return values(propertyName)
        End Get
    End Property

    Friend Shared Function OperatingSystem() As ManagementObject
        Dim os As New ManagementObject
        Dim release As New Dictionary(Of String, String)
        For Each line As String In System.IO.File.ReadAllLines("/etc/os-release")
            Dim pos As Integer = line.IndexOf("="c)
            If pos > 0 Then release(line.Substring(0, pos)) = line.Substring(pos + 1).Trim(""""c)
        Next
        Dim bootSeconds As Long = 0
        For Each line As String In System.IO.File.ReadAllLines("/proc/stat")
            If line.StartsWith("btime ") Then bootSeconds = Long.Parse(line.Substring(6))
        Next
        os.values("Caption") = release("PRETTY_NAME")
        os.values("OSArchitecture") = If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")
        os.values("RegisteredUser") = Environment.UserName
        os.values("Version") = Environment.OSVersion.Version.ToString()
        os.values("WindowsDirectory") = System.IO.Path.GetPathRoot(Environment.CurrentDirectory) ' the system's root folder
        os.values("LastBootUpTime") = CimDateTime(DateTimeOffset.FromUnixTimeSeconds(bootSeconds).ToLocalTime())
        os.values("LocalDateTime") = CimDateTime(DateTimeOffset.Now)
        Return os
    End Function

    ' CIM datetime: yyyyMMddHHmmss.ffffff, then the offset from UTC in minutes as +UUU or -UUU.
    Private Shared Function CimDateTime(ByVal time As DateTimeOffset) As String
        Dim minutes As Integer = CInt(time.Offset.TotalMinutes)
        Return time.ToString("yyyyMMddHHmmss.ffffff") & If(minutes < 0, "-", "+") & Math.Abs(minutes).ToString("000")
    End Function
End Class

Public Class ManagementObjectSearcher
    Private ReadOnly scope As String
    Private ReadOnly query As String

    Public Sub New(ByVal scope As String, ByVal query As String)
        Me.scope = scope
        Me.query = query
    End Sub

    Public Function [Get]() As IEnumerable(Of ManagementObject)
        If Not String.Equals(scope, "root\CIMV2", StringComparison.OrdinalIgnoreCase) Then
            Throw New ManagementException("Invalid namespace ")
        End If
        ' Only the query's last word is checked and all properties are filled whatever the SELECT
        ' list names, unlike WMI, which returns only the selected ones.
        Dim words() As String = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Not String.Equals(words(words.Length - 1), "Win32_OperatingSystem", StringComparison.OrdinalIgnoreCase) Then
            Throw New ManagementException("Invalid class ")
        End If
        Return New ManagementObject() {ManagementObject.OperatingSystem()}
    End Function
End Class
