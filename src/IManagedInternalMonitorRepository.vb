''' <summary>
''' A repository contract for IManagedInternalMonitor records that adds nothing to
''' IManagedRepository.
''' </summary>
Public Interface IManagedInternalMonitorRepository
    Inherits IManagedRepository(Of IManagedInternalMonitor)
End Interface
