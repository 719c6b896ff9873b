Imports Interfaces

''' <summary>
''' Holds chassis and motherboard inventory for one computer. Its persistence id and name come
''' from OwnerComputer, not from the fields here.
''' </summary>
Public Class ManagedComputerChassis
	Inherits ManagedObject
	Implements IManagedComputerInventoryChassis

#Region "Class Data"

	''' <summary>
	''' Must be set before MspObjectId or MspObjectName is read. Both dereference it and throw
	''' NullReferenceException while it is Nothing.
	''' </summary>
	Private _OwnerComputer As ManagedComputer

	''' <summary>
	''' Backing fields for the interface properties. The nullable ones start with no value, so a
	''' chassis that was never loaded reads as Nothing rather than 0 or an empty string.
	''' </summary>
	Private _assetTag As String = Nothing
	Private _chassisLock As Integer? = Nothing
	Private _chassisType As String = Nothing
	''' <summary>
	''' Nothing assigned to a non-nullable Integer is 0. ComputerId therefore defaults to 0
	''' rather than to a missing value, unlike the nullable fields around it.
	''' </summary>
	Private _computerId As Integer = Nothing
	''' <summary>
	''' Holds whatever date the first list entry carried. No setter in this class stamps it when
	''' other values change.
	''' </summary>
	Private _dateUpdated As DateTime? = Nothing
	Private _family As String = Nothing
	''' <summary>
	''' It has no initializer, but a nullable Integer field starts as Nothing anyway, so it behaves
	''' like the explicitly initialized fields around it.
	''' </summary>
	Private _heightUnits As Integer?
	Private _manufacturer As String = Nothing
	Private _mbManufacturer As String = Nothing
	Private _mbProduct As String = Nothing
	Private _mbSerialNumber As String = Nothing
	Private _mbVersion As String = Nothing
	Private _powerSupplyBootState As Integer? = Nothing
	Private _productName As String = Nothing
	Private _serialNumber As String = Nothing
	Private _skuNumber As String = Nothing
	Private _systemBootState As Integer? = Nothing
	Private _thermalBootState As Integer? = Nothing
	Private _uuid As String = Nothing
	Private _version As String = Nothing
	''' <summary>
	''' Starts as Nothing. The getter returns this same list instance, so changes made through
	''' it affect this object.
	''' </summary>
	Private _Chassis As IList(Of IManagedComputerInventoryChassis)

	''' <summary>
	''' The same constant is passed to all three field-map helpers below, so value lookup, name
	''' listing and map information all resolve against one type key.
	''' </summary>
	Private Const FieldMapBase As String = "Chassis"
#End Region


