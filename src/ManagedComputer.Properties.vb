' Holds one computer's inventory record as a plain data object. Every member is an
' auto-implemented property that fulfils the matching IManagedComputer member, so code typed
' against the interface reads and writes the same backing fields. No property validates, converts
' or raises events, and values come back exactly as assigned. Long? and Date? members can hold no
' value at all, while Integer, Boolean and Date members return their type defaults until set.
Partial Public Class ManagedComputer
    Implements IManagedComputer

    Public Property ComputerId As Integer Implements IManagedComputer.ComputerId

    Public Property Name As String Implements IManagedComputer.Name

    ''' <summary>
    ''' Long? keeps "no value" distinct from zero, and TotalMemory works the same way.
    ''' </summary>
    Public Property Flags As Long? Implements IManagedComputer.Flags

    Public Property TotalMemory As Long? Implements IManagedComputer.TotalMemory

    Public Property ClientId As Integer Implements IManagedComputer.ClientId

    Public Property LocationId As Integer Implements IManagedComputer.LocationId

    Public Property BiosName As String Implements IManagedComputer.BiosName

    Public Property BiosFlash As String Implements IManagedComputer.BiosFlash

    Public Property BiosVer As String Implements IManagedComputer.BiosVer

    Public Property BiosMFG As String Implements IManagedComputer.BiosMFG

    Public Property AssetDate As Date? Implements IManagedComputer.AssetDate

    Public Property MAC As String Implements IManagedComputer.MAC

    Public Property LastUsername As String Implements IManagedComputer.LastUsername

    Public Property LocalAddress As String Implements IManagedComputer.LocalAddress

    Public Property RouterAddress As String Implements IManagedComputer.RouterAddress

    Public Property OS As String Implements IManagedComputer.OS

    Public Property Version As String Implements IManagedComputer.Version

    Public Property ProcessorsString As String Implements IManagedComputer.ProcessorsString

    Public Property Comment As String Implements IManagedComputer.Comment

    Public Property ContactId As Integer Implements IManagedComputer.ContactId

    Public Property WarrantyEnd As Date? Implements IManagedComputer.WarrantyEnd

    Public Property VirusScannerId As Integer Implements IManagedComputer.VirusScannerId

    ''' <summary>
    ''' Stored as text rather than a Date, so no date parsing or format check happens when it is
    ''' set.
    ''' </summary>
    Public Property VirusDefintionFileEncodedDate As String Implements IManagedComputer.VirusDefintionFileEncodedDate

    ''' <summary>
    ''' Typed Integer, not Boolean, so any integer assigned here is kept unchanged.
    ''' </summary>
    Public Property VirusActiveProtectionActive As Integer Implements IManagedComputer.VirusActiveProtectionActive

    ''' <summary>
    ''' A non-nullable Date, so an unset instance reads as Date.MinValue and callers cannot tell
    ''' "never set" from that value. LastInventoryDate and LTAddedDate behave the same way.
    ''' </summary>
    Public Property LastContactDate As Date Implements IManagedComputer.LastContactDate

    Public Property LastInventoryDate As Date Implements IManagedComputer.LastInventoryDate

    Public Property LTAddedDate As Date Implements IManagedComputer.LTAddedDate

    Public Property ServiceVersion As String Implements IManagedComputer.ServiceVersion

    Public Property AntivirusName As String Implements IManagedComputer.AntivirusName

    Public Property BIOSDate As Date? Implements IManagedComputer.BIOSDate

    Public Property BIOSSMBIOSVersion As String Implements IManagedComputer.BIOSSMBIOSVersion

    ''' <summary>
    ''' Defaults to False, so an unset record reads as not UEFI. IsBiosPortable and
    ''' BiosVirtualMachine behave the same way.
    ''' </summary>
    Public Property IsBiosUEFI As Boolean Implements IManagedComputer.IsBiosUEFI

    Public Property IsBiosPortable As Boolean Implements IManagedComputer.IsBiosPortable

    Public Property BiosVirtualMachine As Boolean Implements IManagedComputer.BiosVirtualMachine

    Public Property OSSystemDrive As String Implements IManagedComputer.OSSystemDrive

    Public Property OSMajorVersion As Integer Implements IManagedComputer.OSMajorVersion

    Public Property OSMinorVersion As Integer Implements IManagedComputer.OSMinorVersion

    Public Property AssetTag As String Implements IManagedComputer.AssetTag

    Public Property Domain As String Implements IManagedComputer.Domain

    Public Property ServicePack As String Implements IManagedComputer.ServicePack

    ''' <summary>
    ''' Starts as Nothing because no list is created here, so callers must assign one before adding
    ''' entries or enumerating it.
    ''' </summary>
    Public Property Dns As IList(Of IManagedComputerInventoryDns) Implements IManagedComputer.Dns
End Class
