''' <summary>
''' Describes a network device at a location, with optional asset and last-contact dates, MAC and
''' IP, a ManagedEnums device type, OS, manufacturer, model, open ports string and integer Sync.
''' </summary>
Public Interface IManagedNetworkDevice
    Inherits IManagedObject

    Property DeviceId As Integer
    Property Name As String
    Property LocationId As Integer
    Property AssetDate As Date?
    Property MAC As String
    Property LastContact As Date?
    Property IPAddress As String
    Property DeviceType As ManagedEnums.NetworkDeviceType
    Property OS As String
    Property ManufacturerName As String
    Property ModelName As String
    Property OpenPorts As String
    Property Sync As Integer

End Interface
