''' <summary>
''' Describes an inventoried service with names, state, Startup value, path, type, account name,
''' integer Driver and optional update date.
''' </summary>
Public Interface IManagedComputerInventoryService
    Inherits IManagedObject

    Property Name As String
    Property Display As String
    Property State As String
    Property Startup As String
    Property PathName As String
    Property ServiceType As String
    Property UserName As String
    Property Driver As Integer
    Property DateUpdated As Date?

End Interface
