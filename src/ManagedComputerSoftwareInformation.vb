''' <summary>
''' Holds one computer's installed-software list. Its context id comes from the owner computer,
''' which loads the list through InstalledSoftware.
''' </summary>
Public Class ManagedComputerSoftwareInformation
    Inherits ManagedObject
    Implements IManagedComputerSoftwareInformation
    Private Const FieldMapBase As String = "SoftwareInformation"

    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    Public Property OwnerComputer As ManagedComputer

    Public Sub New(mc As ManagedComputer)
        OwnerComputer = mc
    End Sub

    <ContextAccessFunctions("Computers", "GetAllInventorySoftware", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
    Public Property InstalledSoftware As IList(Of IManagedComputerSoftware) Implements IManagedComputerSoftwareInformation.InstalledSoftware
    ''' <summary>
    ''' Taken from the owner on every read; the setter discards the value. MspObjectName is an
    ''' auto-property and keeps what is assigned.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return OwnerComputer.ComputerId
        End Get
        Set(value As Integer)
        End Set
    End Property
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

End Class
