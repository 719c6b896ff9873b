''' <summary>
''' Describes a persistable mobile device. Its operating system, device type and property status are
''' ManagedEnums values. It links to client, location and contact ids and carries a UDID, names, OS
''' version, MAC and IP, CPU core count and type, disk and memory totals and a phone number.
''' </summary>
Public Interface IManagedMobileDevice
    Inherits IManagedPersistable, IManagedObject


    Property MobileId As Integer

    Property OS As ManagedEnums.MobileOperatingSystem
    Property DeviceType As ManagedEnums.MobileDeviceType
    Property PropertyStatus As ManagedEnums.MobilePropertyStatus
    Property UDID As String

    Property ClientId As Integer
    Property LocationId As Integer
    Property ContactId As Integer

    Property DeviceName As String
    Property ModelName As String
    Property OSVersion As String
    Property MAC As String
    Property IPAddress As String
    Property CPUCoreCount As Integer
    Property ManufacturerName As String
    Property CPUType As String
    Property DiskTotal As Integer
    Property PhoneNumber As String
    Property TotalMemory As Integer


End Interface
