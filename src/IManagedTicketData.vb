''' <summary>
''' Describes one ticket entry: ticket id, integer data type, data, attachment and address strings,
''' user id and date.
''' </summary>
Public Interface IManagedTicketData
    Inherits IManagedPersistable, IManagedObject

    Property TicketDataId As Integer
    Property TicketId As Integer
    Property DataType As Integer
    Property Data As String
    Property Attachment As String
    Property Address As String
    Property UserId As Integer
    Property TicketDataDate As Date

End Interface
