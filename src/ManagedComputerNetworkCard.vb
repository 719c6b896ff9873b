''' <summary>
''' Holds one network adapter's inventory values as plain auto-properties and exposes them to the
''' field-map machinery inherited from ManagedObject. Each of the three field-map methods forwards
''' its arguments, plus the fixed key NetworkCard, to the matching inherited helper, passing Me
''' where the helper takes the object itself. The object-storage members keep no state: MspObjectId
''' always reads 0, MspObjectName always reads an empty string, both setters discard the value, and
''' the XML methods leave the node untouched.
''' </summary>
Public Class ManagedComputerNetworkCard
    Inherits ManagedObject
    Implements IManagedComputerNetworkCard
    ''' <summary>
    ''' This key is passed to every inherited field-map helper below, and each inventory class
    ''' passes its own, so changing it affects this class's lookups alone.
    ''' </summary>
    Private Const FieldMapBase As String = "NetworkCard"
    Public Property AdapterType() As String Implements IManagedComputerNetworkCard.AdapterType
    ''' <summary>
    ''' DateUpdated is a non-nullable Date, so a card never given one reads Date.MinValue rather
    ''' than null.
    ''' </summary>
    Public Property DateUpdated() As Date Implements IManagedComputerNetworkCard.DateUpdated
    Public Property Gateway() As String Implements IManagedComputerNetworkCard.Gateway
    Public Property IPAddress() As String Implements IManagedComputerNetworkCard.IPAddress
    Public Property MAC() As String Implements IManagedComputerNetworkCard.MAC
    Public Property NetMask() As String Implements IManagedComputerNetworkCard.NetMask
    Public Property PNPDeviceId() As String Implements IManagedComputerNetworkCard.PNPDeviceId
    ''' <summary>
    ''' Pulled from NetworkItems.Description
    ''' </summary>
    Public Property Description() As String Implements IManagedComputerNetworkCard.Description
    ''' <summary>
    ''' Pulled from NetworkItems.DHCPEnabled
    ''' </summary>
    Public Property DHCPEnabled() As Boolean Implements IManagedComputerNetworkCard.DHCPEnabled

    ' SQL Mapping File Methods
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#Region "Object Storage Methods"
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            ' Return Nothing on an Integer yields 0 in Visual Basic, so every card reports id 0
            ' whatever was assigned.
            Return Nothing
        End Get
        Set(value As Integer)

        End Set
    End Property
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property
    ''' <summary>
    ''' The node is neither read nor written, so no value of this object passes through XML.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        ' Do nothing
    End Sub
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        ' Do nothing
    End Sub
#End Region
End Class
