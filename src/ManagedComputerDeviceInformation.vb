' Wraps the device list of one ManagedComputer and exposes it, along with a derived monitor count,
' to the field-map helpers under the "Devices" base name. The owning computer comes in through the
' constructor and supplies this object's persistence id and name. Devices is assigned separately
' and may stay Nothing. MonitorCount is recomputed from Devices on every read.
Imports Interfaces

Public Class ManagedComputerDeviceInformation
	Inherits ManagedObject
	Implements IManagedComputerDeviceInformation, IManagedObject

#Region "Class Data"

	Private _OwnerComputer As ManagedComputer
	Private _Devices As IList(Of IManagedComptuerDevice)

	Private Const FieldMapBase As String = "Devices"

#End Region

#Region "Class Properites"

	<UsageInformation(UsageInformationAttribute.Usage.Invisible)>
	Public Property OwnerComputer As ManagedComputer
		Get
			Return _OwnerComputer
		End Get
		Set
			_OwnerComputer = Value
		End Set
	End Property

	''' <summary>
	''' This is the only constructor. Nothing is accepted here, yet MspObjectId and MspObjectName
	''' dereference the owner, so a real computer must be set before either of them is read.
	''' </summary>
	Public Sub New(mc As ManagedComputer)
		OwnerComputer = mc
	End Sub

	<UsageInformation(UsageInformationAttribute.Usage.Invisible)>
	<ContextAccessFunctions("Computers", "GetAllInventoryDevices", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
	Public Property Devices As IList(Of IManagedComptuerDevice) Implements IManagedComputerDeviceInformation.Devices
		Get
			Return _Devices
		End Get
		Set
			_Devices = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryDevices", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Devices")>
	Public ReadOnly Property MonitorCount As Integer? Implements IManagedComputerDeviceInformation.MonitorCount
		Get
			' Returns Nothing rather than 0 when the list was never assigned, so callers can tell
			' missing data from a computer with no monitors. An empty list yields 0.
			If Devices Is Nothing Then
				Return Nothing
			End If
			Dim monitors As Integer = 0
			For Each device In Devices
				' Counts by equality on DeviceType. For example, DesktopMonitor, DesktopMonitor,
				' DiskDrive gives 2, and a device whose DeviceType is Nothing doesn't match.
				If device.DeviceType = "DesktopMonitor" Then
					monitors += 1
				End If
			Next
			Return monitors
		End Get
	End Property

#End Region

#Region "Field Maps"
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

#Region "Manged Object Persistence"
	Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
		Get
			Return OwnerComputer.ComputerId
		End Get
		Set(value As Integer)
		End Set
	End Property

	Public Property MspObjectName As String Implements IManagedObject.MspObjectName
		Get
			Return OwnerComputer.Name
		End Get
		Set(value As String)
		End Set
	End Property

	Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
		'NOP
	End Sub

	Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
		'NOP
	End Sub
#End Region
End Class
