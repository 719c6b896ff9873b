''' <summary>
''' A repository contract for IManagedTicketPriority records that adds nothing to
''' IManagedRepository.
''' </summary>
Public Interface IManagedTicketPriorityRepository
    Inherits IManagedRepository(Of IManagedTicketPriority)
End Interface
