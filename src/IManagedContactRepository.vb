''' <summary>
''' Extends the blocking CRUD contract with contact lookups by contact, client or location id,
''' dynamic field-map name pairs and a contact's extra field values.
''' </summary>
Public Interface IManagedContactRepository
    Inherits IManagedRepository(Of IManagedContact)

    Function GetByContactId(contactId As Integer) As IManagedContact
    Function GetByClientId(clientId As Integer) As IList(Of IManagedContact)
    Function GetByLocationId(locationId As Integer) As IList(Of IManagedContact)

    Function GetDynamicFieldMapNames() As IList(Of KeyValuePair(Of String, String))
    Function GetExtraFieldData(contactId As Integer) As IList(Of IManagedExtraFieldData)

End Interface
