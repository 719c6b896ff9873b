''' <summary>
''' Adds fetching products for a set of ids, and single lookups by product id or by SKU with vendor
''' id.
''' </summary>
Public Interface IManagedProductRepository
    Inherits IManagedRepository(Of IManagedProduct)

    Function GetProductsInListOfIds(ids As IEnumerable(Of Integer)) As IEnumerable(Of IManagedProduct)
    Function GetByProductId(argProductId As Integer) As IManagedProduct
    Function GetBySkuAndVendorId(argSku As String, argVendorId As Integer) As IManagedProduct

End Interface
