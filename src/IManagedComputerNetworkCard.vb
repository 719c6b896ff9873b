''' <summary>
''' Describes one network adapter: device id, type, MAC, IP, netmask, gateway, description, DHCP
''' flag and a non-nullable update date.
''' </summary>
Public Interface IManagedComputerNetworkCard
    Inherits IManagedObject

    Property PNPDeviceId As String
    Property AdapterType As String
    Property MAC As String
    Property IPAddress As String
    Property NetMask As String
    Property Gateway As String
    Property DateUpdated As Date
    Property Description As String
    Property DHCPEnabled As Boolean

End Interface
