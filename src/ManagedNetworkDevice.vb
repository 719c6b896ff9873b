Option Explicit On

''' <summary>
''' Represents NetworkDevice object and its values/behaviors
''' </summary>
Public Class ManagedNetworkDevice
    Inherits ManagedObject
    Implements IManagedNetworkDevice

    ''' <summary>
    ''' Only AssetDate is set here. The other properties keep their type defaults: zero for the
    ''' Integer properties and for DeviceType, Nothing for the strings, and no value for
    ''' LastContact.
    ''' </summary>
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

    ''' <summary>
    ''' Sync is an integer loaded with CInt, so its element text must be a whole number in the
    ''' Integer range.
    ''' </summary>
    Public Property Sync As Integer Implements IManagedNetworkDevice.Sync

    Public Property ModelName As String Implements IManagedNetworkDevice.ModelName

    ''' <summary>
    ''' OpenPorts is one free-text string. It is not split or parsed into port numbers here.
    ''' </summary>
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

    ''' <summary>
    ''' Reads direct children by name. Unknown elements are ignored, and a repeated element keeps
    ''' its last value. If a date element is absent, AssetDate or LastContact keeps whatever it
    ''' held, which is no value on a new object.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As Xml.XmlNode = argXmlNode.FirstChild
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                Case NameOf(DeviceId) : DeviceId = CInt(xmlChildNode.InnerText)
                Case NameOf(Name) : Name = xmlChildNode.InnerText
                Case NameOf(LocationId) : LocationId = CInt(xmlChildNode.InnerText)
                ' CDate reads the text with the current culture's date rules, so day and month
                ' order depends on the machine. Empty or unparseable text throws
                ' InvalidCastException. A successful parse always leaves HasValue True.
                Case NameOf(AssetDate) : AssetDate = CDate(xmlChildNode.InnerText)
                Case NameOf(MAC) : MAC = xmlChildNode.InnerText
                ' LastContact is parsed the same way. Once loaded it cannot be cleared back to no
                ' value through this method.
                Case NameOf(LastContact) : LastContact = CDate(xmlChildNode.InnerText)
                Case NameOf(IPAddress) : IPAddress = xmlChildNode.InnerText
                ' Enum.Parse accepts a member name (case-sensitive) or a numeric string. Unknown
                ' names or empty text throw ArgumentException.
                Case NameOf(DeviceType) : DeviceType = CType([Enum].Parse(GetType(ManagedEnums.NetworkDeviceType), xmlChildNode.InnerText), ManagedEnums.NetworkDeviceType)
                Case NameOf(OS) : OS = xmlChildNode.InnerText
                Case NameOf(ManufacturerName) : ManufacturerName = xmlChildNode.InnerText
                Case NameOf(Sync) : Sync = CInt(xmlChildNode.InnerText)
                Case NameOf(ModelName) : ModelName = xmlChildNode.InnerText
                Case NameOf(OpenPorts) : OpenPorts = xmlChildNode.InnerText
            End Select
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Writes each property under the name RetrieveFromXml matches. The two dates are passed as
    ''' nullable values, so whether an unset date produces an element is decided by
    ''' ConditionalAddNameProperty.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DeviceId), DeviceId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Name), Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(LocationId), LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AssetDate), AssetDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(MAC), MAC)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(LastContact), LastContact)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(IPAddress), IPAddress)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DeviceType), DeviceType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(OS), OS)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ManufacturerName), ManufacturerName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Sync), Sync)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ModelName), ModelName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(OpenPorts), OpenPorts)
    End Sub

#Region "IFieldMap Functions"

    ''' <summary>
    ''' Field map prefix passed to the shared helpers, so lookups resolve against the names
    ''' registered under "NetworkDevice".
    ''' </summary>
    Private Const FieldMapBase As String = "NetworkDevice"

    ''' <summary>
    ''' Forwards to the shared helper under the "NetworkDevice" prefix, with context and
    ''' doComparerOverride passed through unchanged.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        ' Returns the names the helper holds for the "NetworkDevice" prefix, unmodified.
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me so the helper can resolve the field map against this device instance and the
        ' given data context.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
