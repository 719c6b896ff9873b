' Stand-in for the host program that drives MetricsEngine through IMetricsEngineHost. It keeps
' the metric policies and the collected rows in memory, registers effective policies (ids, and
' synchronized), gathers on this machine through LocalMachineGatherer and answers network
' devices from SnmpOidTable.
Imports EvvaLin.Interfaces.Consumers.Metrics

Namespace Metrics

    ''' <summary>
    ''' Answers the engine from memory: the policy getters hand back copies of the lists, or
    ''' Nothing. Registration numbers new policies from 1. Ping, ReadCOMData (read as drives) and
    ''' OSProcesses instructions go to LocalMachineGatherer, and SnmpGet and SnmpWalk go to the OID
    ''' table, while other instruction types add nothing. Both save calls ignore the device and copy
    ''' the policy's not yet saved newest records into SavedRows under the template's table name.
    ''' </summary>
    Public Class MetricsEngineHost
        Implements IMetricsEngineHost

        ''' <summary>The policies handed to the engine; Nothing means "no answer, keep the old".</summary>
        Public Property ComputerPolicies As New List(Of MetricPolicy)
        Public Property NetworkDevicePolicies As New List(Of MetricPolicy)

        Public ReadOnly Property RegisteredPolicies As New List(Of EffectiveMetricPolicy)

        ''' <summary>Saved rows by storage table: TargetId, RecordKey, CollectionUnixTime and the template's columns.</summary>
        Public ReadOnly Property SavedRows As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))

        Public ReadOnly Property Snmp As New SnmpOidTable

        Private _lastEffectiveMetricId As Integer = 0
        Private ReadOnly _savedRecords As New HashSet(Of IMetricVirtualRecord)

        Public Function GetAllComputerDeviceMetricPolicies() As List(Of MetricPolicy) Implements IMetricsEngineHost.GetAllComputerDeviceMetricPolicies
            Return If(ComputerPolicies Is Nothing, Nothing, New List(Of MetricPolicy)(ComputerPolicies))
        End Function

        Public Function GetAllNetworkDeviceMetricPolicies() As List(Of MetricPolicy) Implements IMetricsEngineHost.GetAllNetworkDeviceMetricPolicies
            Return If(NetworkDevicePolicies Is Nothing, Nothing, New List(Of MetricPolicy)(NetworkDevicePolicies))
        End Function

        ''' <summary>A new policy gets the next id; every one given is marked synchronized.</summary>
        Public Sub RegisterEffectiveMetricPolicies(policyList As List(Of EffectiveMetricPolicy)) Implements IMetricsEngineHost.RegisterEffectiveMetricPolicies
            For Each emp As EffectiveMetricPolicy In policyList
                If emp.EffectiveMetricId = 0 Then
                    _lastEffectiveMetricId += 1
                    emp.EffectiveMetricId = _lastEffectiveMetricId
                    RegisteredPolicies.Add(emp)
                End If
                emp.IsSynchronized = True
            Next
        End Sub

        Public Function GetComputerInformation(gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object) Implements IMetricsEngineHost.GetComputerInformation
            Dim result As New Dictionary(Of String, Object)
            For Each instruction As IDataGatherInstruction In gatherInstructions
                Select Case instruction.InstructionType
                    Case IDataGatherInstruction.InstructionTypes.Ping
                        LocalMachineGatherer.GatherPing(instruction, result)
                    Case IDataGatherInstruction.InstructionTypes.ReadCOMData
                        LocalMachineGatherer.GatherDrives(instruction, result)
                    Case IDataGatherInstruction.InstructionTypes.OSProcesses
                        LocalMachineGatherer.GatherProcesses(instruction, result)
                End Select
            Next
            Return result
        End Function

        Public Function GetNetworkInformation(deviceId As Integer, gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object) Implements IMetricsEngineHost.GetNetworkInformation
            Dim result As New Dictionary(Of String, Object)
            For Each instruction As IDataGatherInstruction In gatherInstructions
                Select Case instruction.InstructionType
                    Case IDataGatherInstruction.InstructionTypes.SnmpGet
                        Dim value As SnmpValue = Snmp.GetValue(deviceId, instruction.CommandText)
                        If value IsNot Nothing Then result(instruction.CommandText) = value
                    Case IDataGatherInstruction.InstructionTypes.SnmpWalk
                        Dim limit As Integer = If(TypeOf instruction Is EvvaLin.Interfaces.Classes.Metrics.DataGatherInstruction, CType(instruction, EvvaLin.Interfaces.Classes.Metrics.DataGatherInstruction).MaxResults, -1)
                        For Each entry In Snmp.Walk(deviceId, instruction.CommandText, limit)
                            result(entry.Key) = entry.Value
                        Next
                End Select
            Next
            Return result
        End Function

        Public Sub SaveComputerCollectedData(emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate) Implements IMetricsEngineHost.SaveComputerCollectedData
            SaveNewRecords(emp, ds, mt)
        End Sub

        Public Sub SaveNetworkDeviceCollectedData(deviceId As Integer, emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate) Implements IMetricsEngineHost.SaveNetworkDeviceCollectedData
            SaveNewRecords(emp, ds, mt)
        End Sub

        ''' <summary>
        ''' Stores are shared by every target of a template, so only the policy's own records not
        ''' saved before are taken: key = TargetKey, or TargetKey.&lt;n&gt; (a process per pid).
        ''' </summary>
        Private Sub SaveNewRecords(emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate)
            If Not SavedRows.ContainsKey(mt.StorageTableName) Then SavedRows(mt.StorageTableName) = New List(Of Dictionary(Of String, Object))
            For Each record As IMetricVirtualRecord In ds.GetMostRecentVirtualRecords()
                If record.RecordKey <> emp.TargetKey AndAlso Not record.RecordKey.StartsWith(emp.TargetKey & ".") Then Continue For
                If Not _savedRecords.Add(record) Then Continue For
                Dim row As New Dictionary(Of String, Object) From {
                    {"TargetId", emp.TargetId}, {"RecordKey", record.RecordKey}, {"CollectionUnixTime", record.CollectionUnixTime}}
                For Each column As IMetricVirtualValue In mt.GetCustomVirtualValues()
                    If record.DataValues.ContainsKey(column.ValueName) Then row(column.ValueName) = record.DataValues(column.ValueName)
                Next
                SavedRows(mt.StorageTableName).Add(row)
            Next
        End Sub
    End Class

End Namespace
