''' <summary>
''' Holds the video card list with read-only nullable count, memory size and model values.
''' </summary>
Public Interface IManagedComputerVideoCardInformation
    Inherits IManagedObject

    Property VideoCards As IList(Of IManagedComputerVideoCard)

    ReadOnly Property VideoCardCount As Integer?
    ReadOnly Property VideoCardMemorySize As Long?
    ReadOnly Property VideoCardModel As String

End Interface
