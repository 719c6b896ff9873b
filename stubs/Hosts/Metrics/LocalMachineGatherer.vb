' Stand-in for the host program's collectors on the computer it runs on. It gathers for real on
' this machine: four pings (System.Net.NetworkInformation.Ping), the ready drives (DriveInfo)
' and the processes (Process, with user, command line, I/O counts and state read from /proc).
Imports System.IO
Imports EvvaLin.Interfaces.Consumers.Metrics

Namespace Metrics

    Public Class LocalMachineGatherer

        Private Shared ReadOnly PingNames As String() = {"PingOne", "PingTwo", "PingThree", "PingFour"}

        ''' <summary>
        ''' Four pings to the address in CommandText: round trip in ms (at least 1) or 0 when one
        ''' fails, under ResultKey &amp; PingOne..PingFour, and the address that answered.
        ''' </summary>
        Public Shared Sub GatherPing(instruction As IDataGatherInstruction, result As Dictionary(Of String, Object))
            Dim key As String = instruction.ResultKey
            result(key & "ActualAddress") = instruction.CommandText
            Using pinger As New System.Net.NetworkInformation.Ping
                For Each name As String In PingNames
                    Dim ms As Integer = 0
                    Try
                        Dim reply = pinger.Send(instruction.CommandText, 1000)
                        If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                            ms = Math.Max(1, CInt(reply.RoundtripTime))
                            result(key & "ActualAddress") = reply.Address.ToString()
                        End If
                    Catch ex As Exception
                    End Try
                    result(key & name) = ms
                Next
            End Using
        End Sub

        ''' <summary>
        ''' ResultKey "" lists every ready drive as VolumeName.&lt;mount&gt;; a mount point as
        ''' ResultKey gives its VolumeName, DriveSize and DriveSpaceUsed (bytes).
        ''' </summary>
        Public Shared Sub GatherDrives(instruction As IDataGatherInstruction, result As Dictionary(Of String, Object))
            Dim key As String = If(instruction.ResultKey, "")
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Try
                    If Not drive.IsReady OrElse (key <> "" AndAlso drive.Name <> key) Then Continue For
                    Dim label As String = drive.VolumeLabel
                    result("VolumeName." & drive.Name) = If(String.IsNullOrEmpty(label), drive.Name, label)
                    If key <> "" Then
                        result("DriveSize." & key) = drive.TotalSize
                        result("DriveSpaceUsed." & key) = drive.TotalSize - drive.TotalFreeSpace
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' ResultKey "" lists every process name as ProcessName.&lt;name&gt;; a process name as
        ''' ResultKey gives the eighteen fields of each such process as &lt;name&gt;.&lt;pid&gt;.&lt;Field&gt;.
        ''' </summary>
        Public Shared Sub GatherProcesses(instruction As IDataGatherInstruction, result As Dictionary(Of String, Object))
            Dim key As String = If(instruction.ResultKey, "")
            If key = "" Then
                For Each p As Process In Process.GetProcesses()
                    result("ProcessName." & p.ProcessName) = p.ProcessName
                Next
                Return
            End If
            For Each p As Process In Process.GetProcessesByName(key)
                Dim proc As String = "/proc/" & p.Id & "/"
                Dim prefix As String = String.Format("{0}.{1}.", key, p.Id)
                Dim io = ReadKeyValues(proc & "io")
                Dim status = ReadKeyValues(proc & "status")
                result(prefix & "PID") = p.Id
                result(prefix & "ProcessName") = p.ProcessName
                result(prefix & "IsProcessSuspended") = status.ContainsKey("State") AndAlso status("State").StartsWith("T")
                result(prefix & "User") = UserName(status)
                result(prefix & "Path") = Read(Function() p.MainModule.FileName, "")
                result(prefix & "CommandArguments") = Read(Function() String.Join(" ", File.ReadAllText(proc & "cmdline").Split(ChrW(0)).Skip(1)).Trim(), "")
                result(prefix & "ReadOperationCount") = ValueOf(io, "syscr")
                result(prefix & "WriteOperationCount") = ValueOf(io, "syscw")
                result(prefix & "ReadTransferCount") = ValueOf(io, "rchar")
                result(prefix & "WriteTransferCount") = ValueOf(io, "wchar")
                result(prefix & "TotalProcessorTime") = Read(Function() p.TotalProcessorTime, TimeSpan.Zero)
                result(prefix & "HandleCount") = Read(Function() Directory.GetFileSystemEntries(proc & "fd").Length, 0)
                result(prefix & "ThreadCount") = Read(Function() p.Threads.Count, 0)
                result(prefix & "MemoryUsage") = Read(Function() p.WorkingSet64, 0L)
                result(prefix & "PeakMemoryUsage") = Read(Function() p.PeakWorkingSet64, 0L)
                result(prefix & "PrivateMemorySize") = Read(Function() p.PrivateMemorySize64, 0L)
                result(prefix & "VirtualMemoryUsage") = Read(Function() p.VirtualMemorySize64, 0L)
                result(prefix & "PeakVirtualMemoryUsage") = Read(Function() p.PeakVirtualMemorySize64, 0L)
            Next
        End Sub

        Private Shared Function Read(Of T)(getter As Func(Of T), fallback As T) As T
            Try
                Return getter()
            Catch ex As Exception
                Return fallback
            End Try
        End Function

        ''' <summary>The "Name: value" lines of a /proc file; empty when it cannot be read.</summary>
        Private Shared Function ReadKeyValues(path As String) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)
            For Each line As String In Read(Function() File.ReadAllLines(path), New String() {})
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then values(line.Substring(0, colon)) = line.Substring(colon + 1).Trim()
            Next
            Return values
        End Function

        Private Shared Function ValueOf(values As Dictionary(Of String, String), name As String) As Long
            Dim number As Long = 0
            If values.ContainsKey(name) Then Long.TryParse(values(name), number)
            Return number
        End Function

        ''' <summary>The login name of the process's real uid, from /etc/passwd.</summary>
        Private Shared Function UserName(status As Dictionary(Of String, String)) As String
            If Not status.ContainsKey("Uid") Then Return ""
            Dim uid As String = status("Uid").Split({ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries)(0)
            For Each line As String In Read(Function() File.ReadAllLines("/etc/passwd"), New String() {})
                Dim fields = line.Split(":"c)
                If fields.Length > 2 AndAlso fields(2) = uid Then Return fields(0)
            Next
            Return uid
        End Function
    End Class

End Namespace
