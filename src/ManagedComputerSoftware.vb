''' <summary>
''' Holds one installed-software entry as plain auto-properties and answers field-map queries by
''' forwarding the key Software, with Me where needed, to the inherited helpers. The object-storage
''' members keep nothing: MspObjectId reads 0, MspObjectName reads an empty string, setters discard,
''' and the XML methods leave the node untouched.
''' </summary>
Public Class ManagedComputerSoftware
    Inherits ManagedObject
    Implements IManagedComputerSoftware
    Private Const FieldMapBase As String = "Software"

    ''' <summary>
    ''' DateInstalled is a non-nullable Date, so an entry with no install date reads Date.MinValue
    ''' rather than null; LastUpdate behaves the same.
    ''' </summary>
    Public Property DateInstalled() As Date Implements IManagedComputerSoftware.DateInstalled
    Public Property InstallLocation() As String Implements IManagedComputerSoftware.InstallLocation
    Public Property LastUpdate() As Date Implements IManagedComputerSoftware.LastUpdate
    ''' <summary>
    ''' SizeKB and SizeMB are independent auto-properties that nothing here derives from each other,
    ''' so whoever fills them must set both to keep them consistent.
    ''' </summary>
    Public Property SizeKB() As Integer Implements IManagedComputerSoftware.SizeKB
    Public Property SizeMB() As Integer Implements IManagedComputerSoftware.SizeMB
    Public Property SoftwareName() As String Implements IManagedComputerSoftware.SoftwareName
    Public Property UninstallMethod() As String Implements IManagedComputerSoftware.UninstallMethod
    Public Property Version() As String Implements IManagedComputerSoftware.Version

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
            ' Nothing converts to 0 for Integer, so every entry reports id 0.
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
