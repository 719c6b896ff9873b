' Declares what a metrics engine needs from its host: computer and network-device metric policies,
' registration of effective policies, data gathering into name-value dictionaries, and saving
' collected data for each policy and template.
Imports EvvaLin.Interfaces.Consumers.Metrics

Public Interface IMetricsEngineHost
    Function GetAllComputerDeviceMetricPolicies() As List(Of MetricPolicy)

    Function GetAllNetworkDeviceMetricPolicies() As List(Of MetricPolicy)

    Sub RegisterEffectiveMetricPolicies(policyList As List(Of EffectiveMetricPolicy))

    Function GetComputerInformation(gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object)

    Function GetNetworkInformation(deviceId As Integer, gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object)

    Sub SaveComputerCollectedData(emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate)

    Sub SaveNetworkDeviceCollectedData(deviceId As Integer, emp As EffectiveMetricPolicy, ds As IMetricDataStore, mt As IMetricTemplate)

End Interface