#Region "Class Properites"

	''' <summary>
	''' Goes through the OwnerComputer property rather than the field; the setter is a plain
	''' assignment, so the effect is the same today.
	''' </summary>
	Public Sub New(mc As ManagedComputer)
		OwnerComputer = mc
	End Sub

	''' <summary>
	''' Leaves OwnerComputer as Nothing; assign it before anything reads MspObjectId or
	''' MspObjectName.
	''' </summary>
	Public Sub New()
	End Sub

	<UsageInformation(UsageInformationAttribute.Usage.Invisible)>
	Public Property OwnerComputer As ManagedComputer
		Get
			Return _OwnerComputer
		End Get
		Set
			' There is no check here. MspObjectId and MspObjectName read through this value on
			' every access, so replacing the owner changes both at once.
			_OwnerComputer = Value
		End Set
	End Property

	''' <summary>
	''' AssetTag is one of the values the Chassis setter overwrites from the first list entry. A
	''' value assigned here directly lasts only until the next non-empty list is assigned.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property AssetTag As String Implements IManagedComputerInventoryChassis.AssetTag
		Get
			Return _assetTag
		End Get
		Set
			_assetTag = Value
		End Set
	End Property

	''' <summary>
	''' Nullable, so a missing lock value (Nothing) stays distinct from a reported 0.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property ChassisLock As Integer? Implements IManagedComputerInventoryChassis.ChassisLock
		Get
			Return _chassisLock
		End Get
		Set
			_chassisLock = Value
		End Set
	End Property

	''' <summary>
	''' Names the same context call as Chassis below and differs only in its last argument, as do
	''' the other chassis values: each loads the list into Chassis, whose setter copies the first
	''' saved chassis's values here. Keep them in step when the call changes.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property ChassisType As String Implements IManagedComputerInventoryChassis.ChassisType
		Get
			Return _chassisType
		End Get
		Set
			_chassisType = Value
		End Set
	End Property

	''' <summary>
	''' Unlike the scalar properties, this one's setter has side effects. Assigning it both stores
	''' the list and refreshes every scalar chassis value.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
	Public Property Chassis As IList(Of IManagedComputerInventoryChassis) Implements IManagedComputerInventoryChassis.Chassis
		Get
			Return _Chassis
		End Get
		Set
			' The list is stored before the emptiness check. Assigning Nothing or an empty list
			' therefore replaces the list but leaves every scalar value from an earlier load in
			' place. For example, if AssetTag was "A1" from a previous list, it stays "A1" after
			' Chassis = an empty list.
			_Chassis = Value
			' AndAlso short-circuits, so Count is never read on a Nothing list.
			If Value IsNot Nothing AndAlso Value.Count > 0 Then
				' Only element 0 is copied. With a two-entry list, the second chassis's values are
				' reachable only through Chassis(1), not through this object's own properties.
				With Value(0)
					' The copy goes through the property setters rather than the fields. Any logic
					' later added to a setter will also run here, once per list assignment.
					AssetTag = .AssetTag
					ChassisLock = .ChassisLock
					ChassisType = .ChassisType
					' Unlike its neighbours, ComputerId carries no ContextAccessFunctions
					' attribute. Its value arrives only through this copy or a direct assignment.
					ComputerId = .ComputerId
					DateUpdated = .DateUpdated
					Family = .Family
					HeightUnits = .HeightUnits
					Manufacturer = .Manufacturer
					MbManufacturer = .MbManufacturer
					MbProduct = .MbProduct
					MbSerialNumber = .MbSerialNumber
					MbVersion = .MbVersion
					PowerSupplyBootState = .PowerSupplyBootState
					ProductName = .ProductName
					SerialNumber = .SerialNumber
					SkuNumber = .SkuNumber
					SystemBootState = .SystemBootState
					ThermalBootState = .ThermalBootState
					Uuid = .Uuid
					Version = .Version
				End With
			End If
		End Set
	End Property

	''' <summary>
	''' Independent of OwnerComputer.ComputerId. MspObjectId reads the owner's id, not this one,
	''' so the two can differ.
	''' </summary>
	Public Property ComputerId As Integer Implements IManagedComputerInventoryChassis.ComputerId
		Get
			Return _computerId
		End Get
		Set
			_computerId = Value
		End Set
	End Property

	''' <summary>
	''' DateUpdated is nullable, so Nothing from the source entry is kept as-is and not replaced
	''' with a default date.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property DateUpdated As DateTime? Implements IManagedComputerInventoryChassis.DateUpdated
		Get
			Return _dateUpdated
		End Get
		Set
			_dateUpdated = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property Family As String Implements IManagedComputerInventoryChassis.Family
		Get
			Return _family
		End Get
		Set
			_family = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property HeightUnits As Integer? Implements IManagedComputerInventoryChassis.HeightUnits
		Get
			Return _heightUnits
		End Get
		Set
			_heightUnits = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property Manufacturer As String Implements IManagedComputerInventoryChassis.Manufacturer
		Get
			Return _manufacturer
		End Get
		Set
			_manufacturer = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property MbManufacturer As String Implements IManagedComputerInventoryChassis.MbManufacturer
		Get
			Return _mbManufacturer
		End Get
		Set
			_mbManufacturer = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property MbProduct As String Implements IManagedComputerInventoryChassis.MbProduct
		Get
			Return _mbProduct
		End Get
		Set
			_mbProduct = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property MbSerialNumber As String Implements IManagedComputerInventoryChassis.MbSerialNumber
		Get
			Return _mbSerialNumber
		End Get
		Set
			_mbSerialNumber = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property MbVersion As String Implements IManagedComputerInventoryChassis.MbVersion
		Get
			Return _mbVersion
		End Get
		Set
			_mbVersion = Value
		End Set
	End Property

	''' <summary>
	''' The boot-state values are stored exactly as given, as an Integer or Nothing. This class does
	''' no range check and does not interpret the codes.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property PowerSupplyBootState As Integer? Implements IManagedComputerInventoryChassis.PowerSupplyBootState
		Get
			Return _powerSupplyBootState
		End Get
		Set
			_powerSupplyBootState = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property ProductName As String Implements IManagedComputerInventoryChassis.ProductName
		Get
			Return _productName
		End Get
		Set
			_productName = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property SerialNumber As String Implements IManagedComputerInventoryChassis.SerialNumber
		Get
			Return _serialNumber
		End Get
		Set
			_serialNumber = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property SkuNumber As String Implements IManagedComputerInventoryChassis.SkuNumber
		Get
			Return _skuNumber
		End Get
		Set
			_skuNumber = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property SystemBootState As Integer? Implements IManagedComputerInventoryChassis.SystemBootState
		Get
			Return _systemBootState
		End Get
		Set
			_systemBootState = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property ThermalBootState As Integer? Implements IManagedComputerInventoryChassis.ThermalBootState
		Get
			Return _thermalBootState
		End Get
		Set
			_thermalBootState = Value
		End Set
	End Property

	''' <summary>
	''' Kept as a plain String. No format check or normalization is applied, either here or in the
	''' Chassis copy.
	''' </summary>
	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property Uuid As String Implements IManagedComputerInventoryChassis.Uuid
		Get
			Return _uuid
		End Get
		Set
			_uuid = Value
		End Set
	End Property

	<ContextAccessFunctions("Computers", "GetAllInventoryChassis", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Chassis")>
	Public Property Version As String Implements IManagedComputerInventoryChassis.Version
		Get
			Return _version
		End Get
		Set
			_version = Value
		End Set
	End Property


#End Region

#Region "Field Maps"
	''' <summary>
	''' Delegates entirely to the inherited helper, adding only FieldMapBase as the type key. The
	''' context and doComparerOverride arguments are passed through unchanged.
	''' </summary>
	Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
		Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
	End Function

	''' <summary>
	''' Also keyed by FieldMapBase, so the names returned here match what GetValueFromFieldMap
	''' resolves.
	''' </summary>
	Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
		Return GetStaticFieldMapNamesForType(FieldMapBase)
	End Function

	''' <summary>
	''' This is the only field-map helper that also receives Me, so the helper is given this
	''' instance along with the type key.
	''' </summary>
	Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
		Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
	End Function

#End Region

#Region "Manged Object Persistence"
	''' <summary>
	''' Taken from the owner on every read; the setter discards the value.
	''' </summary>
	Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
		Get
			' For example, if the owner's ComputerId is 42 and the first chassis entry carried
			' ComputerId 7, MspObjectId returns 42 while ComputerId returns 7.
			Return OwnerComputer.ComputerId
		End Get
		Set(value As Integer)
		End Set
	End Property

	''' <summary>
	''' Same pattern as MspObjectId. Assigning MspObjectName does nothing, and reading it always
	''' returns the owner's current Name.
	''' </summary>
	Public Property MspObjectName As String Implements IManagedObject.MspObjectName
		Get
			Return OwnerComputer.Name
		End Get
		Set(value As String)
		End Set
	End Property

	''' <summary>
	''' Does nothing; chassis values are not read from or written to XML here.
	''' </summary>
	Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
		'NOP
	End Sub

	''' <summary>
	''' The node passed in is left unchanged, so nothing about this chassis is added to the XML.
	''' </summary>
	Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
		'NOP
	End Sub
#End Region
End Class
