' Declares what a script processing unit needs from its host: error logging, script loading,
' computer operating system and password lookup, host cloning, script time recording and dumping
' events into a StringBuilder.
Imports System.Text

Public Interface IScriptProcessingUnitHost
    Sub LogErrorMessage(message As String)
    Function LoadScript(scriptIdentifer As String) As PackedScript
    Function GetComputerOperatingSystem(computerId As String) As String

    Function GetComputerPassword(computerId As String) As String

    Function CreateHostClone() As IScriptProcessingUnitHost

    Function GetScriptTimeRecorder(scriptGuid As String) As ScriptTimeRecorder

    Sub RecordScriptTime(scriptInstance As IScriptInstance)

    Sub FinishTicketTime(scriptInstance As IScriptInstance)

    Sub DumpEventsToStringBuilder(ByRef sb As StringBuilder)

End Interface
