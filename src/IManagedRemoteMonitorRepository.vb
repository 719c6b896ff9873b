''' <summary>
''' Adds listing the monitors that belong to one group id.
''' </summary>
Public Interface IManagedRemoteMonitorRepository
    Inherits IManagedRepository(Of IManagedRemoteMonitor)

    Function GetGroupMonitors(argGroupId As Integer) As List(Of IManagedRemoteMonitor)

End Interface
