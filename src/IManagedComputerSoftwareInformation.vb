''' <summary>
''' Wraps a computer's installed software list as a managed object.
''' </summary>
Public Interface IManagedComputerSoftwareInformation
    Inherits IManagedObject

    Property InstalledSoftware As IList(Of IManagedComputerSoftware)

End Interface
