''' <summary>
''' Describes one memory slot of a computer, with owning computer id, bank, nullable width, size,
''' type and speed figures, vendor identifiers and an optional update date.
''' </summary>
Public Interface IManagedComputerInventoryMemorySlot
    Inherits IManagedObject

    Property ComputerId As Integer
    Property SlotHande As Integer
    Property Name As String
    Property Bank As String
    Property FormFactor As Integer?
    Property TotalWidth As Integer?
    Property DataWidth As Integer?
    Property Size As Integer?
    Property MemoryType As Integer?
    Property Speed As Integer?
    Property Manufacturer As String
    Property SerialNumber As String
    Property PartNumber As String
    Property AssetTag As String
    Property DateUpdated As Date?

End Interface
