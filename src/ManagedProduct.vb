' Keeps one product record as change-notifying properties and copies most of them to and from XML
' child elements, in the same pattern as ManagedPossibility. Each property setter reports its own
' name through NotifyPropertyChanged. MspObjectId and MspObjectName forward to ProductId and
' ProductName. RetrieveFromXml assigns through the setters, so loading raises change events. The
' field-map methods pass the key "ManagedProduct" to inherited helpers.
Imports System.ComponentModel
Imports System.Xml
Imports Interfaces.Logging
Imports MSPCore


Public Class ManagedProduct
    Inherits ManagedObject
    Implements IManagedObject, IManagedProduct, INotifyPropertyChanged

#Region "Fields"
    ''' <summary>
    ''' Not nullable, so it is 0 until assigned. ManagedPossibility.Product copies this value into
    ''' its own ProductId.
    ''' </summary>
    Private _productId As Integer = 0
    Private _vendorId As Integer?
    Private _lastUpdate As DateTime?
    Private _productName As String
    Private _productDescription As String
    Private _price As Double?
    Private _productSku As String
    Private _productType As Integer?
#End Region

#Region "Properties"
    Public Property ProductId As Integer Implements IManagedProduct.ProductId
        Get
            Return _productId
        End Get
        Set(value As Integer)
            If _productId = value Then Return

            _productId = value
            NotifyPropertyChanged("ProductId")
        End Set
    End Property

    Public Property VendorId As Integer? Implements IManagedProduct.VendorId
        Get
            Return _vendorId
        End Get
        Set(value As Integer?)
            ' When either side is Nothing, = returns Nothing, which If treats as False. A change
            ' to or from Nothing therefore always gets through, and so does Nothing to Nothing.
            ' The other nullable setters here behave the same way.
            If _vendorId = value Then Return

            _vendorId = value
            NotifyPropertyChanged("VendorId")

        End Set
    End Property

    Public Property LastUpdate As DateTime? Implements IManagedProduct.LastUpdate
        Get
            Return _lastUpdate
        End Get
        Set(value As DateTime?)
            If _lastUpdate = value Then Return

            _lastUpdate = value
            NotifyPropertyChanged("LastUpdate")
        End Set
    End Property

    Public Property ProductName As String Implements IManagedProduct.ProductName
        Get
            Return _productName
        End Get
        Set(value As String)
            ' Is compares references, so an equal string in a different instance still counts as a
            ' change.
            If _productName Is value Then Return
            _productName = value
            NotifyPropertyChanged("ProductName")
        End Set
    End Property

    Public Property ProductDescription As String Implements IManagedProduct.ProductDescription
        Get
            Return _productDescription
        End Get
        Set(value As String)
            If _productDescription Is value Then Return
            _productDescription = value
            NotifyPropertyChanged("ProductDescription")
        End Set
    End Property

    Public Property Price As Double? Implements IManagedProduct.Price
        Get
            Return _price
        End Get
        Set(value As Double?)
            If _price = value Then Return
            _price = value
            NotifyPropertyChanged("Price")
        End Set
    End Property

    Public Property ProductSku As String Implements IManagedProduct.ProductSku
        Get
            Return _productSku
        End Get
        Set(value As String)
            If _productSku Is value Then Return
            _productSku = value
            NotifyPropertyChanged("ProductSku")
        End Set
    End Property

    Public Property ProductType As Integer? Implements IManagedProduct.ProductType
        Get
            Return _productType
        End Get
        Set(value As Integer?)
            If _productType = value Then Return
            _productType = value
            NotifyPropertyChanged("ProductType")
        End Set
    End Property


#End Region

#Region "Control BizClass Required"

    ''' <summary>
    ''' Reads and writes ProductId. Setting it raises ProductId and then MspObjectId.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return ProductId
        End Get
        Set(value As Integer)
            If ProductId = value Then Return
            ProductId = value
            NotifyPropertyChanged("MspObjectId")
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return ProductName
        End Get
        Set(value As String)
            ' Unlike ProductName's own setter, this one uses =, which compares text. VB's = treats
            ' Nothing and "" as equal, so setting "" while the name is Nothing returns here with
            ' no change and no events.
            If ProductName = value Then Return
            ProductName = value
            NotifyPropertyChanged("MspObjectName")

        End Set
    End Property


    ''' <summary>
    ''' Writes the entries that RetrieveFromXml reads back. LastUpdate is neither written here nor
    ''' read there, so it does not survive a store and reload.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As XmlNode) Implements IManagedObject.StoreInXml

        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductId", ProductId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "VendorId", VendorId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductName", ProductName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductDescription", ProductDescription)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Price", Price)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductSku", ProductSku)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductType", ProductType)

    End Sub

    ''' <summary>
    ''' Visits every direct child and assigns the ones it recognizes through their setters. Unknown
    ''' names are skipped, missing ones leave values untouched, and a repeated name ends with its
    ''' last value.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml

        For Each childNode As XmlNode In argXmlNode
            ' CInt throws on empty or non-numeric text and uses banker's rounding on fractions. A
            ' throw ends the loop with the earlier assignments already applied.
            If childNode.Name = "ProductId" Then ProductId = CInt(childNode.InnerText)
            If childNode.Name = "VendorId" Then VendorId = CInt(childNode.InnerText)
            If childNode.Name = "ProductName" Then ProductName = childNode.InnerText
            If childNode.Name = "ProductDescription" Then ProductDescription = childNode.InnerText
            ' CDbl uses the current culture, so the decimal separator in the stored text must
            ' match the reading machine's settings.
            If childNode.Name = "Price" Then Price = CDbl(childNode.InnerText)
            If childNode.Name = "ProductSku" Then ProductSku = childNode.InnerText
            If childNode.Name = "ProductType" Then ProductType = CInt(childNode.InnerText)
        Next

    End Sub

#End Region

#Region "Property Changed Implementation"
    ''' <summary>
    ''' Raises the event with this object as sender. With no handlers attached, RaiseEvent is a
    ''' no-op.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " GetValueFromFieldMap Methods "

    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' The type key used by all three field-map methods here. It differs in form from
    ''' ManagedPossibility's "Possibility", so each class names its own key.
    ''' </summary>
    Const FieldMapBase As String = "ManagedProduct"

#Region " GetStaticFieldMaps "

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

#End Region

#Region " GetFieldMapInformation "

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me so the inherited helper can read this instance's values.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
