''' <summary>
''' A repository contract for IManagedTicketStatus records that adds nothing to IManagedRepository.
''' </summary>
Public Interface IManagedTicketStatusRepository
    Inherits IManagedRepository(Of IManagedTicketStatus)
End Interface
