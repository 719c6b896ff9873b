' Declares what patching code calls on its host: event logging, installed software, command lines
' and scripts returning text, file downloads, environment expansion and operating system details.
Imports EvvaLin.Interfaces

Public Interface IPatchingHost
    Sub LogEvent(message As String)
    Function GetInstalledSoftware() As List(Of IInstalledSoftware)

    Function ExecuteCommandLine(command As String, arguments As String) As String

    Function DownloadFile(url As String, filename As String) As Boolean

    Function ExpandEnvironment(originalString As String) As String

    Function ExcuteScriptFile(scriptType As Integer, scriptText As String, scriptParameters As String, howToRun As Integer) As String
    Function GetOperatingSystem() As String

    Function GetOperatingSystemBitSize() As Integer

    Function IsOperatingSystemServer() As Boolean

    Function GetOperatingSystemVersion() As Version
End Interface
