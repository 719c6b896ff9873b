''' <summary>
''' Adds fetching one user either by numeric id or by name.
''' </summary>
Public Interface IManagedUserRepository
    Inherits IManagedRepository(Of IManagedUser)

    Function GetUser(argUserID As Integer) As IManagedUser
    Function GetUser(argUserName As String) As IManagedUser

End Interface
