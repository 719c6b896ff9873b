''' <summary>
''' Describes a vendor by id, name, URL, optional weight and GUID.
''' </summary>
Public Interface IManagedVendor
    Inherits IManagedObject

    Property VendorId As Integer
    Property VendorName As String
    Property VendorUrl As String
    Property VendorWeight As Integer?
    Property VendorGuid As String


End Interface
