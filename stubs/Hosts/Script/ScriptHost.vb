' Stand-in for the program that drives the script engine (IScriptProcessingUnitHost). It is not
' that program: it logs, hands out the scripts it was given or rows of LT_Scripts read through
' PackedScript.LoadFromDataRow, hands out the time recorders it was given by script GUID, and
' returns Nothing where the real host would look up computer details.
Imports System.Text

Public Class ScriptHost
    Implements IScriptProcessingUnitHost

    Private ReadOnly _log As New StringBuilder
    Private ReadOnly _scripts As New Dictionary(Of String, PackedScript)
    Private ReadOnly _timeRecorders As New Dictionary(Of String, ScriptTimeRecorder)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Rows of LT_Scripts; LoadScript looks here for ids it was not given.</summary>
    Public Property ScriptRows As DataTable

    ''' <summary>Handed to each script read from ScriptRows, to decrypt licensed blobs.</summary>
    Public Property CdKey As String = ""

    Public ReadOnly Property Log As String
        Get
            SyncLock _log
                Return _log.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub AddScript(ps As PackedScript)
        _scripts(ps.ScriptId.ToString()) = ps
    End Sub

    ''' <summary>GetScriptTimeRecorder hands this recorder to each new instance of the script with this GUID.</summary>
    Public Sub AddTimeRecorder(scriptGuid As String, recorder As ScriptTimeRecorder)
        _timeRecorders(scriptGuid) = recorder
    End Sub

    Public Sub LogErrorMessage(message As String) Implements IScriptProcessingUnitHost.LogErrorMessage
        SyncLock _log
            _log.AppendLine(message)
        End SyncLock
    End Sub

    Public Function LoadScript(scriptIdentifer As String) As PackedScript Implements IScriptProcessingUnitHost.LoadScript
        If _scripts.ContainsKey(scriptIdentifer) Then Return _scripts(scriptIdentifer)
        If ScriptRows Is Nothing Then Return Nothing
        For Each row As DataRow In ScriptRows.Rows
            If row("ScriptId").ToString() = scriptIdentifer Then
                Dim ps As New PackedScript With {.CdKey = CdKey}
                If ps.LoadFromDataRow(row) Then Return ps
                LogErrorMessage("Script host: script " & scriptIdentifer & " failed its integrity check")
            End If
        Next
        Return Nothing
    End Function

    Public Function GetComputerOperatingSystem(computerId As String) As String Implements IScriptProcessingUnitHost.GetComputerOperatingSystem
        Return Nothing
    End Function

    Public Function GetComputerPassword(computerId As String) As String Implements IScriptProcessingUnitHost.GetComputerPassword
        Return Nothing
    End Function

    Public Function CreateHostClone() As IScriptProcessingUnitHost Implements IScriptProcessingUnitHost.CreateHostClone
        Return Me
    End Function

    Public Function GetScriptTimeRecorder(scriptGuid As String) As ScriptTimeRecorder Implements IScriptProcessingUnitHost.GetScriptTimeRecorder
        If _timeRecorders.ContainsKey(scriptGuid) Then Return _timeRecorders(scriptGuid)
        Return Nothing
    End Function

    Public Sub RecordScriptTime(scriptInstance As IScriptInstance) Implements IScriptProcessingUnitHost.RecordScriptTime
        LogErrorMessage("Script host: subscript " & scriptInstance.CurrentScriptId & " finished")
    End Sub

    Public Sub FinishTicketTime(scriptInstance As IScriptInstance) Implements IScriptProcessingUnitHost.FinishTicketTime
    End Sub

    Public Sub DumpEventsToStringBuilder(ByRef sb As StringBuilder) Implements IScriptProcessingUnitHost.DumpEventsToStringBuilder
        sb.AppendLine("   Script host log:")
        sb.Append(Log)
    End Sub

End Class
