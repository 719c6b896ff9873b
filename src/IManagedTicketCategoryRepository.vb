''' <summary>
''' A repository contract for IManagedTicketCategory records that adds nothing to
''' IManagedRepository.
''' </summary>
Public Interface IManagedTicketCategoryRepository
    Inherits IManagedRepository(Of IManagedTicketCategory)
End Interface
