' Declares data access for computers, with lookups by computer, client or location id. Hardware
' and software inventory lists are fetched per computer id. Chassis, memory slot and processor
' lists also have a save method that takes the computer id and the whole list. Further members
' return column preview text, dynamic field-map name pairs, extra field values and an object model
' lookup dictionary keyed by string.
Imports System.Runtime.CompilerServices

Public Interface IManagedComputerRepository
    Inherits IManagedRepository(Of IManagedComputer), IManagedRepositoryAsync(Of IManagedComputer)

    Function GetByComputerId(argComputerId As Integer) As IManagedComputer
    Function GetAllByClientId(argClientID As Integer) As IList(Of IManagedComputer)
    Function GetAllByLocationId(argLocationID As Integer) As IList(Of IManagedComputer)

    Function GetAllInventoryChassis(argComputerId As Integer) As IList(Of IManagedComputerInventoryChassis)
    Function SaveAllInventoryChassis(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryChassis)) As Integer

    Function GetAllInventoryMemorySlots(argComputerId As Integer) As IList(Of IManagedComputerInventoryMemorySlot)
    Function SaveAllInventoryMemorySlots(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryMemorySlot)) As Integer

    Function GetAllInventoryProcessors(argComputerId As Integer) As IList(Of IManagedComputerInventoryProcessor)
    Function SaveAllInventoryProcessors(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryProcessor)) As Integer

    Function GetAllInventoryDrives(computerId As Integer) As IList(Of IManagedComputerInventoryDrive)

    Function GetColumnPreviewData(argColumnName As String, Optional argTargetId As Integer = 0) As String
    Function GetAllInventoryDevices(argComputerId As Integer) As IList(Of IManagedComptuerDevice)
    Function GetAllInventoryNetworkCards(argComputerId As Integer) As IList(Of IManagedComputerNetworkCard)
    Function GetAllInventoryVideoCards(argComputerId As Integer) As IList(Of IManagedComputerVideoCard)
    Function GetAllInventoryProcesses(argComputerId As Integer) As IList(Of IManagedComputerInventoryProcess)
    Function GetAllInventorySoftware(argComputerId As Integer) As IList(Of IManagedComputerSoftware)
    Function GetAllDetectedRoles(computerId As Integer) As IList(Of IManagedDetectedRole)

    Function GetDynamicFieldMapNames() As IList(Of KeyValuePair(Of String, String))
    Function GetExtraFieldData(computerId As Integer) As IList(Of IManagedExtraFieldData)
    ''' <summary>
    ''' doRefresh defaults to False, so callers that omit it do not ask for a refresh.
    ''' </summary>
    Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)

End Interface
