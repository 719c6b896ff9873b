''' <summary>
''' Inventory record for one processor. Several properties implement both the ComputerMan interface
''' and IManagedComputerInventoryProcessor, so renaming or retyping them must keep both contracts
''' intact.
''' </summary>
Public Class ManagedComputerProcessor
    Inherits ManagedObject
    Implements IManagedComputerInventoryProcessor
    Private Const FieldMapBase As String = "Processor"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Integer is not nullable, so "= Nothing" starts it at 0 rather than at a missing value;
    ''' ProcessorHandle behaves the same.
    ''' </summary>
    Public Property ComputerId() As Integer = Nothing Implements ComputerMan.IComputerProcessor.ComputerId
    ''' <summary>
    ''' Left Nothing when unknown; ProcessorCores on the information object counts a Nothing here as
    ''' 0 cores.
    ''' </summary>
    Public Property Cores() As Integer? = Nothing Implements ComputerMan.IComputerProcessor.Cores, IManagedComputerInventoryProcessor.Cores
    Public Property DateUpdated() As Date? = Nothing Implements ComputerMan.IComputerProcessor.DateUpdated
    Public Property Family() As String = Nothing Implements ComputerMan.IComputerProcessor.Family
    ''' <summary>
    ''' Always reads Nothing and ignores assignments, so a caller cannot tell an unknown value from
    ''' an unset one.
    ''' </summary>
    Public Property HadHardwareThreading() As Boolean? Implements IManagedComputerInventoryProcessor.HadHardwareThreading
        Set(value As Boolean?)
            ' Do nothing
        End Set
        Get
            Return Nothing
        End Get
    End Property

    Public Property HasPowerControl() As Boolean? = Nothing Implements ComputerMan.IComputerProcessor.HasPowerControl
    Public Property Is64Bit() As Boolean? = Nothing Implements ComputerMan.IComputerProcessor.Is64Bit
    Public Property IsDep() As Boolean? = Nothing Implements ComputerMan.IComputerProcessor.IsDep
    Public Property IsEnabled() As Boolean? = Nothing Implements ComputerMan.IComputerProcessor.IsEnabled
    Public Property IsVirtual() As Boolean? = Nothing Implements ComputerMan.IComputerProcessor.IsVirtual
    ''' <summary>
    ''' Like HadHardwareThreading, every read gives Nothing whatever was assigned; only L2Cache and
    ''' L3Cache hold values.
    ''' </summary>
    Public Property L1Cache() As Integer? Implements ComputerMan.IComputerProcessor.L1Cache, IManagedComputerInventoryProcessor.L1Cache
        Set(value As Integer?)
            ' Do nothing
        End Set
        Get
            Return Nothing
        End Get
    End Property
    Public Property L2Cache() As Integer? = Nothing Implements ComputerMan.IComputerProcessor.L2Cache
    Public Property L3Cache() As Integer? = Nothing Implements ComputerMan.IComputerProcessor.L3Cache
    Public Property Manufacturer() As String = Nothing Implements ComputerMan.IComputerProcessor.Manufacturer
    Public Property Name() As String = Nothing Implements ComputerMan.IComputerProcessor.Name
    Public Property PartNumber() As String = Nothing Implements ComputerMan.IComputerProcessor.PartNumber
    Public Property ProcessorHandle() As Integer = Nothing Implements ComputerMan.IComputerProcessor.ProcessorHandle
    Public Property SerialNumber() As String = Nothing Implements ComputerMan.IComputerProcessor.SerialNumber
    Public Property Socket() As String = Nothing Implements ComputerMan.IComputerProcessor.Socket
    ''' <summary>
    ''' ProcessorSpeed reports only the first processor's Speed, so a Nothing here makes that
    ''' summary Nothing too.
    ''' </summary>
    Public Property Speed() As Integer? = Nothing Implements ComputerMan.IComputerProcessor.Speed, IManagedComputerInventoryProcessor.Speed
    Public Property Threads() As Integer? = Nothing Implements ComputerMan.IComputerProcessor.Threads

    ' SQL Mapping File Methods
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IFieldMapSource.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#Region "Object Storage Methods"
    ''' <summary>
    ''' Always reads 0 and discards assignments.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IMspObject.MspObjectId
        Get
            Return Nothing
        End Get
        Set(value As Integer)

        End Set
    End Property
    Public Property MspObjectName As String Implements IMspObject.MspObjectName
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property
    ''' <summary>
    ''' No XML is read or written, so these properties do not survive an XML round trip.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IMspObject.RetrieveFromXml
        ' Do nothing
    End Sub
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IMspObject.StoreInXml
        ' Do nothing
    End Sub
#End Region
End Class
