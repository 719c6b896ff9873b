''' <summary>
''' Describes an inventoried printer by name, port, share, resolution and a list of paper types.
''' </summary>
Public Interface IManagedComputerInventoryPrinter
    Inherits IManagedObject

    Property Name As String
    Property Attributes As Long?
    Property PortName As String
    Property ShareName As String
    Property Resolution As String
    Property PaperTypes As List(Of String)

End Interface
