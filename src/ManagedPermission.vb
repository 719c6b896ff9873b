''' <summary>
''' Permission entry holding ClassID, PermID and a Long Permission value. It takes part in field
''' maps under "Permission" and in XML.
''' </summary>
Public Class ManagedPermission
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedPermission

    Private _classID As Integer
    Private _permID As Integer
    Private _permission As Long

    Public Property ClassID As Integer Implements IManagedPermission.ClassID
        Get
            Return _classID
        End Get
        Set(ByVal value As Integer)
            _classID = value
        End Set
    End Property

    Public Property PermID As Integer Implements IManagedPermission.PermID
        Get
            Return _permID
        End Get
        Set(ByVal value As Integer)
            _permID = value
        End Set
    End Property

    Public Property Permission As Long Implements IManagedPermission.Permission
        Get
            Return _permission
        End Get
        Set(ByVal value As Long)
            _permission = value
        End Set
    End Property

#Region "IManagedObject"
    ''' <summary>
    ''' Reading throws NotImplementedException and writes are ignored, so any path that needs this
    ''' object's MspObjectId, such as a ManagedObjectId lazy load, fails for permissions.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Throw New NotImplementedException
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Behaves like MspObjectId: reads throw and assigned names are discarded.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)

        End Set
    End Property
    ''' <summary>
    ''' Each value is converted implicitly from InnerText, so non-numeric text throws. Elements that
    ''' are absent leave their fields at their prior values.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim XmlNode As System.Xml.XmlNode = argXmlNode.FirstChild
        Do Until XmlNode Is Nothing
            If XmlNode.Name = "ClassID" Then ClassID = XmlNode.InnerText
            If XmlNode.Name = "PermID" Then PermID = XmlNode.InnerText
            If XmlNode.Name = "Permission" Then Permission = XmlNode.InnerText
            XmlNode = XmlNode.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Writes the same three element names that RetrieveFromXml reads back.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClassID", ClassID)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "PermID", PermID)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Permission", Permission)
    End Sub

    ''' <summary>
    ''' Maps for this type must begin with "Permission.", for example "Permission.PermID".
    ''' </summary>
    Private Const FieldMapBase As String = "Permission"
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return Me.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function
    ' Not really needed, but just put it here incase it ever is needed
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region
End Class
