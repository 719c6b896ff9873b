''' <summary>
''' Pairs a list of network cards with read-only nullable counts for active, total, wireless and
''' wired cards.
''' </summary>
Public Interface IManagedComputerNetworkCardInformation
    Inherits IManagedObject

    ReadOnly Property NetworkActiveCount As Integer?
    ReadOnly Property NetworkCount As Integer?
    ReadOnly Property NetworkWifiCount As Integer?
    ReadOnly Property NetworkWiredCount As Integer?

    Property NetworkCards As IList(Of IManagedComputerNetworkCard)

End Interface
