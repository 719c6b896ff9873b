''' <summary>
''' Holds an opportunity's ID and name plus five lists of related vendors, products, possibilities,
''' computers and clients, and reads and writes them as XML. The Ensure methods add a related item
''' only when no listed item has the same ID, while RetrieveFromXml appends every parsed child.
''' Field-map access is delegated to ManagedObject under the root segment "Opportunity". MspObjectId
''' and MspObjectName forward to OpportunityId and OpportunityName.
''' </summary>
Public Class ManagedOpportunity
    Inherits ManagedObject
    Implements IManagedObject

    Private _opportunityId As Integer
    Private _opportunityName As String
    ''' <summary>
    ''' The list fields are created with the object and exposed only through read-only properties,
    ''' so callers can change their contents but cannot replace the lists.
    ''' </summary>
    Private _vendorList As New List(Of IManagedVendor)
    Private _productList As New List(Of IManagedProduct)
    Private _possibilityList As New List(Of IManagedPossibility)
    Private _computerList As New List(Of IManagedComputer)
    Private _clientList As New List(Of IManagedClient)

    Public Property OpportunityId As Integer
        Get
            Return _opportunityId
        End Get
        Set(value As Integer)
            _opportunityId = value
        End Set
    End Property

    Public Property OpportunityName As String
        Get
            Return _opportunityName
        End Get
        Set(value As String)
            _opportunityName = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list object itself, so callers' additions are visible here and are written out
    ''' by StoreInXml; the other four list properties behave the same way.
    ''' </summary>
    Public ReadOnly Property VendorList As List(Of IManagedVendor)
        Get
            Return _vendorList
        End Get
    End Property

    Public ReadOnly Property ProductList As List(Of IManagedProduct)
        Get
            Return _productList
        End Get
    End Property

    Public ReadOnly Property PossibilityList As List(Of IManagedPossibility)
        Get
            Return _possibilityList
        End Get
    End Property

    Public ReadOnly Property ComputerList As List(Of IManagedComputer)
        Get
            Return _computerList
        End Get
    End Property

    Public ReadOnly Property ClientList As List(Of IManagedClient)
        Get
            Return _clientList
        End Get
    End Property

    ''' <summary>
    ''' Linear scan by VendorId: when a match exists, the listed entry is kept and argVendor is
    ''' dropped, so the first object seen for an ID wins. The four Ensure methods below apply the
    ''' same rule with their own ID.
    ''' </summary>
    Public Sub EnsureVendorExists(argVendor As IManagedVendor)
        For Each ven In _vendorList
            If (ven.VendorId = argVendor.VendorId) Then
                Return
            End If
        Next
        _vendorList.Add(argVendor)
    End Sub

    Public Sub EnsureProductExists(argProduct As IManagedProduct)
        For Each prod In _productList
            If (prod.ProductId = argProduct.ProductId) Then
                Return
            End If
        Next
        _productList.Add(argProduct)
    End Sub

    Public Sub EnsurePossibilityExists(argPossibility As IManagedPossibility)
        For Each poss In _possibilityList
            If (poss.PossibilityId = argPossibility.PossibilityId) Then
                Return
            End If
        Next
        _possibilityList.Add(argPossibility)
    End Sub

    Public Sub EnsureComputerExists(argComputer As IManagedComputer)
        For Each comp In _computerList
            If (comp.ComputerId = argComputer.ComputerId) Then
                Return
            End If
        Next
        _computerList.Add(argComputer)
    End Sub

    Public Sub EnsureClientExists(argClient As IManagedClient)
        For Each cli In _clientList
            If (cli.ClientId = argClient.ClientId) Then
                Return
            End If
        Next
        _clientList.Add(argClient)
    End Sub

