''' <summary>
''' Describes a retired computer record keyed by ID, with client, location and computer ids. It
''' keeps the name, OS, WinDir, version and BIOS details, and holds hardware such as USB, tape,
''' sound, SCSI, serial, parallel, memory, video, processors, NIC and modems as plain strings. It
''' also has network addresses, asset tag, asset and retire dates, comments and a password.
''' </summary>
Public Interface IManagedRetiredAsset
    Inherits IManagedObject


    Property ID As Integer
    Property ClientId As Integer
    Property LocationId As Integer
    Property ComputerId As Integer
    Property Name As String
    Property OS As String
    Property WinDir As String
    Property Version As String
    Property BiosName As String
    Property BiosVer As String
    Property BiosMFG As String
    Property BiosFlash As String
    Property USB As String
    Property Tape As String
    Property Sound As String
    Property SCSI As String
    Property Serial As String
    Property [Parallel] As String
    Property Comment As String
    Property Memory As String
    Property Video As String
    Property Processors As String
    Property Nic As String
    Property DNSInfo As String
    Property LocalAddress As String
    Property RouterAddress As String
    Property Modems As String
    Property AssetTag As String
    Property AssetDate As Date
    Property RetiredDate As Date
    Property RetireComments As String
    Property Password As String
End Interface
