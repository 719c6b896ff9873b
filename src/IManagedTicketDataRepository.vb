''' <summary>
''' Adds listing data entries by ticket id.
''' </summary>
Public Interface IManagedTicketDataRepository
    Inherits IManagedRepository(Of IManagedTicketData)

    Function GetByTicketId(ticketId As Integer) As IList(Of IManagedTicketData)

End Interface
