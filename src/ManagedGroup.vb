Option Explicit On

''' <summary>
''' Represents Group object and its values/behaviors
''' </summary>
Public Class ManagedGroup
    Inherits ManagedObject
    Implements IManagedGroup


#Region "Properties"

    ''' <summary>
    ''' Represents the auto join script Id for the group
    ''' </summary>
    Public Property AutoJoinScriptId As Integer Implements IManagedGroup.AutoJoinScriptId

    ''' <summary>
    ''' Represents the full name of the group
    ''' </summary>
    Public Property FullName As String Implements IManagedGroup.FullName

    ''' <summary>
    ''' Represents the Id for the group
    ''' </summary>
    Public Property GroupId As Integer Implements IManagedGroup.GroupId

    ''' <summary>
    ''' Represents the type of group that has been created. 
    ''' </summary>
    Public Property GroupType As Integer Implements IManagedGroup.GroupType

    ''' <summary>
    ''' Represents the master parent of the group
    ''' </summary>
    Public Property Master As Integer Implements IManagedGroup.Master

    ''' <summary>
    ''' Represents the name of the group.
    ''' </summary>
    Public Property Name As String Implements IManagedGroup.Name

    ''' <summary>
    ''' Represents the parent Id of the group
    ''' </summary>
    Public Property ParentId As Integer Implements IManagedGroup.ParentId

    ''' <summary>
    ''' Represents the priority of the group
    ''' </summary>
    Public Property Priority As Integer Implements IManagedGroup.Priority

    ''' <summary>
    ''' Represents the Id of the template that the group uses.
    ''' </summary>
    Public Property TemplateId As Integer Implements IManagedGroup.TemplateId

#End Region

#Region " Explicitly Implemented functions "

    ''' <summary>
    ''' The IMspObject id is GroupId itself, so setting either property changes both.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return GroupId
        End Get
        Set(value As Integer)
            GroupId = value
        End Set
    End Property

    ''' <summary>
    ''' The IMspObject name maps to FullName, not Name. Setting MspObjectName overwrites
    ''' FullName and leaves Name as it was.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return FullName
        End Get
        Set
            FullName = value
        End Set
    End Property

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim XmlNode As Xml.XmlNode = argXmlNode.FirstChild
        Do Until XmlNode Is Nothing
            If XmlNode.Name = "GroupId" Then GroupId = XmlNode.InnerText
            If XmlNode.Name = "ParentId" Then ParentId = XmlNode.InnerText
            If XmlNode.Name = "Name" Then Name = XmlNode.InnerText
            If XmlNode.Name = "FullName" Then FullName = XmlNode.InnerText
            If XmlNode.Name = "GroupType" Then GroupType = XmlNode.InnerText
            If XmlNode.Name = "Master" Then Master = XmlNode.InnerText
            If XmlNode.Name = "Priority" Then Priority = XmlNode.InnerText
            If XmlNode.Name = "TemplateId" Then TemplateId = XmlNode.InnerText
            If XmlNode.Name = "AutoJoinScriptId" Then AutoJoinScriptId = XmlNode.InnerText
            XmlNode = XmlNode.NextSibling
        Loop
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "GroupId", GroupId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ParentId", ParentId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "FullName", FullName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "GroupType", GroupType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Master", Master)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Priority", Priority)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TemplateId", TemplateId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "AutoJoinScriptId", AutoJoinScriptId)
    End Sub

#Region "IFieldMap Functions"

    ''' <summary>
    ''' Field map prefix passed to the shared helpers, so lookups resolve against the names
    ''' registered under "Group".
    ''' </summary>
    Private Const FieldMapBase As String = "Group"

    ''' <summary>
    ''' The context and doComparerOverride arguments are passed through unchanged. When the
    ''' caller omits them, they are Nothing and False.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Me is passed along with the prefix, so the information is built for this instance
        ' and not only for the type.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
