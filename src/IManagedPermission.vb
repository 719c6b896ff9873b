''' <summary>
''' Pairs a permission id and a class id with a Long permission value.
''' </summary>
Public Interface IManagedPermission
    Inherits IManagedPersistable, IManagedObject

    Property PermID As Integer
    Property ClassID As Integer
    Property Permission As Long
End Interface
