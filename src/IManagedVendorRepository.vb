''' <summary>
''' Adds single-vendor lookups by integer id or by GUID string.
''' </summary>
Public Interface IManagedVendorRepository
    Inherits IManagedRepository(Of IManagedVendor)

    Function GetByVendorId(ID As Integer) As IManagedVendor
    Function GetByVendorGuid(argGuid As String) As IManagedVendor

End Interface
