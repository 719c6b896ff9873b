''' <summary>
''' Describes one video adapter: device id, processor, mode, memory and memory type strings,
''' architecture, DAC, bits per pixel and update date.
''' </summary>
Public Interface IManagedComputerVideoCard
    Inherits IManagedObject

    Property PNPDeviceId As String
    Property VideoProcessor As String
    Property Mode As String
    Property Memory As String
    Property Architecture As String
    Property MemoryType As String
    Property AdapterDAC As String
    Property BitsPerPixel As Integer
    Property DateUpdated As DateTime

End Interface
