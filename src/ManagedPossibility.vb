' Keeps one possibility record as a set of change-notifying properties, links it to an
' IManagedProduct, and copies its scalar values to and from XML child elements. Setters that
' notify go through NotifyPropertyChanged, which raises PropertyChanged with this object as the
' sender. MspObjectId and MspObjectName are the IManagedObject view of PossibilityId and
' PossibilityName and forward to those properties. StoreInXml and RetrieveFromXml use the same
' element names. RetrieveFromXml assigns through the setters, so loading raises the same change
' events as editing. The field-map methods pass the key "Possibility" to inherited helpers and
' return what those helpers return.
Imports System.ComponentModel
Imports System.Xml
Imports Interfaces.Logging
Imports MSPCore

Public Class ManagedPossibility
    Inherits ManagedObject
    Implements IManagedObject, IManagedPossibility, INotifyPropertyChanged

#Region "Fields"
    ''' <summary>
    ''' The identifier is not nullable, so a new instance reports 0 until a setter or
    ''' RetrieveFromXml assigns it.
    ''' </summary>
    Private _possibilityId As Integer = 0
    ''' <summary>
    ''' The nullable fields start as Nothing and keep that value until a setter or RetrieveFromXml
    ''' assigns one.
    ''' </summary>
    Private _targetType As Integer? = Nothing
    Private _targetId As Integer? = Nothing
    Private _lastUpdate As DateTime? = Nothing
    Private _productId As Integer? = Nothing
    Private _importance As Integer? = Nothing
    Private _quantity As Integer? = Nothing
    Private _possibilityName As String = Nothing
    Private _possibilityText As String = Nothing
    Private _lastQuoteId As Integer? = Nothing
    Private _lastQuoteDate As DateTime? = Nothing
    Private _lastQuotePrice As Double? = Nothing
    Private _lastQuoteQuantity As Integer? = Nothing
    Private ReadOnly _context As IContext
#End Region

