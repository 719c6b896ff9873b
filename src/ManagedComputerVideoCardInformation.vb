''' <summary>
''' Summarises the video cards of one owning ManagedComputer from the VideoCards list, which nothing
''' in this class assigns. The constructor records the owner, and MspObjectId and MspObjectName read
''' its ComputerId and Name on each access, so the owner must be set before either is read; their
''' setters discard values. VideoCardCount, VideoCardMemorySize and VideoCardModel are recomputed on
''' every read and return Nothing while VideoCards is Nothing. Field-map queries forward the key
''' VideoCards to the inherited helpers.
''' </summary>
Public Class ManagedComputerVideoCardInformation
    Inherits ManagedObject
    Implements IManagedComputerVideoCardInformation, IManagedObject
    Private Const FieldMapBase As String = "VideoCards"
    <UsageInformation(UsageInformationAttribute.Usage.Invisible)> _
    Public Property OwnerComputer() As ManagedComputer
    Public Sub New(mc As ManagedComputer)
        ' mc is stored without a check, so with Nothing here a later read of MspObjectId or
        ' MspObjectName throws NullReferenceException.
        OwnerComputer = mc
    End Sub
    Private _drives As List(Of IManagedComputerInventoryDrive)
    <ContextAccessFunctions("Computers", "GetAllInventoryVideoCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "VideoCards")>
    Public ReadOnly Property VideoCardCount As Integer? Implements IManagedComputerVideoCardInformation.VideoCardCount
        Get
            If VideoCards Is Nothing Then Return Nothing
            ' This counts entries only, regardless of what each card's fields hold.
            Return VideoCards.Count
        End Get
    End Property
    <ContextAccessFunctions("Computers", "GetAllInventoryVideoCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "VideoCards")>
    Public ReadOnly Property VideoCardMemorySize As Long? Implements IManagedComputerVideoCardInformation.VideoCardMemorySize
        Get
            If VideoCards Is Nothing Then Return Nothing
            Dim TotalMemory As Long = 0
            For Each vc In VideoCards
                ' Each card's Memory text goes through CLng and is summed: "512" and "1024" give
                ' 1536; a Nothing value adds 0, a non-numeric one throws InvalidCastException out
                ' of this getter, and an empty list totals 0.
                TotalMemory += CLng(vc.Memory)
            Next
            Return TotalMemory
        End Get
    End Property
    <ContextAccessFunctions("Computers", "GetAllInventoryVideoCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "VideoCards")>
    Public ReadOnly Property VideoCardModel As String Implements IManagedComputerVideoCardInformation.VideoCardModel
        Get
            If VideoCards Is Nothing Then Return Nothing
            ' An empty list gives an empty string, and otherwise only the first card's
            ' VideoProcessor is returned, which may be Nothing.
            If VideoCards.Count = 0 Then Return ""
            Return VideoCards(0).VideoProcessor
        End Get
    End Property
    <UsageInformation(UsageInformationAttribute.Usage.Invisible)> _
    <ContextAccessFunctions("Computers", "GetAllInventoryVideoCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
    Public Property VideoCards As IList(Of IManagedComputerVideoCard) Implements IManagedComputerVideoCardInformation.VideoCards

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
            ' The id is read live from the owner, so it tracks any later change to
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
