''' <summary>
''' Describes a ticket category by id, name and description.
''' </summary>
Public Interface IManagedTicketCategory
    Inherits IManagedObject

    Property Id As Integer
    Property CategoryName As String
    Property Description As String

End Interface