#Region "Properties"
    Public Property PossibilityId As Integer Implements IManagedPossibility.PossibilityId
        Get
            Return _possibilityId
        End Get
        Set(value As Integer)
            If _possibilityId = value Then Return

            _possibilityId = value
            NotifyPropertyChanged("PossibilityId")
        End Set
    End Property

    Public Property TargetType As Integer? Implements IManagedPossibility.TargetType
        Get
            Return _targetType
        End Get
        Set(value As Integer?)
            ' With a nullable on either side, VB's = returns Nothing, and If treats that as False.
            ' So a change from 5 to Nothing gets past this check, and so does Nothing to Nothing,
            ' which raises TargetType even though nothing changed. The other nullable setters in
            ' this class work the same way.
            If _targetType = value Then Return

            _targetType = value
            NotifyPropertyChanged("TargetType")
        End Set
    End Property

    Public Property TargetId As Integer? Implements IManagedPossibility.TargetId
        Get
            Return _targetId
        End Get
        Set(value As Integer?)
            If _targetId = value Then Return

            _targetId = value
            NotifyPropertyChanged("TargetId")
        End Set
    End Property

    Public Property LastUpdate As DateTime? Implements IManagedPossibility.LastUpdate
        Get
            Return _lastUpdate
        End Get
        Set(value As DateTime?)
            If _lastUpdate = value Then Return

            _lastUpdate = value
            NotifyPropertyChanged("LastUpdate")
        End Set
    End Property

    Public Property ProductId As Integer? Implements IManagedPossibility.ProductId
        Get
            Return _productId
        End Get
        Set(value As Integer?)
            If _productId = value Then Return

            _productId = value
            NotifyPropertyChanged("ProductId")
        End Set
    End Property

    Public Property Importance As Integer? Implements IManagedPossibility.Importance
        Get
            Return _importance
        End Get
        Set(value As Integer?)
            If _importance = value Then Return

            _importance = value
            NotifyPropertyChanged("Importance")
        End Set
    End Property

    Public Property Quantity As Integer? Implements IManagedPossibility.Quantity
        Get
            Return _quantity
        End Get
        Set(value As Integer?)
            If _quantity = value Then Return

            _quantity = value
            NotifyPropertyChanged("Quantity")
        End Set
    End Property

    Public Property PossibilityName As String Implements IManagedPossibility.PossibilityName
        Get
            Return _possibilityName
        End Get
        Set(value As String)
            ' Is compares string references, not text. Two separate strings with the same
            ' characters still count as a change and raise the event.
            If _possibilityName Is value Then Return

            _possibilityName = value
            NotifyPropertyChanged("PossibilityName")
        End Set
    End Property

    Public Property PossibilityText As String Implements IManagedPossibility.PossibilityText
        Get
            Return _possibilityText
        End Get
        Set(value As String)
            If _possibilityText Is value Then Return

            _possibilityText = value
            NotifyPropertyChanged("PossibilityText")
        End Set
    End Property

    Public Property LastQuoteId As Integer? Implements IManagedPossibility.LastQuoteId
        Get
            Return _lastQuoteId
        End Get
        Set(value As Integer?)
            _lastQuoteId = value
        End Set
    End Property

    Public Property LastQuoteDate As DateTime? Implements IManagedPossibility.LastQuoteDate
        Get
            Return _lastQuoteDate
        End Get
        Set(value As DateTime?)
            If _lastQuoteDate = value Then Return

            _lastQuoteDate = value
            NotifyPropertyChanged("LastQuoteDate")
        End Set
    End Property

    Public Property LastQuotePrice As Double? Implements IManagedPossibility.LastQuotePrice
        Get
            Return _lastQuotePrice
        End Get
        Set(value As Double?)
            _lastQuotePrice = value
        End Set
    End Property

    Public Property LastQuoteQuantity As Integer? Implements IManagedPossibility.LastQuoteQuantity
        Get
            Return _lastQuoteQuantity
        End Get
        Set(value As Integer?)
            If _lastQuoteQuantity = value Then Return

            _lastQuoteQuantity = value
            NotifyPropertyChanged("LastQuoteQuantity")
        End Set
    End Property

    Private _product As IManagedProduct = Nothing
    ''' <summary>
    ''' Keeps ProductId in step with the product assigned here. The ProductId setter never touches
    ''' _product, so the sync only runs from Product to ProductId and the two can drift apart.
    ''' </summary>
    Public Property Product As IManagedProduct Implements IManagedPossibility.Product
        Get
            Return _product
        End Get
        Set(value As IManagedProduct)
            ' Reference check: assigning the same instance again raises no events.
            If value Is _product Then Return
            _product = value
            NotifyPropertyChanged("Product")
            ' Clearing the product resets the id to 0, not to Nothing. GetValueOrDefault treats a
            ' Nothing id as 0, so an id that is already Nothing stays Nothing and raises no
            ' ProductId event.
            If _product Is Nothing Then
                If _productId.GetValueOrDefault() <> 0 Then
                    _productId = 0
                    NotifyPropertyChanged("ProductId")
                End If
                ' Stops here, because the code below reads value.ProductId and would fail on
                ' Nothing.
                Exit Property
            End If
            ' Example: with _productId = 7 and a product whose ProductId is 42, the id becomes 42
            ' and ProductId is raised. With _productId = Nothing and a product id of 0, the check
            ' returns early and the field stays Nothing.
            If _productId.GetValueOrDefault() = value.ProductId Then Return
            ' Writes the field directly rather than the ProductId property, so the event is raised
            ' once, by the next line.
            _productId = value.ProductId
            NotifyPropertyChanged("ProductId")
        End Set
    End Property

#End Region

