''' <summary>
''' Describes one processor of a computer, keyed by computer id and a handle. Cache sizes, speed,
''' cores and threads are nullable integers and the capability flags are nullable booleans, so each
''' can stay unknown rather than defaulting to zero or false.
''' </summary>
Public Interface IManagedComputerInventoryProcessor
    Inherits IManagedObject

    Property ComputerId As Integer
    Property ProcessorHandle As Integer
    Property Socket As String
    Property IsEnabled As Boolean?
    Property Family As String
    Property Manufacturer As String
    Property Speed As Integer?
    Property L1Cache As Integer?
    Property L2Cache As Integer?
    Property L3Cache As Integer?
    Property SerialNumber As String
    Property PartNumber As String
    Property Cores As Integer?
    Property Threads As Integer?
    Property Is64Bit As Boolean?
    Property IsDep As Boolean?
    Property IsVirtual As Boolean?
    Property HasPowerControl As Boolean?
    Property HadHardwareThreading As Boolean?
    Property DateUpdated As Date?
    Property Name As String

End Interface
