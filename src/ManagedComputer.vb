' Holds the inventory record of one managed computer: backing fields and properties for
' identifiers, hardware, operating system, network and antivirus details, plus read-only values
' derived from them (warranty, server, virtual, probe and antivirus states, memory in larger
' units, a numeric OS version). The constructor sets the starting values the derived properties
' depend on, notably a non-Nothing OS and pre-built detail objects owned by this instance.
' RetrieveFromXml and StoreInXml carry only ComputerId, ClientId, LocationId, Flags, Name and
' TotalMemory through XML. Field-map lookups answer "Computer.Edf." keys from extra-field data
' fetched lazily through a context and hand every other key to the type-based helpers with the
' "Computer" base.
Imports System.Xml
Imports Interfaces.Data
Partial Public Class ManagedComputer
    Inherits ManagedObject
    Implements IManagedComputer

#Region " Auto-Generated Properties "

#Region " Fields "

    ''' <summary>
    ''' ComputerId is also exposed as MspObjectId, and it is the key passed to GetExtraFieldData
    ''' when extra fields are loaded.
    ''' </summary>
    Private _ComputerId As Integer
    Private _ClientId As Integer
    Private _LocationId As Integer
    ''' <summary>
    ''' Flags is read as a bit set: IsVirtual tests bit &amp;H800 and IsProbe tests bit &amp;H80;
    ''' when it is Nothing, IsVirtual falls back to BiosVirtualMachine alone and IsProbe is False.
    ''' </summary>
    Private _Flags As Long?
    Private _Name As String
    ''' <summary>
    ''' TotalMemory feeds TotalMemoryGB, which divides it by 1024; Nothing passes through as
    ''' Nothing.
    ''' </summary>
    Private _TotalMemory As Long?
    Private _Chassis As IManagedComputerInventoryChassis
    Private _BiosInfo As IManagedComputerInventoryBios
    Private _DriveInformation As IManagedComputerDriveInformation
    Private _NetworkCardInformation As IManagedComputerNetworkCardInformation
    Private _MemorySlotInformation As IManagedComputerMemorySlotInformation
    Private _DeviceInformation As IManagedComputerDeviceInformation
    Private _ProcessorInformation As IManagedComputerProcessorInformation
    Private _VideoCardInformation As IManagedComputerVideoCardInformation
    Private _SoftwareInformation As IManagedComputerSoftwareInformation
    Private _BiosName As String
    Private _BiosFlash As String
    Private _BiosVer As String
    Private _BiosMFG As String
    Private _AssetDate As DateTime?
    Private _MAC As String
    Private _LastUsername As String
    Private _LocalAddress As String
    Private _RouterAddress As String
    ''' <summary>
    ''' _OS must stay non-Nothing because IsServer calls ToLower on it; the constructor starts it as
    ''' an empty string for that reason.
    ''' </summary>
    Private _OS As String
    Private _Version As String
    Private _Comment As String
    Private _ContactId As Integer
    Private _AssetTag As String
    Private _ServicePack As String
    Private _ProcessorsString As String
    Private _CpuUsage As Integer?
    ''' <summary>
    ''' _Address, _Serial, _DMA, _Parallel and _IRQ are plain string lists left Nothing by the
    ''' constructor; within this class only their own properties read or write them.
    ''' </summary>
    Private _Address As IList(Of String)
    Private _Serial As IList(Of String)
    Private _CurrentDateTime As DateTime?
    Private _DMA As IList(Of String)
    Private _Dns As IList(Of IManagedComputerInventoryDns)
    Private _Parallel As IList(Of String)
    Private _IRQ As IList(Of String)
    Private _Domain As String
    Private _DomainRole As Integer?
    Private _MemoryAvailable As Long?
    Private _ScoreCPU As Decimal?
    Private _ScoreMemory As Decimal?
    Private _ScoreDisk As Decimal?
    Private _ScoreGraphics As Decimal?
    Private _ScoreD3D As Decimal?
    Private _OSDriveLetter As String
    Private _Uptime As ULong?
    Private _WindowsDirectory As String
    Private _TimeZone As Integer?
    Private _Printers As IList(Of IManagedComputerInventoryPrinter)
    Private _Processes As IList(Of IManagedComputerInventoryProcess)
    Private _Services As IList(Of IManagedComputerInventoryService)
    ''' <summary>
    ''' Backing list for DetectedRoles; both DetectedRoleNames and GetDetectedRolesAsGuidString
    ''' enumerate it, but only DetectedRoleNames tolerates Nothing.
    ''' </summary>
    Private _DetecedRoles As IList(Of IManagedDetectedRole)
    ''' <summary>
    ''' Cache used by GetValueFromFieldMap: once filled from a context it is reused for all later
    ''' extra-field lookups on this instance and is not refreshed.
    ''' </summary>
    Private _ExtraFieldData As IList(Of IManagedExtraFieldData)
    Private _IsActive As Boolean
    ''' <summary>
    ''' Nothing here makes IsInWarranty report True rather than False.
    ''' </summary>
    Private _WarrantyEnd As DateTime?
    ''' <summary>
    ''' A VirusScannerId above zero marks an installed scanner; at zero or below, the definition
    ''' date, the definition age and the active-protection state all read as Nothing.
    ''' </summary>
    Private _VirusScannerId As Integer
    ''' <summary>
    ''' Held as text of at least eight characters: four year digits, then two month digits and two
    ''' day digits. AntivrusDefFileDate decodes and writes it.
    ''' </summary>
    Private _VirusDefintionFileEncodedDate As String
    ''' <summary>
    ''' Any value above zero counts as active protection in IsAntivirusAPEnabled; zero or a negative
    ''' value counts as inactive.
    ''' </summary>
    Private _VirusActiveProtectionActive As Integer
    Private _BiosVirtualMachine As Boolean
    Private _OSSystemDrive As String
    ''' <summary>
    ''' The major and minor parts are joined into OSVersionNumeric.
    ''' </summary>
    Private _OSMajorVersion As Integer
    Private _OSMinorVersion As Integer
    Private _IsBiosPortable As Boolean
