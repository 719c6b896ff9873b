' Read-write BIOS inventory for one computer: vendor, version and date strings, numeric BIOS,
' controller, SMBIOS and DMI versions, nullable support flags, virtual-machine details and a last
' update time.
Imports System
Imports System.Data.SqlClient

Public Interface IManagedComputerInventoryBios
    Inherits IManagedObject
    Property BiosVendor As String
    Property BiosVersion As String
    ''' <summary>
    ''' BiosDate is a String here, while IManagedComputer exposes BIOSDate as a nullable DateTime.
    ''' </summary>
    Property BiosDate As String
    Property BiosSize As Nullable(Of Integer)
    Property SysBiosVersion As Nullable(Of Decimal)
    Property EmbCtlVersion As Nullable(Of Decimal)
    Property SmbiosVersion As Nullable(Of Decimal)
    Property DmiVersion As Nullable(Of Integer)
    ''' <summary>
    ''' Each support flag is a nullable Boolean, so no value, True and False are three distinct
    ''' states.
    ''' </summary>
    Property ACPISupport As Nullable(Of Boolean)
    Property APMSupport As Nullable(Of Boolean)
    Property AGPSupport As Nullable(Of Boolean)
    Property PCMCIASupport As Nullable(Of Boolean)
    Property SmartBattery As Nullable(Of Boolean)
    Property UEFISupport As Nullable(Of Boolean)
    Property USBLegacySupport As Nullable(Of Boolean)
    Property PCISupport As Nullable(Of Boolean)
    Property VLVESASupport As Nullable(Of Boolean)
    Property ESCDSupport As Nullable(Of Boolean)
    Property NetBootSupport As Nullable(Of Boolean)
    Property I2OBootSupport As Nullable(Of Boolean)
    Property IsVirtual As Nullable(Of Boolean)
    Property BiosCharacteristics As Nullable(Of Long)
    Property PowerOnReason As Nullable(Of Integer)
    Property IsPortable As Nullable(Of Boolean)
    Property VmHost As String
    Property VmName As String
    Property VmType As String
    Property DateUpdated As Nullable(Of DateTime)
End Interface
