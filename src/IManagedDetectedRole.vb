''' <summary>
''' Describes a detected role with id, name, GUID, description, type and subtype, serial and product
''' keys, and a manual-assignment flag.
''' </summary>
Public Interface IManagedDetectedRole
    Inherits IManagedObject

    Property RoleId As Integer
    Property RoleName As String
    Property RoleGuid As String
    Property RoleDescription As String
    Property RoleType As String
    Property RoleSubType As String
    Property SerialKey As String
    Property ProductKey As String
    Property IsManuallyAssigned As Boolean

End Interface
