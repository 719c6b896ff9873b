Option Explicit On

''' <summary>
''' Represents MobileDevice object and its values/behaviors
''' </summary>
Public Class ManagedMobileDevice
    Inherits ManagedObject
    Implements IManagedMobileDevice


#Region "Properties"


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

    Public Property OSVersion As String Implements IManagedMobileDevice.OSVersion

    Public Property PropertyStatus As ManagedEnums.MobilePropertyStatus Implements IManagedMobileDevice.PropertyStatus

    Public Property MAC As String Implements IManagedMobileDevice.MAC

    Public Property IPAddress As String Implements IManagedMobileDevice.IPAddress

    ''' <summary>
    ''' UDID and MAC are kept as plain strings with no format check.
    ''' </summary>
    Public Property UDID As String Implements IManagedMobileDevice.UDID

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

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml

    End Sub

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml

    End Sub

    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region
End Class
