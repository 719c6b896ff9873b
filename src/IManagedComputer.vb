' Describes one managed computer with flat read-write hardware, network, OS, BIOS and antivirus
' values. Nested objects and lists cover chassis, BIOS, memory slots, processors, drives, network
' cards, devices, video, software, printers, processes, services, DNS and port or resource
' strings. Read-only members carry values an implementation works out itself. Several of them pair
' a Boolean with an Integer form of the same state.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Interface IManagedComputer
    Inherits IManagedObject
    Property ComputerId As Integer
    Property ClientId As Integer
    Property LocationId As Integer
    Property Name As String
    ''' <summary>
    ''' Nullable members can hold no value at all, so check HasValue before reading them;
    ''' ComputerId, ClientId and LocationId always hold a number.
    ''' </summary>
    Property TotalMemory As Nullable(Of Long)
    Property Flags As Nullable(Of Long)

    Property BiosName As String
    Property BiosFlash As String
    Property BiosVer As String
    ''' <summary>
    ''' AssetDate is nullable, unlike LastContactDate, LastInventoryDate and LTAddedDate further
    ''' down, which always hold a DateTime.
    ''' </summary>
    Property AssetDate() As Nullable(Of DateTime)

    Property MAC As String
    Property LastUsername As String
    Property LocalAddress As String
    Property RouterAddress As String
    Property OS As String
    Property Version As String
    Property ServicePack As String
    Property ProcessorsString As String
    Property Comment As String

    Property ContactId As Integer
    Property WindowsDirectory As String
    Property ScoreCPU As Nullable(Of Decimal)
    Property ScoreMemory As Nullable(Of Decimal)
    Property ScoreDisk As Nullable(Of Decimal)
    Property ScoreGraphics As Nullable(Of Decimal)
    Property ScoreD3D As Nullable(Of Decimal)

    Property CpuUsage As Nullable(Of Integer)
    Property Uptime As Nullable(Of ULong)
    Property TimeZone As Nullable(Of Integer)
    Property Domain As String
    Property DomainRole As Nullable(Of Integer)
    Property CurrentDateTime As Nullable(Of DateTime)
    Property MemoryAvailable As Nullable(Of Long)

    ''' <summary>
    ''' These are nested objects rather than flat values; BiosInfo, for instance, carries its own
    ''' IsVirtual and DateUpdated next to the computer's own IsVirtual.
    ''' </summary>
    Property Chassis() As IManagedComputerInventoryChassis
    Property BiosInfo() As IManagedComputerInventoryBios
    Property MemorySlotInformation() As IManagedComputerMemorySlotInformation
    Property ProcessorInformation() As IManagedComputerProcessorInformation
    Property DriveInformation() As IManagedComputerDriveInformation
    Property NetworkCardInformation() As IManagedComputerNetworkCardInformation
    ''' <summary>
    ''' Repeated items come back as IList collections, while Parallel, IRQ, DMA, Serial and Address
    ''' are plain lists of Strings.
    ''' </summary>
    Property Printers() As IList(Of IManagedComputerInventoryPrinter)
    Property Processes() As IList(Of IManagedComputerInventoryProcess)
    Property DeviceInformation() As IManagedComputerDeviceInformation
    Property VideoCardInformation() As IManagedComputerVideoCardInformation
    Property SoftwareInformation() As IManagedComputerSoftwareInformation
    Property Dns() As IList(Of IManagedComputerInventoryDns)
    Property Parallel() As IList(Of String)
    Property IRQ() As IList(Of String)
    Property DMA() As IList(Of String)
    Property Serial() As IList(Of String)
    Property Address() As IList(Of String)

    ''' <summary>
    ''' Read-only, so an implementation derives them; IsInWarranty has the Integer companion
    ''' IsInWarrantyNumeric, just as IsServer and IsActive have theirs.
    ''' </summary>
    ReadOnly Property IsInWarranty As Boolean
    ReadOnly Property IsInWarrantyNumeric As Integer

    Property WarrantyEnd As Nullable(Of Date)

    ''' <summary>
    ''' The read-only DetectedRoleNames below gives the roles as one String and has no setter.
    ''' </summary>
    Property DetectedRoles() As IList(Of IManagedDetectedRole)
    Property ExtraFieldData() As IList(Of IManagedExtraFieldData)
    Property Services() As IList(Of IManagedComputerInventoryService)
    ReadOnly Property DetectedRoleNames As String


    Property BiosMFG As String
    Property AssetTag As String

    ReadOnly Property IsServer As Boolean
    ReadOnly Property IsServerNumeric As Integer
    ReadOnly Property IsProbe As Boolean
    ReadOnly Property TotalMemoryGB As Nullable(Of Long)

    ''' <summary>
    ''' IsActive can be set, but its Integer companion IsActiveNumeric is read-only.
    ''' </summary>
    Property IsActive As Boolean
    ReadOnly Property IsActiveNumeric As Integer

    Property AntivrusDefFileDate As Nullable(Of DateTime)
    Property AntivirusDefFileDays As Nullable(Of Integer)
    Property AntivirusName As String
    Property BIOSDate As Nullable(Of DateTime)
    Property BIOSSMBIOSVersion As String
    ''' <summary>
    ''' IsAntivirusAPEnabled and IsVirtual are nullable, so they may hold no value, while
    ''' IsAntivirusInstalled and IsPortable are plain Booleans.
    ''' </summary>
    ReadOnly Property IsAntivirusAPEnabled As Nullable(Of Boolean)
    ReadOnly Property IsAntivirusInstalled As Boolean
    Property IsBiosUEFI As Boolean
    ReadOnly Property IsPortable As Boolean
    ReadOnly Property IsVirtual As Nullable(Of Boolean)
    Property LastContactDate As DateTime
    Property LastInventoryDate As DateTime
    Property LTAddedDate As DateTime
    Property OSDriveLetter As String
    ReadOnly Property OSVersionNumeric As Double
    Property ServiceVersion As String

End Interface
