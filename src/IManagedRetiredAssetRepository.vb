''' <summary>
''' Adds lookup of a retired asset by computer id and lists of them by client or location id.
''' </summary>
Public Interface IManagedRetiredAssetRepository
    Inherits IManagedRepository(Of IManagedRetiredAsset)

    Function GetByComputerId(computerId As Integer) As IManagedRetiredAsset
    Function GetByClientId(clientId As Integer) As IList(Of IManagedRetiredAsset)
    Function GetByLocationId(locationId As Integer) As IList(Of IManagedRetiredAsset)

End Interface
