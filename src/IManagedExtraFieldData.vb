''' <summary>
''' Holds one extra field entry: id, GUID, name and string value.
''' </summary>
Public Interface IManagedExtraFieldData
    Inherits IManagedObject

    Property ExtraFieldId As Integer
    Property ExtraFieldGuid As String
    Property ExtraFieldName As String
    Property ExtraFieldValue As String

End Interface
