''' <summary>
''' Adds fetching the user class for a given user id.
''' </summary>
Public Interface IManagedUserClassRepository
    Inherits IManagedRepository(Of IManagedUserClass)

    Function GetUserClass(userID As Integer) As IManagedUserClass

End Interface
