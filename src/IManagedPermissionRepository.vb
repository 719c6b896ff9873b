''' <summary>
''' Declares a parameterless create, a get-all list, and a delete that takes a permission object.
''' </summary>
Public Interface IManagedPermissionRepository
    Function Create() As Integer
    Function GetAll() As List(Of IManagedPermission)
    Sub Delete(ManagedPermission As IManagedPermission)
End Interface
