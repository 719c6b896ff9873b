''' <summary>
''' Adds lookups of one location by id and of all of a client's locations, plus the object model
''' lookup dictionary with an optional refresh.
''' </summary>
Public Interface IManagedLocationRepository
    Inherits IManagedRepository(Of IManagedLocation)

    Function GetLocationById(argId As Integer) As IManagedLocation
    Function GetAllClientLocations(argClientId As Integer) As List(Of IManagedLocation)

    Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)

End Interface
