''' <summary>
''' Adds lookup of one ticket by id and lists of tickets by client or location id.
''' </summary>
Public Interface IManagedTicketRepository
    Inherits IManagedRepository(Of IManagedTicket)

    Function GetByTicketId(ticketId As Integer) As IManagedTicket
    Function GetByClientId(clientId As Integer) As IList(Of IManagedTicket)
    Function GetByLocationId(locationId As Integer) As IList(Of IManagedTicket)

End Interface
