''' <summary>
''' Describes an installed software entry: name, location, install and last-update dates, sizes in
''' KB and MB, uninstall method and version.
''' </summary>
Public Interface IManagedComputerSoftware
    Inherits IManagedObject

    Property SoftwareName As String
    Property InstallLocation As String
    Property DateInstalled As DateTime
    Property SizeKB As Integer
    Property SizeMB As Integer
    Property UninstallMethod As String
    Property Version As String
    Property LastUpdate As DateTime

End Interface
