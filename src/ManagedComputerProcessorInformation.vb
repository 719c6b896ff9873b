''' <summary>
''' Summarises the processors of one owning ManagedComputer from the Processors list, which nothing
''' in this class assigns. The constructor records the owner, and MspObjectId and MspObjectName read
''' ComputerId and Name from it on every access, so the owner must be set before either is read;
''' their setters discard values. ProcessorCount, ProcessorCores, ProcessorSpeed and ProcessorType
''' are recomputed on each read, and each returns Nothing while Processors is Nothing. Field-map
''' queries forward the key Processors to the inherited helpers.
''' </summary>
Public Class ManagedComputerProcessorInformation
    Inherits ManagedObject
    Implements IManagedComputerProcessorInformation, IManagedObject
    Private Const FieldMapBase As String = "Processors"
    <UsageInformation(UsageInformationAttribute.Usage.Invisible)> _
    Public Property OwnerComputer() As ManagedComputer
    Public Sub New(mc As ManagedComputer)
        ' mc is stored without a check, so with Nothing here a later read of MspObjectId or
        ' MspObjectName throws NullReferenceException.
        OwnerComputer = mc
    End Sub
    <ContextAccessFunctions("Computers", "GetAllInventoryProcessors", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Processors")>
    Public ReadOnly Property ProcessorCores As Integer? Implements IManagedComputerProcessorInformation.ProcessorCores
        Get
            If Processors Is Nothing Then Return Nothing
            Dim TotalCores As Integer = 0
            For Each proc In Processors
                ' GetValueOrDefault counts a processor with null Cores as 0: cores 4, Nothing and
                ' 2 total 6, and an empty list gives 0 rather than the Nothing returned for a
                ' missing list.
                TotalCores += proc.Cores.GetValueOrDefault()
            Next
            Return TotalCores
        End Get
    End Property
    <ContextAccessFunctions("Computers", "GetAllInventoryProcessors", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Processors")>
    Public ReadOnly Property ProcessorCount As Integer? Implements IManagedComputerProcessorInformation.ProcessorCount
        Get
            If Processors Is Nothing Then Return Nothing
            ' This counts entries only, so two processors whose fields are all null still give 2.
            Return Processors.Count
        End Get
    End Property
    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    <ContextAccessFunctions("Computers", "GetAllInventoryProcessors", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
    Public Property Processors As IList(Of IManagedComputerInventoryProcessor) Implements IManagedComputerProcessorInformation.Processors
    <ContextAccessFunctions("Computers", "GetAllInventoryProcessors", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Processors")>
    Public ReadOnly Property ProcessorSpeed As Long? Implements IManagedComputerProcessorInformation.ProcessorSpeed
        Get
            If Processors Is Nothing Then Return Nothing
            ' An empty list gives 0 rather than Nothing, which keeps an empty list distinct from a
            ' missing one.
            If Processors.Count = 0 Then Return 0
            ' Only the first entry's Speed is reported, widened from Integer? to Long?; if that
            ' entry's Speed is null the result is null, and later processors are never compared.
            Return Processors(0).Speed
        End Get
    End Property
    <ContextAccessFunctions("Computers", "GetAllInventoryProcessors", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Processors")>
    Public ReadOnly Property ProcessorType As String Implements IManagedComputerProcessorInformation.ProcessorType
        Get
            If Processors Is Nothing Then Return Nothing
            ' An empty list gives an empty string, and otherwise only the first entry's
            ' Manufacturer is returned, which may itself be Nothing.
            If Processors.Count = 0 Then Return ""
            Return Processors(0).Manufacturer
        End Get
    End Property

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
            ' The id is read live from the owner, so it follows any later change to
            ' OwnerComputer.ComputerId.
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
        ' Do nothing
    End Sub
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        ' Do nothing
    End Sub
#End Region
End Class
