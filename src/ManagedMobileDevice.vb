Option Explicit On

''' <summary>
''' Represents MobileDevice object and its values/behaviors
''' </summary>
Public Class ManagedMobileDevice
    Inherits ManagedObject
    Implements IManagedMobileDevice


#Region "Properties"


    ''' <summary>
    ''' ClientId, ContactId and LocationId are separate integers. Nothing in this class checks that
    ''' they agree with each other.
    ''' </summary>
    Public Property ClientId As Integer Implements IManagedMobileDevice.ClientId

    Public Property ContactId As Integer Implements IManagedMobileDevice.ContactId

    Public Property DeviceName As String Implements IManagedMobileDevice.DeviceName

    Public Property LocationId As Integer Implements IManagedMobileDevice.LocationId

    Public Property MobileId As Integer Implements IManagedMobileDevice.MobileId

    Public Property ModelName As String Implements IManagedMobileDevice.ModelName

    ''' <summary>
    ''' OS, DeviceType and PropertyStatus are enum values. .NET does not range-check enums, so
    ''' an integer outside the defined members can still be stored.
    ''' </summary>
    Public Property OS As ManagedEnums.MobileOperatingSystem Implements IManagedMobileDevice.OS

    Public Property DeviceType As ManagedEnums.MobileDeviceType Implements IManagedMobileDevice.DeviceType

    ''' <summary>
    ''' OSVersion is free text and is not checked against the OS enum value.
    ''' </summary>
    Public Property OSVersion As String Implements IManagedMobileDevice.OSVersion

    Public Property PropertyStatus As ManagedEnums.MobilePropertyStatus Implements IManagedMobileDevice.PropertyStatus

    Public Property MAC As String Implements IManagedMobileDevice.MAC

    ''' <summary>
    ''' IPAddress is kept as a plain string, with no address parsing or validation.
    ''' </summary>
    Public Property IPAddress As String Implements IManagedMobileDevice.IPAddress

    ''' <summary>
    ''' UDID and MAC are kept as plain strings with no format check.
    ''' </summary>
    Public Property UDID As String Implements IManagedMobileDevice.UDID

    ''' <summary>
    ''' CPUCoreCount starts at zero when not loaded. Zero is also what a source value of "0" gives,
    ''' so the two cases cannot be told apart.
    ''' </summary>
    Public Property CPUCoreCount As Integer Implements IManagedMobileDevice.CPUCoreCount

    Public Property CPUType As String Implements IManagedMobileDevice.CPUType

    ''' <summary>
    ''' DiskTotal and TotalMemory are Integer, so any value above 2,147,483,647 in the source's
    ''' unit cannot be held.
    ''' </summary>
    Public Property DiskTotal As Integer Implements IManagedMobileDevice.DiskTotal

    Public Property ManufacturerName As String Implements IManagedMobileDevice.ManufacturerName

    Public Property PhoneNumber As String Implements IManagedMobileDevice.PhoneNumber

    Public Property TotalMemory As Integer Implements IManagedMobileDevice.TotalMemory


#End Region

