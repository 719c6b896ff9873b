''' <summary>
''' Describes a persistable user with id, name and email, and with class, preferred client and group
''' memberships as integer lists. It also holds flags, ticket counts, ticket, command and audit
''' levels, and boolean manager, login report, logout report and ticket router switches. The rest is
''' last date and user, region, group security and an address limit string.
''' </summary>
Public Interface IManagedUser
    Inherits IManagedPersistable, IManagedObject


    Property UserID As Integer
    Property UserClasses As List(Of Integer)
    Property Name As String
    Property Email As String
    Property PreferredClients As List(Of Integer)
    Property Flags As Integer
    Property TicketLevel As Integer
    Property OpenTickets As Integer
    Property NewTickets As Integer
    Property Groups As List(Of Integer)
    Property MapiProfile As String
    Property CommandLevel As Integer
    Property Manager As Boolean
    Property LoginReport As Boolean
    Property LogoutReport As Boolean
    Property AuditLevel As Integer
    Property TicketRouter As Boolean

    Property LastDate As Date
    Property LastUser As String
    Property RegionID As Integer
    Property GroupSecurity As Integer
    Property LimitAddress As String

End Interface
