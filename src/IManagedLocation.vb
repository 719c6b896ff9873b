''' <summary>
''' Describes a persistable location under a client, with name, address, city, state, zip, country,
''' phone, fax, contact id and comments.
''' </summary>
Public Interface IManagedLocation
    Inherits IManagedObject, IManagedPersistable


    Property LocationId As Integer
    Property ClientId As Integer
    Property Name As String
    Property Address As String
    Property City As String
    Property State As String
    Property Zip As String
    Property Phone As String
    Property Fax As String
    Property ContactId As Integer
    Property Comments As String
    Property Country As String

End Interface
