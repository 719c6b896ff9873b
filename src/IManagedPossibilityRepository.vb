''' <summary>
''' Adds possibility lookups for the whole system, by id, by target, by client and by location.
''' Product lookups come in three forms: product id alone returns a list, while product id with a
''' target, and optionally a name, returns a single possibility.
''' </summary>
Public Interface IManagedPossibilityRepository
    Inherits IManagedRepository(Of IManagedPossibility)

    Function GetAllForSystem() As IList(Of IManagedPossibility)
    Function GetByPossibilityId(argPossibilityId As Integer) As IManagedPossibility

    Function GetAllForTarget(argTargetType As Integer, argTargetId As Integer) As IList(Of IManagedPossibility)
    Function GetAllForClient(argClientId As Integer) As IList(Of IManagedPossibility)
    Function GetAllForLocation(argLocationId As Integer) As IList(Of IManagedPossibility)

    Function GetByProductIdTargetAndName(argProductId As Integer, argTargetType As Integer, argTargetId As Integer, argPossibilityName As String) As IManagedPossibility
    Function GetByProductIdAndTarget(argProductId As Integer, argTargetType As Integer, argTargetId As Integer) As IManagedPossibility
    Function GetByProductId(argProductId As Integer) As IList(Of IManagedPossibility)
End Interface
