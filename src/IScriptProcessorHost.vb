''' <summary>
''' Declares the host services a script processor uses: whether it runs as a database agent or
''' locally, direct downloads and command lines, and requests queued against a computer by id. Each
''' queued request returns a ScriptQueueRequestResult. The requests cover process kills, file
''' deletes, shell commands, script execution, downloads, registry reads and writes, and file
''' writes, existence checks and content reads.
''' </summary>
Public Interface IScriptProcessorHost
    Function IsDatabaseAgent() As Boolean

    Function IsRunLocally() As Boolean
    Function DownloadFile(url As String, filename As String) As Boolean

    Function ExecuteCommandLine(command As String, arguments As String) As String

    ' Script Request Operations
    Function QueueProcessKillRequest(processName As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueFileDeleteRequest(processName As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueShellCommand(command As String, parameters As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueExcuteScript(scriptType As Integer, scriptText As String, scriptParameters As String, howToRun As Integer, computerId As Integer) As ScriptQueueRequestResult

    Function QueueDownloadFile(fileUrl As String, localFile As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueSetRegistry(registryKey As String, dataValue As String, dataType As Integer, computerId As Integer) As ScriptQueueRequestResult

    Function QueueGetRegistry(registryKey As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueFileWriteData(fileName As String, fileData As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueFileExistsCheck(fileName As String, computerId As Integer) As ScriptQueueRequestResult

    Function QueueFileGetContents(fileName As String, computerId As Integer) As ScriptQueueRequestResult

End Interface
