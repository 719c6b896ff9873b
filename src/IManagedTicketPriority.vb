''' <summary>
''' Describes a ticket priority as an id with a name.
''' </summary>
Public Interface IManagedTicketPriority
    Inherits IManagedObject

    Property Id As Integer
    Property Name As String

End Interface