#End Region

    ''' <summary>
    ''' Only the eight detail objects below are built here, each given Me as owner. BiosInfo,
    ''' Services, DetectedRoles and ExtraFieldData stay Nothing.
    ''' GetValueFromFieldMap depends on ExtraFieldData starting as Nothing so that it can load it on
    ''' first use.
    ''' </summary>
    Public Sub New()
        ComputerId = 0 'Must not be nothing for the internal logic
        ClientId = 0  'Must not be nothing
        LocationId = 0  'Must not be nothing for the internal logic
        Flags = Nothing  'Information field, not queried
        Name = Nothing  'Information field
        TotalMemory = Nothing  'Information field
        ' Chassis is assigned Nothing here and replaced at the end of the constructor with a
        ' ManagedComputerChassis owned by this instance, so it is not Nothing once the constructor
        ' returns.
        Chassis = Nothing  'Linked information
        BiosInfo = Nothing  'Linked information
        BiosName = Nothing  'Information field
        BiosFlash = Nothing  'Information field
        BiosVer = Nothing  'Information field
        AssetDate = Nothing  'Information field
        MAC = Nothing  'Information field
        LastUsername = Nothing  'Information field
        LocalAddress = Nothing  'Information field
        RouterAddress = Nothing  'Information field
        OS = String.Empty  'Necessary to prevent NullRef exceptions
        Version = Nothing  'Information field
        Comment = Nothing  'Information field
        ContactId = 0 'Must not be nothing because of the casting to ID in EvvaLin queries
        AssetTag = Nothing  'Information field
        ServicePack = Nothing  'Information field
        ProcessorsString = Nothing  'Information field
        CpuUsage = Nothing  'Information field - NOT like Processor usage
        Address = Nothing  'List in one cell
        Serial = Nothing  'List in one cell
        CurrentDateTime = Nothing  'Information field
        DMA = Nothing  'List in one cell
        Dns = Nothing  'Information field
        Parallel = Nothing  'List in one cell
        IRQ = Nothing  'List in one cell
        Domain = Nothing  'Information field
        DomainRole = Nothing  'Information field
        MemoryAvailable = Nothing  'Information field
        ScoreCPU = Nothing  'Score data in percent
        ScoreMemory = Nothing  'Score data in percent
        ScoreDisk = Nothing  'Score data in percent
        ScoreGraphics = Nothing  'Score data in percent
        ScoreD3D = Nothing  'Score data in percent
        Uptime = Nothing  'Information field
        WindowsDirectory = Nothing  'Information field
        TimeZone = Nothing  'Information field
        Printers = Nothing  'Information field in its own table
        Processes = Nothing  'Information field in its own table
        ' Starting as True makes IsActiveNumeric return 1 for a freshly built instance.
        IsActive = True  'Information field
        DriveInformation = New ManagedComputerDriveInformation(Me) 'Information field in its own table
        NetworkCardInformation = New ManagedComputerNetworkCardInformation(Me) 'Information field in its own table
        MemorySlotInformation = New ManagedComputerMemorySlotInformation(Me) 'Information field in its own table
        DeviceInformation = New ManagedComputerDeviceInformation(Me) 'Information field in its own table
        ProcessorInformation = New ManagedComputerProcessorInformation(Me) 'Information field in its own table
        VideoCardInformation = New ManagedComputerVideoCardInformation(Me) 'Information field in its own table
        SoftwareInformation = New ManagedComputerSoftwareInformation(Me) 'Information field in its own table
        Chassis = New ManagedComputerChassis(Me) 'Linked information
    End Sub

    Public Property ComputerId As Integer Implements IManagedComputer.ComputerId
        Get
            Return _ComputerId
        End Get
        Set(value As Integer)
            _ComputerId = value
        End Set
    End Property
    Public Property ClientId As Integer Implements IManagedComputer.ClientId
        Get
            Return _ClientId
        End Get
        Set(value As Integer)
            _ClientId = value
        End Set
    End Property

    Public Property LocationId As Integer Implements IManagedComputer.LocationId
        Get
            Return _LocationId
        End Get
        Set(value As Integer)
            _LocationId = value
        End Set
    End Property

    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Flags As Long? Implements IManagedComputer.Flags
        Get
            Return _Flags
        End Get
        Set(value As Long?)
            _Flags = value
        End Set
    End Property

    Public Property Name As String Implements IManagedComputer.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property TotalMemory As Long? Implements IManagedComputer.TotalMemory
        Get
            Return _TotalMemory
        End Get
        Set(value As Long?)
            _TotalMemory = value
        End Set
    End Property

    Public Property Chassis() As IManagedComputerInventoryChassis Implements IManagedComputer.Chassis
        Get
            Return _Chassis
        End Get
        Set(value As IManagedComputerInventoryChassis)
            _Chassis = value
        End Set
    End Property
    Public Property BiosInfo() As IManagedComputerInventoryBios Implements IManagedComputer.BiosInfo
        Get
            Return _BiosInfo
        End Get
        Set(value As IManagedComputerInventoryBios)
            _BiosInfo = value
        End Set
    End Property
    Public Property DriveInformation() As IManagedComputerDriveInformation Implements IManagedComputer.DriveInformation
        Get
            Return _DriveInformation
        End Get
        Set(value As IManagedComputerDriveInformation)
            _DriveInformation = value
        End Set
    End Property
    Public Property NetworkCardInformation() As IManagedComputerNetworkCardInformation Implements IManagedComputer.NetworkCardInformation
        Get
            Return _NetworkCardInformation
        End Get
        Set(value As IManagedComputerNetworkCardInformation)
            _NetworkCardInformation = value
        End Set
    End Property
    Public Property MemorySlotInformation() As IManagedComputerMemorySlotInformation Implements IManagedComputer.MemorySlotInformation
        Get
            Return _MemorySlotInformation
        End Get
        Set(value As IManagedComputerMemorySlotInformation)
            _MemorySlotInformation = value
        End Set
    End Property
    Public Property DeviceInformation() As IManagedComputerDeviceInformation Implements IManagedComputer.DeviceInformation
        Get
            Return _DeviceInformation
        End Get
        Set(value As IManagedComputerDeviceInformation)
            _DeviceInformation = value
        End Set
    End Property
    Public Property ProcessorInformation() As IManagedComputerProcessorInformation Implements IManagedComputer.ProcessorInformation
        Get
            Return _ProcessorInformation
        End Get
        Set(value As IManagedComputerProcessorInformation)
            _ProcessorInformation = value
        End Set
    End Property
    Public Property VideoCardInformation() As IManagedComputerVideoCardInformation Implements IManagedComputer.VideoCardInformation
        Get
            Return _VideoCardInformation
        End Get
        Set(value As IManagedComputerVideoCardInformation)
            _VideoCardInformation = value
        End Set
    End Property
    Public Property SoftwareInformation() As IManagedComputerSoftwareInformation Implements IManagedComputer.SoftwareInformation
        Get
            Return _SoftwareInformation
        End Get
        Set(value As IManagedComputerSoftwareInformation)
            _SoftwareInformation = value
        End Set
    End Property

    Public Property BiosName As String Implements IManagedComputer.BiosName
        Get
            Return _BiosName
        End Get
        Set(value As String)
            _BiosName = value
        End Set
    End Property

    Public Property BiosFlash As String Implements IManagedComputer.BiosFlash
        Get
            Return _BiosFlash
        End Get
        Set(value As String)
            _BiosFlash = value
        End Set
    End Property

    Public Property BiosVer As String Implements IManagedComputer.BiosVer
        Get
            Return _BiosVer
        End Get
        Set(value As String)
            _BiosVer = value
        End Set
    End Property

    <Display("Manufacturer")>
    Public Property BiosMFG As String Implements IManagedComputer.BiosMFG
        Get
            Return _BiosMFG
        End Get
        Set(value As String)
            _BiosMFG = value
        End Set
    End Property

    Public Property AssetDate As Date? Implements IManagedComputer.AssetDate
        Get
            Return _AssetDate
        End Get
        Set(value As Date?)
            _AssetDate = value
        End Set
    End Property

    Public Property MAC As String Implements IManagedComputer.MAC
        Get
            Return _MAC
        End Get
        Set(value As String)
            _MAC = value
        End Set
    End Property

    Public Property LastUsername As String Implements IManagedComputer.LastUsername
        Get
            Return _LastUsername
        End Get
        Set(value As String)
            _LastUsername = value
        End Set
    End Property

    Public Property LocalAddress As String Implements IManagedComputer.LocalAddress
        Get
            Return _LocalAddress
        End Get
        Set(value As String)
            _LocalAddress = value
        End Set
    End Property

    Public Property RouterAddress As String Implements IManagedComputer.RouterAddress
        Get
            Return _RouterAddress
        End Get
        Set(value As String)
            _RouterAddress = value
        End Set
    End Property

    Public Property OS As String Implements IManagedComputer.OS
        Get
            Return _OS
        End Get
        Set(value As String)
            _OS = value
        End Set
    End Property

    Public Property Version As String Implements IManagedComputer.Version
        Get
            Return _Version
        End Get
        Set(value As String)
            _Version = value
        End Set
    End Property

    Public Property Comment As String Implements IManagedComputer.Comment
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
        End Set
    End Property

    Public Property ContactId As Integer Implements IManagedComputer.ContactId
        Get
            Return _ContactId
        End Get
        Set(value As Integer)
            _ContactId = value
        End Set
    End Property

    Public Property AssetTag As String Implements IManagedComputer.AssetTag
        Get
            Return _AssetTag
        End Get
        Set(value As String)
            _AssetTag = value
        End Set
    End Property

    Public Property ServicePack As String Implements IManagedComputer.ServicePack
        Get
            Return _ServicePack
        End Get
        Set(value As String)
            _ServicePack = value
        End Set
    End Property

    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ProcessorsString As String Implements IManagedComputer.ProcessorsString
        Get
            Return _ProcessorsString
        End Get
        Set(value As String)
            _ProcessorsString = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property CpuUsage As Integer? Implements IManagedComputer.CpuUsage
        Get
            Return _CpuUsage
        End Get
        Set(value As Integer?)
            _CpuUsage = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Address As IList(Of String) Implements IManagedComputer.Address
        Get
            Return _Address
        End Get
        Set(value As IList(Of String))
            _Address = value
        End Set
    End Property

    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Serial As IList(Of String) Implements IManagedComputer.Serial
        Get
            Return _Serial
        End Get
        Set(value As IList(Of String))
            _Serial = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property CurrentDateTime() As DateTime? Implements IManagedComputer.CurrentDateTime
        Get
            Return _CurrentDateTime
        End Get
        Set(value As DateTime?)
            _CurrentDateTime = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property DMA() As IList(Of String) Implements IManagedComputer.DMA
        Get
            Return _DMA
        End Get
        Set(value As IList(Of String))
            _DMA = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Dns() As IList(Of IManagedComputerInventoryDns) Implements IManagedComputer.Dns
        Get
            Return _Dns
        End Get
        Set(value As IList(Of IManagedComputerInventoryDns))
            _Dns = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Parallel() As IList(Of String) Implements IManagedComputer.Parallel
        Get
            Return _Parallel
        End Get
        Set(value As IList(Of String))
            _Parallel = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property IRQ() As IList(Of String) Implements IManagedComputer.IRQ
        Get
            Return _IRQ
        End Get
        Set(value As IList(Of String))
            _IRQ = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Domain() As String Implements IManagedComputer.Domain
        Get
            Return _Domain
        End Get
        Set(value As String)
            _Domain = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property DomainRole() As Integer? Implements IManagedComputer.DomainRole
        Get
            Return _DomainRole
        End Get
        Set(value As Integer?)
            _DomainRole = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property MemoryAvailable() As Long? Implements IManagedComputer.MemoryAvailable
        Get
            Return _MemoryAvailable
        End Get
        Set(value As Long?)
            _MemoryAvailable = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ScoreCPU() As Decimal? Implements IManagedComputer.ScoreCPU
        Get
            Return _ScoreCPU
        End Get
        Set(value As Decimal?)
            _ScoreCPU = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ScoreMemory() As Decimal? Implements IManagedComputer.ScoreMemory
        Get
            Return _ScoreMemory
        End Get
        Set(value As Decimal?)
            _ScoreMemory = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ScoreDisk() As Decimal? Implements IManagedComputer.ScoreDisk
        Get
            Return _ScoreDisk
        End Get
        Set(value As Decimal?)
            _ScoreDisk = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ScoreGraphics() As Decimal? Implements IManagedComputer.ScoreGraphics
        Get
            Return _ScoreGraphics
        End Get
        Set(value As Decimal?)
            _ScoreGraphics = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ScoreD3D() As Decimal? Implements IManagedComputer.ScoreD3D
        Get
            Return _ScoreD3D
        End Get
        Set(value As Decimal?)
            _ScoreD3D = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property OSDriveLetter() As String Implements IManagedComputer.OSDriveLetter
        Get
            Return _OSDriveLetter
        End Get
        Set(value As String)
            _OSDriveLetter = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Uptime() As ULong? Implements IManagedComputer.Uptime
        Get
            Return _Uptime
        End Get
        Set(value As ULong?)
            _Uptime = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property WindowsDirectory() As String Implements IManagedComputer.WindowsDirectory
        Get
            Return _WindowsDirectory
        End Get
        Set(value As String)
            _WindowsDirectory = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property TimeZone() As Integer? Implements IManagedComputer.TimeZone
        Get
            Return _TimeZone
        End Get
        Set(value As Integer?)
            _TimeZone = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Printers() As IList(Of IManagedComputerInventoryPrinter) Implements IManagedComputer.Printers
        Get
            Return _Printers
        End Get
        Set(value As IList(Of IManagedComputerInventoryPrinter))
            _Printers = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    <ContextAccessFunctions("Computers", "GetAllInventoryProcesses", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
    Public Property Processes As IList(Of IManagedComputerInventoryProcess) Implements IManagedComputer.Processes
        Get
            Return _Processes
        End Get
        Set(value As IList(Of IManagedComputerInventoryProcess))
            _Processes = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property Services As IList(Of IManagedComputerInventoryService) Implements IManagedComputer.Services
        Get
            Return _Services
        End Get
        Set(value As IList(Of IManagedComputerInventoryService))
            _Services = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    <ContextAccessFunctions("Computers", "GetAllDetectedRoles", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
    Public Property DetectedRoles() As IList(Of IManagedDetectedRole) Implements IManagedComputer.DetectedRoles
        Get
            Return _DetecedRoles
        End Get
        Set(value As IList(Of IManagedDetectedRole))
            _DetecedRoles = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property ExtraFieldData() As IList(Of IManagedExtraFieldData) Implements IManagedComputer.ExtraFieldData
        Get
            Return _ExtraFieldData
        End Get
        Set(value As IList(Of IManagedExtraFieldData))
            _ExtraFieldData = value
        End Set
    End Property
    ''' <summary>
    ''' The ComparerConversion attribute names GetDetectedRolesAsGuidString, defined below, which
    ''' renders the same roles as GUIDs joined by commas instead of quoted names.
    ''' </summary>
    <ContextAccessFunctions("Computers", "GetAllDetectedRoles", ContextAccessFunctions.ContextCallData.ManagedObjectId, "DetectedRoles")>
    <EvvaLinComparer(EvvaLinComparer.Comparers.Contains, EvvaLinComparer.Comparers.NotContains),
      AvailableOptions(AvailableOptionsAttribute.OptionType.ContextCall, AvailableOptionsAttribute.OptionLimitation.LimitToList, "RoleDefinitions", "GetOptionListByGuid"),
     ComparerConversion("GetDetectedRolesAsGuidString")>
    Public ReadOnly Property DetectedRoleNames As String Implements IManagedComputer.DetectedRoleNames
        Get
            Dim result As New System.Text.StringBuilder
            Dim first As Boolean = True
            ' A DetectedRoles of Nothing yields Nothing, while an empty list yields an empty
            ' string, so callers can tell "not loaded" from "no roles".
            If DetectedRoles Is Nothing Then Return Nothing
            For Each role As IManagedDetectedRole In DetectedRoles
                ' The separator is a comma followed by a space, appended in two steps before every
                ' name except the first; roles named A and B give `A`, `B`.
                If Not first Then result.Append(",")
                If Not first Then result.Append(" ")
                ' Each name is wrapped in backticks exactly as stored, with no trimming.
                result.Append(String.Format("`{0}`", role.RoleName))
                first = False
            Next
            Return result.ToString
        End Get
    End Property
    Public Property IsActive As Boolean Implements IManagedComputer.IsActive
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
        End Set
    End Property
    ''' <summary>
    ''' IsActiveNumeric, IsInWarrantyNumeric and IsServerNumeric all map True to 1 and False to 0
    ''' from their Boolean counterparts.
    ''' </summary>
    Public ReadOnly Property IsActiveNumeric As Integer Implements IManagedComputer.IsActiveNumeric
        Get
            Return If(IsActive, 1, 0)
        End Get
    End Property
    <EvvaLinComparer(EvvaLinComparer.Comparers.Equals, EvvaLinComparer.Comparers.NotEquals),
      AvailableOptions(AvailableOptionsAttribute.OptionType.SimpleList, AvailableOptionsAttribute.OptionLimitation.LimitToList, "False", "True")>
    Public ReadOnly Property IsInWarranty As Boolean Implements IManagedComputer.IsInWarranty
        Get
            ' A missing WarrantyEnd counts as in warranty. Otherwise the test is a strict
            ' comparison of local Now against the full stored value, time included, so an end
            ' value at midnight is already out of warranty from that moment on.
            Return If(WarrantyEnd Is Nothing, True, Now < WarrantyEnd.Value)
        End Get
    End Property
    Public ReadOnly Property IsInWarrantyNumeric As Integer Implements IManagedComputer.IsInWarrantyNumeric
        Get
            Return If(IsInWarranty, 1, 0)
        End Get
    End Property
    Public Property WarrantyEnd As Date? Implements IManagedComputer.WarrantyEnd
        Get
            Return _WarrantyEnd
        End Get
        Set(value As Date?)
            _WarrantyEnd = value
        End Set
    End Property
    Public ReadOnly Property IsServer As Boolean Implements IManagedComputer.IsServer
        Get
            ' A case-insensitive substring test: any OS text containing "server", "Server" or
            ' "SERVER" anywhere counts. If OS has been set to Nothing after construction, ToLower
            ' throws NullReferenceException.
            Return OS.ToLower.Contains("server")
        End Get
    End Property
    Public ReadOnly Property IsServerNumeric As Integer Implements IManagedComputer.IsServerNumeric
        Get
            Return If(IsServer, 1, 0)
        End Get
    End Property
    ''' <summary>
    ''' MspObjectId is an alias for ComputerId with no storage of its own; writing either one
    ''' changes both.
    ''' </summary>
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property MspObjectId As Integer Implements IManagedComputer.MspObjectId
        Get
            Return ComputerId
        End Get
        Set(value As Integer)
            ComputerId = value
        End Set
    End Property

    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property MspObjectName As String Implements IManagedComputer.MspObjectName
        Get
            ' A Name of Nothing reads as an empty string here, although setting MspObjectName to
            ' Nothing still stores Nothing in Name.
            If Name IsNot Nothing Then Return Name
            Return ""
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
    Public ReadOnly Property TotalMemoryGB As Long? Implements IManagedComputer.TotalMemoryGB
        Get
            If Not TotalMemory.HasValue Then Return Nothing
            ' The division is floating-point and CLng rounds to the nearest whole number with ties
            ' to even: 1536 gives 2 (from 1.5), 2560 gives 2 (from 2.5), 3584 gives 4 (from 3.5),
            ' and 1000 gives 1.
            Return CLng(TotalMemory.Value / 1024)
        End Get
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property VirusScannerId As Integer
        Get
            Return _VirusScannerId
        End Get
        Set(value As Integer)
            _VirusScannerId = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property VirusDefintionFileEncodedDate As String
        Get
            Return _VirusDefintionFileEncodedDate
        End Get
        Set(value As String)
            _VirusDefintionFileEncodedDate = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property VirusActiveProtectionActive As Integer
        Get
            Return _VirusActiveProtectionActive
        End Get
        Set(value As Integer)
            _VirusActiveProtectionActive = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property BiosVirtualMachine As Boolean
        Get
            Return _BiosVirtualMachine
        End Get
        Set(value As Boolean)
            _BiosVirtualMachine = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property OSSystemDrive As String
        Get
            Return _OSSystemDrive
        End Get
        Set(value As String)
            _OSSystemDrive = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property OSMajorVersion As Integer
        Get
            Return _OSMajorVersion
        End Get
        Set(value As Integer)
            _OSMajorVersion = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property OSMinorVersion As Integer
        Get
            Return _OSMinorVersion
        End Get
        Set(value As Integer)
            _OSMinorVersion = value
        End Set
    End Property
    <UsageInformationAttribute(UsageInformationAttribute.Usage.Invisible)>
    Public Property IsBiosPortable As Boolean
        Get
            Return _IsBiosPortable
        End Get
        Set(value As Boolean)
            _IsBiosPortable = value
        End Set
    End Property
#End Region

#Region " XML-Functions "
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedComputer.RetrieveFromXml
        ' Only the direct children of argXmlNode are visited, in document order; nested elements
        ' below them are not examined.
        Dim propertyXmlNode As XmlNode = argXmlNode.FirstChild
        While (Not propertyXmlNode Is Nothing)
            ' Element names are matched exactly. Unknown elements are skipped, absent ones leave
            ' the current value untouched, and a repeated element overwrites the earlier one.
            ' Numeric texts go through CInt or CLng, which throw on empty or non-numeric text.
            If propertyXmlNode.Name = "ComputerId" Then
                Me.ComputerId = CInt(propertyXmlNode.InnerText)
            End If
            If propertyXmlNode.Name = "ClientId" Then
                Me.ClientId = CInt(propertyXmlNode.InnerText)
            End If
            If propertyXmlNode.Name = "LocationId" Then
                Me.LocationId = CInt(propertyXmlNode.InnerText)
            End If
            If propertyXmlNode.Name = "Flags" Then
                ' Flags is a Long? but its text is converted with CInt, so it has to fit the
                ' Integer range; larger values throw rather than being stored.
                Me.Flags = CInt(propertyXmlNode.InnerText)
            End If
            If propertyXmlNode.Name = "Name" Then
                Me.Name = propertyXmlNode.InnerText
            End If
            If propertyXmlNode.Name = "TotalMemory" Then
                Me.TotalMemory = CLng(propertyXmlNode.InnerText)
            End If
            propertyXmlNode = propertyXmlNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Writes the same six names that RetrieveFromXml reads, so a field only round-trips if both
    ''' methods are changed together; OS, the detail objects and the other properties are not
    ''' written.
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedComputer.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ComputerId", ComputerId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocationId", LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Flags", Flags)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TotalMemory", TotalMemory)
    End Sub
#End Region

#Region " Field-Map Functions "
    ''' <summary>
    ''' FieldMapBase is passed to the type-based helpers; FieldMapComputerEdf ("Computer.Edf.") is
    ''' the prefix that marks extra-field lookups.
    ''' </summary>
    Const FieldMapBase As String = "Computer"
    Const FieldMapComputerEdf As String = FieldMapBase & ".Edf."
    Public Function GetValueFromFieldMap(fieldMap As String, Optional ByVal context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedComputer.GetValueFromFieldMap
        If fieldMap.StartsWith(FieldMapComputerEdf) Then
            ' The remainder after the prefix is taken as the extra-field GUID, so
            ' "Computer.Edf.abc" looks up "abc".
            Dim extraFieldGuid As String = fieldMap.Substring(FieldMapComputerEdf.Length)
            ' Loading happens at most once per instance, and only when a context is supplied;
            ' without a context and without loaded data, every extra field reads as an empty
            ' string.
            If ExtraFieldData Is Nothing AndAlso context IsNot Nothing Then
                ExtraFieldData = context.Computers.GetExtraFieldData(ComputerId)
            End If
            If ExtraFieldData Is Nothing Then Return ""
            ' The first entry whose ExtraFieldGuid equals the key wins, so later entries with the
            ' same GUID are never reached.
            For Each myExtraFieldData As IManagedExtraFieldData In ExtraFieldData
                If myExtraFieldData.ExtraFieldGuid = extraFieldGuid Then
                    Return myExtraFieldData.ExtraFieldValue
                End If
            Next
            Return ""   'Default to empty string to allow for comparison queries to match all with that option.
        Else
            ' Every key that does not carry the extra-field prefix, including the plain property
            ' names, is resolved by GetValueFromFieldMapForType with the "Computer" base and the
            ' comparer override flag passed through.
            Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
        End If
    End Function
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function
    Public Function GetFieldMapInformation(ByVal fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Extra fields only ever offer the Equals and NotEquals comparers, whatever their content;
        ' dataContext is not used on this path.
        If fieldMap.StartsWith(FieldMapComputerEdf) Then
            Dim info As New FieldMapInformation
            info.ApproriateComparerList.Add(EvvaLinComparer.Comparers.Equals)
            info.ApproriateComparerList.Add(EvvaLinComparer.Comparers.NotEquals)
            Return info
        Else
            Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
        End If
    End Function
#End Region


    Public Function GetDetectedRolesAsGuidString() As String
        Dim result As New System.Text.StringBuilder
        Dim first As Boolean = True
        ' Unlike DetectedRoleNames there is no Nothing check, so with DetectedRoles unset the For
        ' Each throws NullReferenceException. GUIDs are joined by a bare comma: two roles give
        ' "g1,g2" and an empty list gives an empty string.
        For Each role As IManagedDetectedRole In DetectedRoles
            If Not first Then result.Append(",")
            result.Append(role.RoleGuid)
            first = False
        Next
        Return result.ToString
    End Function

    Public Property AntivrusDefFileDate As Date? Implements IManagedComputer.AntivrusDefFileDate
        Get
            ' Decoding needs a scanner and at least eight characters; only the first eight are
            ' read, as year, month and day. Non-numeric text makes CInt throw, and an impossible
            ' month or day makes the Date constructor throw ArgumentOutOfRangeException.
            If VirusScannerId > 0 AndAlso VirusDefintionFileEncodedDate IsNot Nothing AndAlso VirusDefintionFileEncodedDate.Length >= 8 Then
                Return New Date(
                    CInt(VirusDefintionFileEncodedDate.Substring(0, 4)),
                    CInt(VirusDefintionFileEncodedDate.Substring(4, 2)),
                    CInt(VirusDefintionFileEncodedDate.Substring(6, 2))
                )
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date?)
            ' Nothing is ignored and leaves the stored text unchanged. The year is written without
            ' padding and month and day as two digits, so four-digit years round-trip through the
            ' getter; the time of day is dropped. The text is stored even when VirusScannerId is
            ' zero, though the getter then returns Nothing.
            If value IsNot Nothing Then
                Dim setDate As Date = value.Value
                VirusDefintionFileEncodedDate = String.Format("{0}{1}{2}", setDate.Year, setDate.Month.ToString("00"), setDate.Day.ToString("00"))
            End If
        End Set
    End Property
    Public Property AntivirusDefFileDays As Integer? Implements IManagedComputer.AntivirusDefFileDays
        Get
            Dim result As Integer?
            Dim refDate As Date? = AntivrusDefFileDate
            If refDate IsNot Nothing Then
                ' The decoded date sits at midnight while Now carries a time of day, and CInt
                ' rounds ties to even: an age of 3.75 days gives 4, 2.5 gives 2, and 3.5 gives 4.
                result = CInt((Date.Now - refDate.Value).TotalDays)
            End If
            Return result
        End Get
        Set(value As Integer?)
            ' Goes through AntivrusDefFileDate, which keeps only the day, so reading back can
            ' differ: setting 3 at 18:00 stores the day three days earlier, and reading at that
            ' moment gives 3.75 days, rounded to 4. Nothing is ignored, and a negative value
            ' produces a date in the future.
            If value IsNot Nothing Then
                Dim setDays As Integer = value.Value
                AntivrusDefFileDate = DateTime.Now - New TimeSpan(setDays, 0, 0, 0, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' AntivirusName, BIOSDate, BIOSSMBIOSVersion and IsBiosUEFI are auto-implemented, and the
    ''' constructor does not set them, so they start at their type defaults.
    ''' </summary>
    Public Property AntivirusName As String Implements IManagedComputer.AntivirusName

    Public Property BIOSDate As Date? Implements IManagedComputer.BIOSDate

    Public Property BIOSSMBIOSVersion As String Implements IManagedComputer.BIOSSMBIOSVersion

    Public ReadOnly Property IsAntivirusAPEnabled As Boolean? Implements IManagedComputer.IsAntivirusAPEnabled
        Get
            ' Nothing means no scanner at all, which is distinct from False, meaning a scanner is
            ' present but its active-protection value is zero or below.
            If VirusScannerId > 0 Then
                Return VirusActiveProtectionActive > 0
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IsAntivirusInstalled As Boolean Implements IManagedComputer.IsAntivirusInstalled
        Get
            Return VirusScannerId > 0
        End Get
    End Property

    Public Property IsBiosUEFI As Boolean Implements IManagedComputer.IsBiosUEFI

    Public ReadOnly Property IsPortable As Boolean Implements IManagedComputer.IsPortable
        Get
            Return IsBiosPortable
        End Get
    End Property

    Public ReadOnly Property IsVirtual As Boolean? Implements IManagedComputer.IsVirtual
        Get
            ' Although typed Boolean?, the result is never Nothing, because without Flags it falls
            ' back to BiosVirtualMachine. Either source is enough: Flags of 2048 (&H800) gives
            ' True even when BiosVirtualMachine is False.
            If Flags IsNot Nothing Then
                Return _
                    BiosVirtualMachine OrElse
                    (Flags.Value And &H800) = &H800
            Else
                Return BiosVirtualMachine
            End If
        End Get
    End Property

    Public ReadOnly Property IsProbe As Boolean Implements IManagedComputer.IsProbe
        Get
            If Flags IsNot Nothing Then
                ' Only bit &H80 (128) of Flags is tested, and other bits do not matter. Flags of
                ' 2176 (both &H80 and &H800) counts as a probe and as virtual.
                Return (Flags.Value And &H80) = &H80
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' LastContactDate, LastInventoryDate and LTAddedDate are non-nullable auto-properties, so
    ''' until assigned they hold the default Date value rather than Nothing.
    ''' </summary>
    Public Property LastContactDate As Date Implements IManagedComputer.LastContactDate

    Public Property LastInventoryDate As Date Implements IManagedComputer.LastInventoryDate

    Public Property LTAddedDate As Date Implements IManagedComputer.LTAddedDate

    ''' <summary>
    ''' Minor versions 1 and 10 give the same value, because "6.10" parses as 6.1. A negative minor
    ''' such as -1 yields "6.-1", which Double.Parse rejects with FormatException.
    ''' </summary>
    Public ReadOnly Property OSVersionNumeric As Double Implements IManagedComputer.OSVersionNumeric
        Get
            ' The two parts are joined as text and parsed back. Major 6 with minor 3 gives 6.3.
            ' The text is parsed with the invariant culture.
            Return Double.Parse(String.Format("{0}.{1}", OSMajorVersion, OSMinorVersion), System.Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public Property ServiceVersion As String Implements IManagedComputer.ServiceVersion

End Class
