' Stand-in for the program that runs patching on a computer and hands IPatchingHost to
' PatchUtilities. Not that program: a plain host for this machine. It keeps an installed-software
' list (in memory, plus the lines of SoftwareListFile that a command may write), runs command
' lines and batch scripts here with /bin/sh, downloads from file: or local URLs, and reports this
' machine's operating system unless the caller sets the values.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Patching

    ''' <summary>One installed-software record, as the host lists it.</summary>
    Public Class InstalledSoftware
        Implements IInstalledSoftware

        Public Property DisplayName As String Implements IInstalledSoftware.DisplayName
        Public Property InstallLocation As String Implements IInstalledSoftware.InstallLocation
        Public Property UninstallString As String Implements IInstalledSoftware.UninstallString
        Public Property Version As String Implements IInstalledSoftware.Version
        Public Property ParentKey As String Implements IInstalledSoftware.ParentKey
        Public Property SystemComponent As String Implements IInstalledSoftware.SystemComponent
    End Class

    Public Class PatchingHost
        Implements IPatchingHost

        Public ReadOnly Property Log As New List(Of String)
        Public ReadOnly Property InstalledSoftware As New List(Of IInstalledSoftware)
        ''' <summary>Lines "name TAB version TAB location", read on each GetInstalledSoftware.</summary>
        Public Property SoftwareListFile As String
        Public Property OperatingSystemName As String = Environment.OSVersion.VersionString
        Public Property BitSize As Integer = If(Environment.Is64BitOperatingSystem, 64, 32)
        Public Property IsServer As Boolean
        Public Property OperatingSystemVersion As Version = Environment.OSVersion.Version

        Public Sub LogEvent(message As String) Implements IPatchingHost.LogEvent
            Log.Add(message)
        End Sub

        Public Function GetInstalledSoftware() As List(Of IInstalledSoftware) Implements IPatchingHost.GetInstalledSoftware
            Dim result As New List(Of IInstalledSoftware)(InstalledSoftware)
            If SoftwareListFile IsNot Nothing AndAlso File.Exists(SoftwareListFile) Then
                For Each line In File.ReadAllLines(SoftwareListFile)
                    Dim f = (line & vbTab & vbTab).Split(ControlChars.Tab)
                    result.Add(New InstalledSoftware With {.DisplayName = f(0), .Version = f(1), .InstallLocation = f(2)})
                Next
            End If
            Return result
        End Function

        Public Function ExecuteCommandLine(command As String, arguments As String) As String Implements IPatchingHost.ExecuteCommandLine
            Try
                Dim info As New ProcessStartInfo(command, arguments) With {
                    .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                Using p = Process.Start(info)
                    Dim err = p.StandardError.ReadToEndAsync()
                    Dim output = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    Return output & err.Result
                End Using
            Catch ex As Exception
                LogEvent("ExecuteCommandLine failed: " & ex.Message)
                Return ex.Message
            End Try
        End Function

        Public Function DownloadFile(url As String, filename As String) As Boolean Implements IPatchingHost.DownloadFile
            Try
                Dim folder = Path.GetDirectoryName(Path.GetFullPath(filename))
                Directory.CreateDirectory(folder)
                Using client As New WebClient()
                    client.DownloadFile(url, filename)
                End Using
                Return True
            Catch ex As Exception
                LogEvent("DownloadFile failed: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>%TEMP% falls back to this machine's temp folder where the variable is unset.</summary>
        Public Function ExpandEnvironment(originalString As String) As String Implements IPatchingHost.ExpandEnvironment
            Dim result = Environment.ExpandEnvironmentVariables(originalString)
            If Environment.GetEnvironmentVariable("TEMP") Is Nothing Then
                result = Regex.Replace(result, "%TEMP%", Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar), RegexOptions.IgnoreCase)
            End If
            Return result
        End Function

        ''' <summary>Batch text runs with /bin/sh; the other script types have no runner here.</summary>
        Public Function ExcuteScriptFile(scriptType As Integer, scriptText As String, scriptParameters As String, howToRun As Integer) As String Implements IPatchingHost.ExcuteScriptFile
            If scriptType <> PatchingConstants.ScriptFileType.Batch Then
                Return String.Format("Error: script type {0} cannot run on this machine", CType(scriptType, PatchingConstants.ScriptFileType))
            End If
            Dim scriptFile = Path.GetTempFileName()
            Try
                File.WriteAllText(scriptFile, scriptText)
                Return ExecuteCommandLine("/bin/sh", """" & scriptFile & """ " & scriptParameters)
            Finally
                File.Delete(scriptFile)
            End Try
        End Function

        Public Function GetOperatingSystem() As String Implements IPatchingHost.GetOperatingSystem
            Return OperatingSystemName & If(BitSize = 64, " x64", "")
        End Function

        Public Function GetOperatingSystemBitSize() As Integer Implements IPatchingHost.GetOperatingSystemBitSize
            Return BitSize
        End Function

        Public Function IsOperatingSystemServer() As Boolean Implements IPatchingHost.IsOperatingSystemServer
            Return IsServer
        End Function

        Public Function GetOperatingSystemVersion() As Version Implements IPatchingHost.GetOperatingSystemVersion
            Return OperatingSystemVersion
        End Function
    End Class

End Namespace