#Region "Control BizClass Required"

    ''' <summary>
    ''' The generic object id is the possibility id, so both names read and write the same field.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return PossibilityId
        End Get
        Set(value As Integer)
            If PossibilityId = value Then Return
            ' Going through the PossibilityId property raises PossibilityId first. The next line
            ' then raises MspObjectId, so listeners get two events in that order.
            PossibilityId = value
            NotifyPropertyChanged("MspObjectId")
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return PossibilityName
        End Get
        Set(value As String)
            ' Reference comparison, as in PossibilityName. Setting it raises PossibilityName and
            ' then MspObjectName.
            If PossibilityName Is value Then Return
            PossibilityName = value
            NotifyPropertyChanged("MspObjectName")
        End Set
    End Property


    ''' <summary>
    ''' Writes one named entry per scalar property. Each name matches a case in RetrieveFromXml, so
    ''' a stored node can be read back. Only ProductId is written, not the Product object, so a
    ''' reload does not restore Product.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As XmlNode) Implements IManagedObject.StoreInXml

        XmlHelper.ConditionalAddNameProperty(argXmlNode, "PossibilityId", PossibilityId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TargetType", TargetType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TargetId", TargetId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastUpdate", LastUpdate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProductId", ProductId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Importance", Importance)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Quantity", Quantity)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "PossibilityName", PossibilityName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "PossibilityText", PossibilityText)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastQuoteId", LastQuoteId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastQuoteDate", LastQuoteDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastQuotePrice", LastQuotePrice)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastQuoteQuantity", LastQuoteQuantity)

    End Sub

    ''' <summary>
    ''' Reads the direct children of the node in document order. Names it does not know are ignored,
    ''' and missing names leave the current values as they are. If a name appears twice, the later
    ''' value wins, because each match assigns again.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml

        ' Each child is tested against every name, since the checks are separate If statements
        ' rather than ElseIf. At most one check matches a given child.
        For Each childNode As XmlNode In argXmlNode
            ' CInt throws InvalidCastException on empty or non-numeric text and rounds fractional
            ' text to the nearest even number, so "2.5" becomes 2 and "3.5" becomes 4. An
            ' exception stops the loop, and the properties set before it keep their new values.
            If childNode.Name = "PossibilityId" Then PossibilityId = CInt(childNode.InnerText)
            If childNode.Name = "TargetType" Then TargetType = CInt(childNode.InnerText)
            If childNode.Name = "TargetId" Then TargetId = CInt(childNode.InnerText)
            ' Only the id is set here, so Product is left as it was.
            If childNode.Name = "ProductId" Then ProductId = CInt(childNode.InnerText)
            If childNode.Name = "Importance" Then Importance = CInt(childNode.InnerText)
            If childNode.Name = "Quantity" Then Quantity = CInt(childNode.InnerText)
            If childNode.Name = "PossibilityName" Then PossibilityName = childNode.InnerText
            If childNode.Name = "PossibilityText" Then PossibilityText = childNode.InnerText
            If childNode.Name = "LastQuoteId" Then LastQuoteId = CInt(childNode.InnerText)
            ' CDate parses with the current culture, so the same date text can read differently on
            ' machines with different regional settings.
            If childNode.Name = "LastUpdate" Then LastUpdate = CDate(childNode.InnerText)
            If childNode.Name = "LastQuoteDate" Then LastQuoteDate = CDate(childNode.InnerText)
            ' CDbl also uses the current culture's decimal separator.
            If childNode.Name = "LastQuotePrice" Then LastQuotePrice = CDbl(childNode.InnerText)
            If childNode.Name = "LastQuoteQuantity" Then LastQuoteQuantity = CInt(childNode.InnerText)
        Next
    End Sub

#End Region


#Region " GetValueFromFieldMap Methods "

    ''' <summary>
    ''' Delegates to the inherited resolver, keyed by FieldMapBase, and returns its result as it is.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' The key shared by all three field-map methods in this class.
    ''' </summary>
    Const FieldMapBase As String = "Possibility"

#Region " GetStaticFieldMaps "

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

#End Region

#Region " GetFieldMapInformation "

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me so the inherited helper can inspect this instance.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

#Region "Property Changed Implementation"
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this is harmless on an object nobody
    ''' is listening to.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
