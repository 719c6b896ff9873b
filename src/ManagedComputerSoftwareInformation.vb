''' <summary>
''' Holds one computer's installed-software list. It has no owner computer, so its identity comes
''' only from the values assigned below.
''' </summary>
Public Class ManagedComputerSoftwareInformation
    Inherits ManagedObject
    Implements IManagedComputerSoftwareInformation
    Private Const FieldMapBase As String = "SoftwareInformation"

    Public Property InstalledSoftware As IList(Of IManagedComputerSoftware) Implements IManagedComputerSoftwareInformation.InstalledSoftware
    ''' <summary>
    ''' Auto-properties, so these keep what is assigned, unlike the per-item records that always
    ''' read 0 and "".
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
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
