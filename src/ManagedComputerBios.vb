' Holds one computer's BIOS inventory as nullable properties behind IManagedComputerInventoryBios
' and exposes it to the field-map helpers under the "Bios" base name. Every property reads and
' writes its own backing field directly, with no conversion or validation, so Nothing on any of
' them means the value was never set. The three field-map functions forward the map name to the
' inherited ForType helpers together with FieldMapBase. GetFieldMapInformation also passes this
' instance. The persistence members return constant values and ignore what is assigned to them.
Imports Interfaces

Public Class ManagedComputerBios
	Inherits ManagedObject
	Implements IManagedComputerInventoryBios

#Region "Class Data"

	''' <summary>
	''' All fields start as Nothing. The value-type ones are nullable, so an unset flag stays
	''' distinct from False and an unset number stays distinct from 0. For example, a BIOS that
	''' never reported UEFI leaves UEFISupport as Nothing, not False.
	''' </summary>
	Private _biosVendor As String = Nothing
	Private _biosVersion As String = Nothing
	Private _biosDate As String = Nothing
	Private _biosSize As Integer? = Nothing
	Private _sysBiosVersion As Decimal? = Nothing
	Private _embCtlVersion As Decimal? = Nothing
	Private _smbiosVersion As Decimal? = Nothing
	Private _dmiVersion As Integer? = Nothing
	Private _acpiSupport As Boolean? = Nothing
	Private _apmSupport As Boolean? = Nothing
	Private _agpSupport As Boolean? = Nothing
	Private _pcmciaSupport As Boolean? = Nothing
	Private _smartBattery As Boolean? = Nothing
	Private _uefiSupport As Boolean? = Nothing
	Private _usbLegacySupport As Boolean? = Nothing
	Private _pciSupport As Boolean? = Nothing
	Private _vlvesaSupport As Boolean? = Nothing
	Private _escdSupport As Boolean? = Nothing
	Private _netBootSupport As Boolean? = Nothing
	Private _i2oBootSupport As Boolean? = Nothing
	Private _isVirtual As Boolean? = Nothing
	''' <summary>
	''' Kept as a single Long exactly as supplied and never decoded here. The separate support flags
	''' above are independent fields and are not derived from it, so each one has to be set on its
	''' own.
	''' </summary>
	Private _biosCharacteristics As Long? = Nothing
	Private _powerOnReason As Integer? = Nothing
	Private _isPortable As Boolean? = Nothing
	Private _vmHost As String = Nothing
	Private _vmName As String = Nothing
	Private _vmType As String = Nothing
	Private _dateUpdated As DateTime? = Nothing

	''' <summary>
	''' This key is passed to every field-map helper call below. Changing it changes which field-map
	''' set all three lookups resolve against.
	''' </summary>
	Private Const FieldMapBase As String = "Bios"

#End Region

