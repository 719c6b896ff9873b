''' <summary>
''' Holds one processor's inventory record, mostly as auto-properties initialised to Nothing, so
''' unset nullable values read as null and the unset non-nullable Integers ComputerId and
''' ProcessorHandle read as 0. HadHardwareThreading and L1Cache have no storage: assignments are
''' dropped and reads always give Nothing. Field-map queries forward the fixed key Processor to the
''' inherited helpers, and the object-storage members hold no state and leave XML nodes untouched.
''' ManagedComputerProcessorInformation sums Cores and reads Speed and Manufacturer from items of
''' the interface this class implements.
''' </summary>
Public Class ManagedComputerProcessor
    Inherits ManagedObject
    Implements IManagedComputerInventoryProcessor
    ''' <summary>
    ''' Singular here, while the aggregate ManagedComputerProcessorInformation uses Processors, so
    ''' the two classes pass distinct keys to the same helpers.
    ''' </summary>
    Private Const FieldMapBase As String = "Processor"
    ''' <summary>
    ''' The constructor has no body, so each property starts at its declared initializer.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Assigning Nothing to a non-nullable Integer stores 0, so a processor never given a
    ''' ComputerId reports 0, not null.
    ''' </summary>
    Public Property ComputerId() As Integer = Nothing Implements IManagedComputerInventoryProcessor.ComputerId
    ''' <summary>
    ''' Cores is nullable, so a missing core count stays null; the aggregate's ProcessorCores counts
    ''' a null here as 0.
    ''' </summary>
    Public Property Cores() As Integer? = Nothing Implements IManagedComputerInventoryProcessor.Cores
    Public Property DateUpdated() As Date? = Nothing Implements IManagedComputerInventoryProcessor.DateUpdated
    Public Property Family() As String = Nothing Implements IManagedComputerInventoryProcessor.Family
    ''' <summary>
    ''' There is no backing field: the setter discards the value and the getter always returns
    ''' Nothing, so this reads null even right after an assignment.
    ''' </summary>
    Public Property HadHardwareThreading() As Boolean? Implements IManagedComputerInventoryProcessor.HadHardwareThreading
        Set(value As Boolean?)
            ' Do nothing
        End Set
        Get
            Return Nothing
        End Get
    End Property

    Public Property HasPowerControl() As Boolean? = Nothing Implements IManagedComputerInventoryProcessor.HasPowerControl
    Public Property Is64Bit() As Boolean? = Nothing Implements IManagedComputerInventoryProcessor.Is64Bit
    Public Property IsDep() As Boolean? = Nothing Implements IManagedComputerInventoryProcessor.IsDep
    Public Property IsEnabled() As Boolean? = Nothing Implements IManagedComputerInventoryProcessor.IsEnabled
    Public Property IsVirtual() As Boolean? = Nothing Implements IManagedComputerInventoryProcessor.IsVirtual
    ''' <summary>
    ''' This follows the same pattern as HadHardwareThreading, so L1Cache always reads null, while
    ''' L2Cache and L3Cache below keep assigned values.
    ''' </summary>
    Public Property L1Cache() As Integer? Implements IManagedComputerInventoryProcessor.L1Cache
        Set(value As Integer?)
            ' Do nothing
        End Set
        Get
            Return Nothing
        End Get
    End Property
    Public Property L2Cache() As Integer? = Nothing Implements IManagedComputerInventoryProcessor.L2Cache
    Public Property L3Cache() As Integer? = Nothing Implements IManagedComputerInventoryProcessor.L3Cache
    Public Property Manufacturer() As String = Nothing Implements IManagedComputerInventoryProcessor.Manufacturer
    Public Property Name() As String = Nothing Implements IManagedComputerInventoryProcessor.Name
    Public Property PartNumber() As String = Nothing Implements IManagedComputerInventoryProcessor.PartNumber
    ''' <summary>
    ''' ProcessorHandle is non-nullable like ComputerId, so an unset handle reads 0.
    ''' </summary>
    Public Property ProcessorHandle() As Integer = Nothing Implements IManagedComputerInventoryProcessor.ProcessorHandle
    Public Property SerialNumber() As String = Nothing Implements IManagedComputerInventoryProcessor.SerialNumber
    Public Property Socket() As String = Nothing Implements IManagedComputerInventoryProcessor.Socket
    ''' <summary>
    ''' Speed is an Integer? here; the aggregate's ProcessorSpeed widens the first processor's value
    ''' to Long?.
    ''' </summary>
    Public Property Speed() As Integer? = Nothing Implements IManagedComputerInventoryProcessor.Speed
    Public Property Threads() As Integer? = Nothing Implements IManagedComputerInventoryProcessor.Threads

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
            ' Nothing converts to 0 for Integer, so every processor reports id 0 and assigned ids
            ' are lost.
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
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        ' Do nothing
    End Sub
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        ' Do nothing
    End Sub
#End Region
End Class
