Option Explicit On

''' <summary>
''' Represents NetworkDevice object and its values/behaviors
''' </summary>
Public Class ManagedNetworkDevice
    Inherits ManagedObject
    Implements IManagedNetworkDevice

    Public Sub New()
        ' An unset asset date means HasValue is False, not Date.MinValue. Callers must check
        ' HasValue before reading Value.
        AssetDate = Nothing
    End Sub

#Region "Properties"

    Public Property DeviceId As Integer Implements IManagedNetworkDevice.DeviceId

    Public Property Name As String Implements IManagedNetworkDevice.Name

    Public Property LocationId As Integer Implements IManagedNetworkDevice.LocationId

    Public Property AssetDate As Date? Implements IManagedNetworkDevice.AssetDate

    Public Property MAC As String Implements IManagedNetworkDevice.MAC

    ''' <summary>
    ''' LastContact is also nullable and starts with no value. Check HasValue before reading it.
    ''' </summary>
    Public Property LastContact As Date? Implements IManagedNetworkDevice.LastContact

    Public Property IPAddress As String Implements IManagedNetworkDevice.IPAddress

    Public Property DeviceType As ManagedEnums.NetworkDeviceType Implements IManagedNetworkDevice.DeviceType

    Public Property OS As String Implements IManagedNetworkDevice.OS

    Public Property ManufacturerName As String Implements IManagedNetworkDevice.ManufacturerName

    Public Property Sync As Integer Implements IManagedNetworkDevice.Sync

    Public Property ModelName As String Implements IManagedNetworkDevice.ModelName

    Public Property OpenPorts As String Implements IManagedNetworkDevice.OpenPorts

#End Region

#Region " Explicitly Implemented functions "


    ''' <summary>
    ''' The IMspObject id is DeviceId, so setting either property changes both.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return DeviceId
        End Get
        Set(value As Integer)
            DeviceId = value
        End Set
    End Property

    ''' <summary>
    ''' The IMspObject name is Name, and both properties read and write the same value.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub

#Region "IFieldMap Functions"

    ''' <summary>
    ''' Field map prefix passed to the shared helpers, so lookups resolve against the names
    ''' registered under "NetworkDevice".
    ''' </summary>
    Private Const FieldMapBase As String = "NetworkDevice"

    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
