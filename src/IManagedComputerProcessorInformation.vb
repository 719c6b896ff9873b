''' <summary>
''' Holds a computer's processor list alongside read-only nullable count, cores and speed values
''' plus a type string.
''' </summary>
Public Interface IManagedComputerProcessorInformation
    Inherits IManagedObject

    Property Processors As IList(Of IManagedComputerInventoryProcessor)

    ReadOnly Property ProcessorCount As Integer?
    ReadOnly Property ProcessorCores As Integer?
    ReadOnly Property ProcessorSpeed As Long?
    ReadOnly Property ProcessorType As String
End Interface
