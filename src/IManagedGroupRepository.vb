''' <summary>
''' Extends the blocking CRUD contract with a single-group lookup by id.
''' </summary>
Public Interface IManagedGroupRepository
    Inherits IManagedRepository(Of IManagedGroup)

    Function GetGroupById(argId As Integer) As IManagedGroup

End Interface
