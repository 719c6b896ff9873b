' Describes a product with vendor id, name, description, price, SKU, type and last update, raising
' change notifications via INotifyPropertyChanged.
Imports System.ComponentModel

Public Interface IManagedProduct
    Inherits IManagedObject, INotifyPropertyChanged

    Property ProductId As Integer
    Property VendorId As Integer?
    Property ProductName As String
    Property ProductDescription As String
    Property Price As Double?
    Property ProductSku As String
    Property LastUpdate As DateTime?
    Property ProductType As Integer?

End Interface
