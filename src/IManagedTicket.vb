''' <summary>
''' Describes a persistable ticket linked to client, project, computer, location, user, monitor and
''' group ids. It has integer status, priority, level and category codes, a subject, a time value,
''' due, started, contact and update dates, requestor and CC emails, an external id and a GUID.
''' </summary>
Public Interface IManagedTicket
    Inherits IManagedPersistable, IManagedObject

    Property TicketId As Integer
    Property ClientId As Integer
    Property ProjectId As Integer
    Property ComputerId As Integer
    Property Status As Integer
    Property Subject As String
    Property Time As Integer
    Property Priority As Integer
    Property UserId As Integer
    Property DueDate As Date
    Property StartedDate As Date
    Property ContactDate As Date
    Property UpdateDate As Date
    Property RequestorEmail As String
    Property CCEmail As String
    Property Level As Integer
    Property Category As Integer
    Property LocationId As Integer
    Property ExternalId As Integer
    Property MonitorId As Integer
    Property GroupId As Integer
    Property GUID As String
End Interface