#Region "IManagedObject"
    ''' <summary>
    ''' Field-map lazy loads that use ManagedObjectId pass this value, which is OpportunityId.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return OpportunityId
        End Get
        Set(value As Integer)
            OpportunityId = value
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return OpportunityName
        End Get
        Set(value As String)
            OpportunityName = value
        End Set
    End Property
    ''' <summary>
    ''' Walks the direct children once; elements with unrecognized names are skipped.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim current As System.Xml.XmlNode = argXmlNode.FirstChild
        While (current IsNot Nothing)
            If (current.Name = "OpportunityName") Then
                OpportunityName = current.InnerText
            End If
            If (current.Name = "OpportunityId") Then
                ' InnerText is converted to Integer implicitly, so non-numeric text throws
                ' InvalidCastException.
                OpportunityId = current.InnerText
            End If
            If (current.Name = "Vendors") Then
                ' Each child element becomes one vendor regardless of its own name. It is appended
                ' without the ID check the Ensure methods apply, so reading into an object that
                ' already has vendors keeps the old entries alongside the new ones; the four
                ' groups below work the same way.
                Dim childNode As System.Xml.XmlNode = current.FirstChild
                While (childNode IsNot Nothing)
                    Dim nextVendor As New ManagedVendor
                    nextVendor.RetrieveFromXml(childNode)
                    _vendorList.Add(nextVendor)
                    childNode = childNode.NextSibling
                End While
            End If
            If (current.Name = "Products") Then
                Dim childNode As System.Xml.XmlNode = current.FirstChild
                While (childNode IsNot Nothing)
                    Dim nextProduct As New ManagedProduct
                    nextProduct.RetrieveFromXml(childNode)
                    _productList.Add(nextProduct)
                    childNode = childNode.NextSibling
                End While
            End If
            If (current.Name = "Possibilities") Then
                Dim childNode As System.Xml.XmlNode = current.FirstChild
                While (childNode IsNot Nothing)
                    Dim nextPossibility As New ManagedPossibility
                    nextPossibility.RetrieveFromXml(childNode)
                    _possibilityList.Add(nextPossibility)
                    childNode = childNode.NextSibling
                End While
            End If
            If (current.Name = "Computers") Then
                Dim childNode As System.Xml.XmlNode = current.FirstChild
                While (childNode IsNot Nothing)
                    Dim nextComputer As New ManagedComputer
                    nextComputer.RetrieveFromXml(childNode)
                    _computerList.Add(nextComputer)
                    childNode = childNode.NextSibling
                End While
            End If
            If (current.Name = "Clients") Then
                Dim childNode As System.Xml.XmlNode = current.FirstChild
                While (childNode IsNot Nothing)
                    Dim nextClient As New ManagedClient
                    nextClient.RetrieveFromXml(childNode)
                    _clientList.Add(nextClient)
                    childNode = childNode.NextSibling
                End While
            End If
            current = current.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Writes the element names RetrieveFromXml reads. A group element is requested for every list
    ''' even when it is empty, and each item is wrapped in a singular element whose name the reader
    ''' ignores.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "OpportunityName", OpportunityName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "OpportunityId", OpportunityId)
        Dim vendorNode As System.Xml.XmlElement = XmlHelper.AddChildElement(argXmlNode, "Vendors")
        For Each ven In VendorList
            Dim nextNode As System.Xml.XmlElement = XmlHelper.AddChildElement(vendorNode, "Vendor")
            ven.StoreInXml(nextNode)
        Next
        Dim productNode As System.Xml.XmlElement = XmlHelper.AddChildElement(argXmlNode, "Products")
        For Each prod In ProductList
            Dim nextNode As System.Xml.XmlElement = XmlHelper.AddChildElement(productNode, "Product")
            prod.StoreInXml(nextNode)
        Next
        Dim possNode As System.Xml.XmlElement = XmlHelper.AddChildElement(argXmlNode, "Possibilities")
        For Each poss In PossibilityList
            Dim nextNode As System.Xml.XmlElement = XmlHelper.AddChildElement(possNode, "Possibility")
            poss.StoreInXml(nextNode)
        Next
        Dim computerNode As System.Xml.XmlElement = XmlHelper.AddChildElement(argXmlNode, "Computers")
        For Each comp In ComputerList
            Dim nextNode As System.Xml.XmlElement = XmlHelper.AddChildElement(computerNode, "Computer")
            comp.StoreInXml(nextNode)
        Next
        Dim clientNode As System.Xml.XmlElement = XmlHelper.AddChildElement(argXmlNode, "Clients")
        For Each cli In ClientList
            Dim nextNode As System.Xml.XmlElement = XmlHelper.AddChildElement(clientNode, "Client")
            cli.StoreInXml(nextNode)
        Next
    End Sub

    ''' <summary>
    ''' Every map handled by this type must start with "Opportunity.", for example
    ''' "Opportunity.OpportunityName".
    ''' </summary>
    Private Const FieldMapBase As String = "Opportunity"
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return Me.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function
    ''' <summary>
    ''' Names come from current values, so the list properties appear as single names and are not
    ''' expanded per item.
    ''' </summary>
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region
End Class
