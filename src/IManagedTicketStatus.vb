''' <summary>
''' Describes a ticket status as an id paired with a name.
''' </summary>
Public Interface IManagedTicketStatus
    Inherits IManagedObject

    Property Id As Integer
    Property Name As String

End Interface
