''' <summary>
''' Describes a persistable contact linked to a location and a client, with external id, integer
''' flags, a GUID string, name and postal address, phone, cell, fax, pager and email numbers, and
''' MSN, AIM and ICQ handles.
''' </summary>
Public Interface IManagedContact
    Inherits IManagedPersistable, IManagedObject

    Property ContactId As Integer
    Property LocationId As Integer
    Property ClientId As Integer
    Property ExternalId As Integer
    Property ContactFlags As Integer

    Property Guid As String
    Property FirstName As String
    Property LastName As String
    Property Address1 As String
    Property Address2 As String
    Property City As String
    Property State As String
    Property Zipcode As String
    Property Phone As String
    Property Cell As String
    Property Fax As String
    Property Pager As String
    Property Email As String
    Property MSN As String
    Property AIM As String
    Property ICQ As String

End Interface
