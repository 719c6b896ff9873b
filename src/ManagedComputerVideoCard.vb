''' <summary>
''' Holds one video adapter's inventory values as plain auto-properties; Memory is text, which
''' ManagedComputerVideoCardInformation converts with CLng when totalling. Field-map queries forward
''' the key VideoCard, with Me where needed, to the inherited helpers. The object-storage members
''' keep nothing: MspObjectId reads 0, MspObjectName reads an empty string, setters discard, and the
''' XML methods leave the node untouched.
''' </summary>
Public Class ManagedComputerVideoCard
    Inherits ManagedObject
    Implements IManagedComputerVideoCard
    Private Const FieldMapBase As String = "VideoCard"

    Public Property AdapterDAC() As String Implements IManagedComputerVideoCard.AdapterDAC
    Public Property Architecture() As String Implements IManagedComputerVideoCard.Architecture
    ''' <summary>
    ''' BitsPerPixel is a non-nullable Integer, so an unset value reads 0, not null.
    ''' </summary>
    Public Property BitsPerPixel() As Integer Implements IManagedComputerVideoCard.BitsPerPixel
    Public Property DateUpdated() As Date Implements IManagedComputerVideoCard.DateUpdated
    ''' <summary>
    ''' Memory is kept as text; the aggregate's CLng conversion turns Nothing into 0 and throws
    ''' InvalidCastException when the text is not numeric.
    ''' </summary>
    Public Property Memory() As String Implements IManagedComputerVideoCard.Memory
    Public Property MemoryType() As String Implements IManagedComputerVideoCard.MemoryType
    Public Property Mode() As String Implements IManagedComputerVideoCard.Mode
    Public Property PNPDeviceId() As String Implements IManagedComputerVideoCard.PNPDeviceId
    Public Property VideoProcessor() As String Implements IManagedComputerVideoCard.VideoProcessor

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
            ' Nothing converts to 0 for Integer, so every card reports id 0.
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
