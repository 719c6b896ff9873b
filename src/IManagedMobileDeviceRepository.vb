''' <summary>
''' Adds client and location listings, column preview text whose target id defaults to 0, and the
''' object model lookup dictionary. App inventory is fetched by mobile id, and callers supply the
''' operating system alongside it.
''' </summary>
Public Interface IManagedMobileDeviceRepository
    Inherits IManagedRepository(Of IManagedMobileDevice)

    Function GetColumnPreviewData(argColumnName As String, Optional argTargetId As Integer = 0) As String

    Function GetAllByClientId(argClientId As Integer) As IList(Of IManagedMobileDevice)
    Function GetAllByLocationId(argLocationId As Integer) As IList(Of IManagedMobileDevice)

    Function GetAllInventoryApps(mobileId As Integer, osType As ManagedEnums.MobileOperatingSystem) As IList(Of IManagedMobileDeviceApp)
    
    Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)

End Interface
