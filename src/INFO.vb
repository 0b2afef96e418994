Imports System.Management
Imports Microsoft.Win32
Imports System.IO

Public Class INFO
    Public Shared lastBootUpTime As DateTime
    Public Shared localDateTime As DateTime
    Public Shared Function readOSINfo() As String
        Dim strOut As String
        strOut = String.Empty

        strOut = strOut + " = " + String.Format("System Functions Reboot-To Service;{0}", My.Application.Info.Version)
        strOut = strOut + " = " + String.Format("System Functions Update Status (Version on update server);{0}", CheckSoftwareVersions())
        Dim objMOS As ManagementObjectSearcher
        Dim objMO As ManagementObject
        Try
            ' Get the operating system collection from WMI
            objMOS = _
               New ManagementObjectSearcher("root\CIMV2", _
               "SELECT * FROM Win32_OperatingSystem")

            ' Enumerate the collection.
            For Each objMO In objMOS.Get
                strOut = strOut + " = " + String.Format("Operating System Name;{0}", objMO("Caption"))
                strOut = strOut + " = " + String.Format("Operating System Architecture;{0}", objMO("OSArchitecture"))
                strOut = strOut + " = " + String.Format("Registered User;{0}", objMO("RegisteredUser"))
                strOut = strOut + " = " + String.Format("Version;{0}", objMO("Version"))
                strOut = strOut + " = " + String.Format("Windows Directory;{0}", objMO("WindowsDirectory"))
                lastBootUpTime = ParseCIM(objMO("LastBootUpTime"))
                localDateTime = ParseCIM(objMO("LocalDateTime"))

                strOut = strOut + " = " + String.Format("Last Boot Up Time;{0}", lastBootUpTime.ToString)

                strOut = strOut + " = " + String.Format("Local Date Time;{0}", localDateTime.ToString)

                strOut = strOut + " = " + String.Format("Time Since Last Boot (day:hour:minute);{0}", get_time_taken(localDateTime, lastBootUpTime))
            Next
        Catch ex As ManagementException
            strOut = "An error occurred while querying for WMI data; " + ex.Message + vbCrLf
        End Try
        Return strOut
    End Function

    Public Shared Function SetBytes(ByVal Bytes) As String
        'retorna la cantidad de kilobytes, megabytes y gigabytes
        On Error GoTo Err

        If Bytes >= 1073741824 Then SetBytes = Format((((Bytes / 1024) / 1024) / 1024), "#0.00") & " GB" : Exit Function

        If Bytes >= 1048576 Then SetBytes = Format(((Bytes / 1024) / 1024), "#0.00") & " MB" : Exit Function

        If Bytes >= 1024 Then SetBytes = Format((Bytes / 1024), "#0.00") & " KB" : Exit Function

        If Bytes < 1024 Then SetBytes = Fix(Bytes) & " Bytes" : Exit Function

        Exit Function
Err:
        SetBytes = "0 Bytes"
    End Function
    Private Shared Function ParseCIM(ByVal [date] As String) As DateTime
        '
        '	Este Function obtiene una fecha en formato string. Ej: 20020827193000.124 -000
        ' y las pasa a formato date.
        '
        Dim dateValue As DateTime = DateTime.MinValue

        Try
            If Not [date] Is Nothing Then
                If [date].IndexOf("."c) <> -1 Then
                    Dim cimDate As [String] = [date].Substring(0, [date].IndexOf("."c) + 4)
                    If cimDate.Length = 18 Then
                        Dim year As Integer = Convert.ToInt32(cimDate.Substring(0, 4))
                        Dim month As Integer = Convert.ToInt32(cimDate.Substring(4, 2))
                        Dim day As Integer = Convert.ToInt32(cimDate.Substring(6, 2))
                        Dim hour As Integer = Convert.ToInt32(cimDate.Substring(8, 2))
                        Dim minute As Integer = Convert.ToInt32(cimDate.Substring(10, 2))
                        Dim second As Integer = Convert.ToInt32(cimDate.Substring(12, 2))
                        Dim milisecond As Integer = Convert.ToInt32(cimDate.Substring(15, 3))
                        dateValue = New DateTime(year, month, day, hour, minute, second, milisecond)
                    End If
                End If
            End If
        Catch ex As Exception
            dateValue = DateTime.Now
            Return dateValue
        End Try

        Return dateValue
    End Function
    Private Shared Function get_time_taken(ByVal endTime As DateTime, ByVal startTime As DateTime) As String
        Dim timeTaken As TimeSpan = endTime - startTime
        Return timeTaken.Days & ":" & timeTaken.Hours & ":" & timeTaken.Minutes
    End Function
    Public Shared Function CheckSoftwareVersions() As String
        Dim strResult As String = ""
        Dim url As String = "http://download.pelrador.example/download.php?version=SFRT"

        Try
            ' Create webrequest to get server response
            Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
            Dim res As System.Net.WebResponse = req.GetResponse()

            ' Read server response
            Using responseStream As New StreamReader(res.GetResponseStream())
                strResult = responseStream.ReadToEnd()
            End Using

            strResult = strResult.ToUpper()
            ' The version names the installer's file: one with a path separator is no version.
            If strResult.IndexOfAny(New Char() {"/"c, "\"c}) <> -1 Then strResult = "error"
        Catch
            ' Something went wrong with the request (ie. no Network connection)
            strResult = "error"
        End Try
        Return strResult
    End Function
    Public Shared Function DownloadNewerVersion() As Byte()
        Dim url As String = "http://download.pelrador.example/download.php?file=SFRT"
        Return DownloadBinaryData(url)
    End Function

    Public Shared Function DownloadBinaryData(ByVal URL As String) As Byte()
        Dim res As System.Net.HttpWebResponse = Nothing
        Try
            ' Create a HttpWebRequest to the given URL
            Dim req As System.Net.HttpWebRequest = CType(System.Net.HttpWebRequest.Create(URL), System.Net.HttpWebRequest)

            ' Get a response
            res = CType(req.GetResponse(), System.Net.HttpWebResponse)

            ' Create a Stream to the response
            Dim s As Stream = res.GetResponseStream()

            ' Setup temporary variables
            Dim data As Byte() = New Byte(4096) {}
            Dim bytesRead As Integer

            ' Now open a MemoryStream to hold the data that is read from the stream
            Dim mem As New MemoryStream

            ' Read data from the Stream, until the stream no longer has any data
            Do
                bytesRead = s.Read(data, 0, 4096)
                If bytesRead > 0 Then
                    mem.Write(data, 0, bytesRead)
                End If
            Loop While bytesRead > 0


            ' All done, close our request and response
            res.Close()
            s.Close()
            ' Get our data from the MemoryStream
            Dim RetVal As Byte() = mem.ToArray()

            ' Close our stream
            mem.Close()

            ' Return our value
            Return RetVal
        Catch
            ' Something went wrong...
            Return Nothing
        Finally
            If res IsNot Nothing Then res.Close()
        End Try
    End Function

End Class
