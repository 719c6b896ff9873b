''' <summary>
''' Holds a computer's memory slot list with read-only values for slots used and maximum and minimum
''' speed.
''' </summary>
Public Interface IManagedComputerMemorySlotInformation
    Inherits IManagedObject

    Property MemorySlots As IList(Of IManagedComputerInventoryMemorySlot)

    ReadOnly Property MemorySlotsUsed As Integer?
    ReadOnly Property MemorySpeedMax As Long?
    ReadOnly Property MemorySpeedMin As Long?

End Interface
