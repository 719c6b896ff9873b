' Contract for an editable, persistable client record. It holds numeric ids, a Guid kept as a
' String, name and address lines, phone and fax, a comment, Integer permissions and flags,
' LastDate and LastUser, support minutes and a score. A companion repository adds lookup by
' ClientId.
Imports System
Imports System.Data.SqlClient

Imports VelbeNor.ManagedEnums

Public Interface IManagedClient
    Inherits IManagedPersistable
    Inherits IManagedObject

    Property ClientId As Integer
    Property ExternalId As Integer
    Property Guid As String
    Property Name As String
    Property FirstName As String
    Property LastName As String
    Property Company As String
    Property Address1 As String
    Property Address2 As String
    Property City As String
    Property State As String
    Property Zipcode As String
    Property Country As String
    Property Phone As String
    Property Fax As String
    Property Comment As String
    Property Permissions As Integer
    Property LastDate As DateTime
    Property LastUser As String
    Property SupportMins As Integer
    Property Flags As Integer
    Property Score As Integer

End Interface

Public Interface IManagedClientRepository
    Inherits IManagedRepository(Of IManagedClient)
    ''' <summary>
    ''' Looks a client up by its numeric ClientId rather than by ExternalId or Guid.
    ''' </summary>
    Function GetByClientId(clientID As Integer) As IManagedClient
End Interface
