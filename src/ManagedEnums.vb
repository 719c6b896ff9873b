''' <summary>
''' Enumerations shared by the managed records. NetworkDeviceType follows the device-type
''' constants in ManagedConstants; the mobile values follow the lookups of the mobile repository.
''' </summary>
Public NotInheritable Class ManagedEnums

    Public Enum NetworkDeviceType As Integer
        Generic = 0
        Terminal = 1
        Printer = 2
        Computer = 3
        NASDisk = 4
        VOIP = 5
        CameraScanner = 6
        Router = 7
        Firewall = 8
        Bridge = 9
        Switch = 10
        WiFiAccessPoint = 11
        MultimediaDevice = 12
        HomeAutomation = 13
        PLC = 14
        UPS = 15
        HPILO = 16
        DRAC = 17
        ESX = 18
    End Enum

    Public Enum MobileOperatingSystem As Integer
        Android = 1
        iOS = 2
        Windows7 = 3
    End Enum

    Public Enum MobileDeviceType As Integer
        Phone = 1
        Tablet = 2
    End Enum

    Public Enum MobilePropertyStatus As Integer
        NotInUse = 0
        InUse = 1
        Lost = 2
        Stolen = 3
    End Enum

    Public Enum AlertSeverity As Integer
        Informational
        Warning
        [Error]
        Error2
        Critical
    End Enum

    Public Enum AlertSeverityProper As Integer
        Informational
        Warning
        [Error]
        Critical
    End Enum

    Public Enum RemoteCommandIDs As Integer
        None = 0
    End Enum

    Public Enum RemoteCommandStatus As Integer
        Pending = 0
    End Enum
End Class

''' <summary>
''' Schedule enumerations of IRecurrenceInfo; its day and week flags are Legacy.LegacyEnums'.
''' </summary>
Public NotInheritable Class CommonEnums

    Public Enum RecurrenceType As Integer
        None = 0
    End Enum

    Public Enum RecurrenceRange As Integer
        None = 0
    End Enum

    Public Enum MonthsOfYear As Integer
        None = 0
    End Enum
End Class

Public NotInheritable Class Enums

    ''' <summary>
    ''' The record types a search can target, with their ManagedType codes; 0 means none given.
    ''' </summary>
    Public Enum AbstractSearchTargets As Integer
        Computer = 1
        NetworkDevice = 5
        MobileDevice = 8
        Contact = 13
    End Enum
End Class

''' <summary>
''' Bits of IManagedUser.Flags.
''' </summary>
<Flags()>
Public Enum UserFlag As Integer
    TicketBasedSecurity = 1
    AllowSaveNavLayout = 2
    AllowSaveStatusLayout = 4
    WebAccess = 8
End Enum

''' <summary>
''' Marks a record that a repository stores.
''' </summary>
Public Interface IManagedPersistable
End Interface
