''' <summary>
''' Extends the blocking CRUD contract with lookups by device id, location and client, column
''' preview text whose target id defaults to 0, and the object model lookup dictionary with an
''' optional refresh.
''' </summary>
Public Interface IManagedNetworkDeviceRepository
    Inherits IManagedRepository(Of IManagedNetworkDevice)

    Function GetByDeviceId(argDeviceId As Integer) As IManagedNetworkDevice
    Function GetAllByLocationId(argLocationID As Integer) As IList(Of IManagedNetworkDevice)
    Function GetAllByClientId(clientId As Integer) As IList(Of IManagedNetworkDevice)

    Function GetColumnPreviewData(argColumnName As String, Optional argTargetId As Integer = 0) As String
    Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)

End Interface
