' Holds one device and driver record from a computer's inventory behind IManagedComptuerDevice,
' exposed to the field-map helpers under the "Device" base name. Each property reads or writes its
' own field with no checks. The field-map functions forward to the inherited ForType helpers with
' FieldMapBase. The persistence members return constants and ignore input, in the same way as the
' BIOS record.
Imports Interfaces

Public Class ManagedComputerDevice
	Inherits ManagedObject
	Implements IManagedComptuerDevice

#Region "Class Data"

	''' <summary>
	''' Unlike the BIOS record, the two Date fields are not nullable. An unset DateUpdated or
	''' DriverDate reads as Date.MinValue (1 January 0001) rather than Nothing, so test for that
	''' value when checking whether a date was supplied.
	''' </summary>
	Private _DateUpdated As Date
	Private _DeviceType As String
	Private _DriverDate As Date
	Private _DriverFile As String
	Private _DriverName As String
	Private _DriverVersion As String
	Private _Manufacturer As String
	Private _Name As String
	Private _PNPDeviceId As String

	''' <summary>
	''' This base name is handed to each field-map helper call in this class.
	''' </summary>
	Private Const FieldMapBase As String = "Device"

#End Region

#Region "Class Properites"
	Public Property DateUpdated As Date Implements IManagedComptuerDevice.DateUpdated
		Get
			Return _DateUpdated
		End Get
		Set
			_DateUpdated = Value
		End Set
	End Property
	Public Property DeviceType As String Implements IManagedComptuerDevice.DeviceType
		Get
			Return _DeviceType
		End Get
		Set
			_DeviceType = Value
		End Set
	End Property
	Public Property DriverDate As Date Implements IManagedComptuerDevice.DriverDate
		Get
			Return _DriverDate
		End Get
		Set
			_DriverDate = Value
		End Set
	End Property
	Public Property DriverFile As String Implements IManagedComptuerDevice.DriverFile
		Get
			Return _DriverFile
		End Get
		Set
			_DriverFile = Value
		End Set
	End Property
	Public Property DriverName As String Implements IManagedComptuerDevice.DriverName
		Get
			Return _DriverName
		End Get
		Set
			_DriverName = Value
		End Set
	End Property
	Public Property DriverVersion As String Implements IManagedComptuerDevice.DriverVersion
		Get
			Return _DriverVersion
		End Get
		Set
			_DriverVersion = Value
		End Set
	End Property
	Public Property Manufacturer As String Implements IManagedComptuerDevice.Manufacturer
		Get
			Return _Manufacturer
		End Get
		Set
			_Manufacturer = Value
		End Set
	End Property
	Public Property Name As String Implements IManagedComptuerDevice.Name
		Get
			Return _Name
		End Get
		Set
			_Name = Value
		End Set
	End Property
	''' <summary>
	''' Stored verbatim. Nothing here checks its format or uniqueness, so two devices may carry the
	''' same id.
	''' </summary>
	Public Property PNPDeviceId As String Implements IManagedComptuerDevice.PNPDeviceId
		Get
			Return _PNPDeviceId
		End Get
		Set
			_PNPDeviceId = Value
		End Set
	End Property
#End Region

#Region "Field Maps"
	Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
		Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
	End Function

	Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
		Return GetStaticFieldMapNamesForType(FieldMapBase)
	End Function

	''' <summary>
	''' This is the only lookup in this class that passes the instance itself to its helper.
	''' </summary>
	Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
		Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
	End Function

#End Region

#Region "Manged Object Persistence"
	''' <summary>
	''' Always reads 0, and setting it has no effect.
	''' </summary>
	Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
		Get
			Return 0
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
	Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
		'NOP
	End Sub
	Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
		'NOP
	End Sub
#End Region
End Class