#Region " Explicitly Implemented functions "

    ''' <summary>
    ''' The IMspObject id is MobileId, so setting either property changes both.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return MobileId
        End Get
        Set(value As Integer)
            MobileId = value
        End Set
    End Property

    ''' <summary>
    ''' The IMspObject name is DeviceName, not ModelName. Setting MspObjectName overwrites
    ''' DeviceName.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return DeviceName
        End Get
        Set(value As String)
            DeviceName = value
        End Set
    End Property

    ''' <summary>
    ''' Field map prefix passed to the shared helpers, so lookups resolve against the names
    ''' registered under "MobileDevice".
    ''' </summary>
    Private Const FieldMapBase As String = "MobileDevice"

    ''' <summary>
    ''' Writes each property under the same NameOf name that RetrieveFromXml matches, so a new
    ''' property needs a line in both methods. The enum values are handed to the helper as enums.
    ''' The format used to write them is decided by the helper.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ClientId), ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ContactId), ContactId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DeviceName), DeviceName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(LocationId), LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(MobileId), MobileId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ModelName), ModelName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(OS), OS)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DeviceType), DeviceType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(OSVersion), OSVersion)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(PropertyStatus), PropertyStatus)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(MAC), MAC)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(IPAddress), IPAddress)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(UDID), UDID)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(CPUCoreCount), CPUCoreCount)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(CPUType), CPUType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DiskTotal), DiskTotal)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ManufacturerName), ManufacturerName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(PhoneNumber), PhoneNumber)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(TotalMemory), TotalMemory)
    End Sub

    ''' <summary>
    ''' Walks only the direct children of argXmlNode. Unknown element names are ignored, absent ones
    ''' leave the current value in place, and for a repeated element the last occurrence wins.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As Xml.XmlNode = argXmlNode.FirstChild
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                Case NameOf(ClientId) : ClientId = CInt(xmlChildNode.InnerText)
                Case NameOf(ContactId) : ContactId = CInt(xmlChildNode.InnerText)
                Case NameOf(DeviceName) : DeviceName = xmlChildNode.InnerText
                Case NameOf(LocationId) : LocationId = CInt(xmlChildNode.InnerText)
                Case NameOf(MobileId) : MobileId = CInt(xmlChildNode.InnerText)
                Case NameOf(ModelName) : ModelName = xmlChildNode.InnerText
                ' Enum.Parse accepts either a member name or a numeric string. A numeric string is
                ' accepted even when no member has that value. An unknown name or empty text
                ' throws ArgumentException. Name matching is case-sensitive with this overload.
                Case NameOf(OS) : OS = CType([Enum].Parse(GetType(ManagedEnums.MobileOperatingSystem), xmlChildNode.InnerText), ManagedEnums.MobileOperatingSystem)
                ' DeviceType follows the same Enum.Parse rules as OS, so the name must match a
                ' MobileDeviceType member in exact case.
                Case NameOf(DeviceType) : DeviceType = CType([Enum].Parse(GetType(ManagedEnums.MobileDeviceType), xmlChildNode.InnerText), ManagedEnums.MobileDeviceType)
                Case NameOf(OSVersion) : OSVersion = xmlChildNode.InnerText
                ' PropertyStatus uses the same parsing, so a stored numeric value such as "99" is
                ' loaded even if MobilePropertyStatus defines no member for it.
                Case NameOf(PropertyStatus) : PropertyStatus = CType([Enum].Parse(GetType(ManagedEnums.MobilePropertyStatus), xmlChildNode.InnerText), ManagedEnums.MobilePropertyStatus)
                Case NameOf(MAC) : MAC = xmlChildNode.InnerText
                Case NameOf(IPAddress) : IPAddress = xmlChildNode.InnerText
                Case NameOf(UDID) : UDID = xmlChildNode.InnerText
                Case NameOf(CPUCoreCount) : CPUCoreCount = CInt(xmlChildNode.InnerText)
                Case NameOf(CPUType) : CPUType = xmlChildNode.InnerText
                ' Text beyond the Integer range, such as "3000000000", makes CInt throw
                ' OverflowException. The whole load stops at that element. Properties read before
                ' it keep their new values.
                Case NameOf(DiskTotal) : DiskTotal = CInt(xmlChildNode.InnerText)
                Case NameOf(ManufacturerName) : ManufacturerName = xmlChildNode.InnerText
                Case NameOf(PhoneNumber) : PhoneNumber = xmlChildNode.InnerText
                Case NameOf(TotalMemory) : TotalMemory = CInt(xmlChildNode.InnerText)
            End Select
            ' The loop ends once NextSibling returns Nothing. Non-element nodes are visited but
            ' match no case.
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Forwards to the shared helper under the "MobileDevice" prefix, with context and
    ''' doComparerOverride passed through unchanged.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        ' The static field map names are whatever the helper has for the "MobileDevice" prefix.
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me so the helper can resolve the field map against this device's current values.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region
End Class
