''' <summary>
''' Describes a process entry: name, optional id, priority, path, CPU time, memory size, arguments
''' and module names.
''' </summary>
Public Interface IManagedComputerInventoryProcess
    Inherits IManagedObject

    Property Name As String
    Property ProcId As Integer?
    Property Priority As Integer?
    Property ProcPath As String
    Property CpuTime As Integer?
    Property MemSize As Long?
    Property Args As String
    Property Modules As List(Of String)

End Interface