#Region "Class Properites"
	''' <summary>
	''' Each property below is a straight pass-through to its field, with no trimming, parsing or
	''' range checks. BiosDate keeps whatever text the caller gave, and SysBiosVersion keeps any
	''' Decimal, including a negative one.
	''' </summary>
	Public Property BiosVendor As String Implements IManagedComputerInventoryBios.BiosVendor
		Get
			Return _biosVendor
		End Get
		Set
			_biosVendor = Value
		End Set
	End Property

	Public Property BiosVersion As String Implements IManagedComputerInventoryBios.BiosVersion
		Get
			Return _biosVersion
		End Get
		Set
			_biosVersion = Value
		End Set
	End Property

	Public Property BiosDate As String Implements IManagedComputerInventoryBios.BiosDate
		Get
			Return _biosDate
		End Get
		Set
			_biosDate = Value
		End Set
	End Property

	Public Property BiosSize As Integer? Implements IManagedComputerInventoryBios.BiosSize
		Get
			Return _biosSize
		End Get
		Set
			_biosSize = Value
		End Set
	End Property

	Public Property SysBiosVersion As Decimal? Implements IManagedComputerInventoryBios.SysBiosVersion
		Get
			Return _sysBiosVersion
		End Get
		Set
			_sysBiosVersion = Value
		End Set
	End Property

	Public Property EmbCtlVersion As Decimal? Implements IManagedComputerInventoryBios.EmbCtlVersion
		Get
			Return _embCtlVersion
		End Get
		Set
			_embCtlVersion = Value
		End Set
	End Property

	Public Property SmbiosVersion As Decimal? Implements IManagedComputerInventoryBios.SmbiosVersion
		Get
			Return _smbiosVersion
		End Get
		Set
			_smbiosVersion = Value
		End Set
	End Property

	Public Property DmiVersion As Integer? Implements IManagedComputerInventoryBios.DmiVersion
		Get
			Return _dmiVersion
		End Get
		Set
			_dmiVersion = Value
		End Set
	End Property

	Public Property ACPISupport As Boolean? Implements IManagedComputerInventoryBios.ACPISupport
		Get
			Return _acpiSupport
		End Get
		Set
			_acpiSupport = Value
		End Set
	End Property

	Public Property APMSupport As Boolean? Implements IManagedComputerInventoryBios.APMSupport
		Get
			Return _apmSupport
		End Get
		Set
			_apmSupport = Value
		End Set
	End Property

	Public Property AGPSupport As Boolean? Implements IManagedComputerInventoryBios.AGPSupport
		Get
			Return _agpSupport
		End Get
		Set
			_agpSupport = Value
		End Set
	End Property

	Public Property PCMCIASupport As Boolean? Implements IManagedComputerInventoryBios.PCMCIASupport
		Get
			Return _pcmciaSupport
		End Get
		Set
			_pcmciaSupport = Value
		End Set
	End Property

	Public Property SmartBattery As Boolean? Implements IManagedComputerInventoryBios.SmartBattery
		Get
			Return _smartBattery
		End Get
		Set
			_smartBattery = Value
		End Set
	End Property

	Public Property UEFISupport As Boolean? Implements IManagedComputerInventoryBios.UEFISupport
		Get
			Return _uefiSupport
		End Get
		Set
			_uefiSupport = Value
		End Set
	End Property

	Public Property USBLegacySupport As Boolean? Implements IManagedComputerInventoryBios.USBLegacySupport
		Get
			Return _usbLegacySupport
		End Get
		Set
			_usbLegacySupport = Value
		End Set
	End Property

	Public Property PCISupport As Boolean? Implements IManagedComputerInventoryBios.PCISupport
		Get
			Return _pciSupport
		End Get
		Set
			_pciSupport = Value
		End Set
	End Property

	Public Property VLVESASupport As Boolean? Implements IManagedComputerInventoryBios.VLVESASupport
		Get
			Return _vlvesaSupport
		End Get
		Set
			_vlvesaSupport = Value
		End Set
	End Property

	Public Property ESCDSupport As Boolean? Implements IManagedComputerInventoryBios.ESCDSupport
		Get
			Return _escdSupport
		End Get
		Set
			_escdSupport = Value
		End Set
	End Property

	Public Property NetBootSupport As Boolean? Implements IManagedComputerInventoryBios.NetBootSupport
		Get
			Return _netBootSupport
		End Get
		Set
			_netBootSupport = Value
		End Set
	End Property

	Public Property I2OBootSupport As Boolean? Implements IManagedComputerInventoryBios.I2OBootSupport
		Get
			Return _i2oBootSupport
		End Get
		Set
			_i2oBootSupport = Value
		End Set
	End Property

	Public Property IsVirtual As Boolean? Implements IManagedComputerInventoryBios.IsVirtual
		Get
			Return _isVirtual
		End Get
		Set
			_isVirtual = Value
		End Set
	End Property

	Public Property BiosCharacteristics As Long? Implements IManagedComputerInventoryBios.BiosCharacteristics
		Get
			Return _biosCharacteristics
		End Get
		Set
			_biosCharacteristics = Value
		End Set
	End Property

	Public Property PowerOnReason As Integer? Implements IManagedComputerInventoryBios.PowerOnReason
		Get
			Return _powerOnReason
		End Get
		Set
			_powerOnReason = Value
		End Set
	End Property

	Public Property IsPortable As Boolean? Implements IManagedComputerInventoryBios.IsPortable
		Get
			Return _isPortable
		End Get
		Set
			_isPortable = Value
		End Set
	End Property

	Public Property VmHost As String Implements IManagedComputerInventoryBios.VmHost
		Get
			Return _vmHost
		End Get
		Set
			_vmHost = Value
		End Set
	End Property

	Public Property VmName As String Implements IManagedComputerInventoryBios.VmName
		Get
			Return _vmName
		End Get
		Set
			_vmName = Value
		End Set
	End Property

	Public Property VmType As String Implements IManagedComputerInventoryBios.VmType
		Get
			Return _vmType
		End Get
		Set
			_vmType = Value
		End Set
	End Property

	Public Property DateUpdated As DateTime? Implements IManagedComputerInventoryBios.DateUpdated
		Get
			Return _dateUpdated
		End Get
		Set
			_dateUpdated = Value
		End Set
	End Property


#End Region

#Region "Field Maps"
	''' <summary>
	''' Resolves a field-map name to a value by forwarding to GetValueFromFieldMapForType with this
	''' type's base name. The context and comparer-override flag are passed through untouched, as
	''' Nothing and False when the caller omits them.
	''' </summary>
	Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
		Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
	End Function

	''' <summary>
	''' Passes only the base name, unlike GetFieldMapInformation, which also hands over this
	''' instance.
	''' </summary>
	Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
		Return GetStaticFieldMapNamesForType(FieldMapBase)
	End Function

	''' <summary>
	''' Hands this instance to the helper together with the map name, data context and base name.
	''' </summary>
	Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
		Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
	End Function

#End Region

#Region "Manged Object Persistence"
	''' <summary>
	''' This object carries no id of its own. The getter always returns 0 and the setter discards
	''' its value, so an assigned id can't be read back.
	''' </summary>
	Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
		Get
			Return 0
		End Get
		Set(value As Integer)
		End Set
	End Property

	''' <summary>
	''' Like MspObjectId, this is fixed: assignments are ignored and every read returns the same
	''' constant.
	''' </summary>
	Public Property MspObjectName As String Implements IManagedObject.MspObjectName
		Get
			Return ""
		End Get
		Set(value As String)
		End Set
	End Property

	''' <summary>
	''' Both XML methods leave the node and this object unchanged, so the BIOS values above are not
	''' carried through XML by them.
	''' </summary>
	Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
		'NOP
	End Sub

	Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
		'NOP
	End Sub
#End Region
End Class
