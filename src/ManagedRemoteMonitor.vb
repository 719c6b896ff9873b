Imports MSPCore

''' <summary>
''' A remote monitor check. It does not implement INotifyPropertyChanged, and its setters store
''' values without comparing or raising any event, so bound views are not told of changes.
''' </summary>
Public Class ManagedRemoteMonitor
    Inherits ManagedObject
    Implements IManagedObject, IManagedRemoteMonitor


#Region "Fields"

    ''' <summary>
    ''' Integer fields hold 0 and string fields hold Nothing until assigned.
    ''' </summary>
    Private _AgentId As Integer
    Private _AlertAction As Integer
    Private _AlertMessage As String
    Private _CheckAction As Integer
    Private _ContactId As Integer
    Private _DataOut As String
    Private _GroupId As Integer
    Private _Interval As Integer
    Private _Name As String
    Private _SearchId As Integer
    Private _What As String
    Private _Where As String

#End Region

#Region "Control BizClass Required"

    ''' <summary>
    ''' MspObjectId is AgentId under another name. Reading or writing either one reads or writes the
    ''' same field.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return AgentId
        End Get
        Set(value As Integer)
            AgentId = value

        End Set
    End Property

    ''' <summary>
    ''' MspObjectName is Name under another name, and both use the _Name field.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value

        End Set
    End Property


    ''' <summary>
    ''' Walks only the direct children of argXmlNode and matches each child's element name against a
    ''' property name, so the element names are the ones StoreInXml writes. Unknown names are
    ''' skipped, and properties with no matching element keep their current values, so this overlays
    ''' onto the object rather than resetting it. If a name appears twice, the later element wins. A
    ''' Nothing argument fails at FirstChild.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As Xml.XmlNode = argXmlNode.FirstChild
        ' Text and comment nodes are visited too, but their names such as "#text" match no case,
        ' so they are ignored.
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                ' CInt throws on empty or non-numeric text and on values outside Int32. It rounds
                ' fractional text to even, so "2.5" gives 2 and "3.5" gives 4. If it throws
                ' partway through, the earlier children have already been applied.
                Case NameOf(AgentId) : AgentId = CInt(xmlChildNode.InnerText)
                Case NameOf(AlertAction) : AlertAction = CInt(xmlChildNode.InnerText)
                ' String properties take InnerText as it is, so an empty element yields an empty
                ' string rather than Nothing.
                Case NameOf(AlertMessage) : AlertMessage = xmlChildNode.InnerText
                Case NameOf(CheckAction) : CheckAction = CInt(xmlChildNode.InnerText)
                Case NameOf(ContactId) : ContactId = CInt(xmlChildNode.InnerText)
                Case NameOf(DataOut) : DataOut = xmlChildNode.InnerText
                Case NameOf(GroupId) : GroupId = CInt(xmlChildNode.InnerText)
                Case NameOf(Interval) : Interval = CInt(xmlChildNode.InnerText)
                ' Name also backs MspObjectName, so this element sets both.
                Case NameOf(Name) : Name = xmlChildNode.InnerText
                Case NameOf(SearchId) : SearchId = CInt(xmlChildNode.InnerText)
                Case NameOf(What) : What = xmlChildNode.InnerText
                Case NameOf(Where) : Where = xmlChildNode.InnerText
            End Select
            ' Advancing by NextSibling keeps the walk at one level, so values nested deeper than
            ' direct children are never read.
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Writes one entry per property in a fixed order, using NameOf names that RetrieveFromXml
    ''' matches. Renaming any of these properties changes the stored element name, and XML already
    ''' saved under the old name would then be skipped on reading.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        ' MspObjectId gets no element of its own because it is the same value as AgentId.
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AgentId), AgentId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AlertAction), AlertAction)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AlertMessage), AlertMessage)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(CheckAction), CheckAction)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ContactId), ContactId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DataOut), DataOut)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(GroupId), GroupId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Interval), Interval)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Name), Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(SearchId), SearchId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(What), What)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Where), Where)
    End Sub

#End Region

#Region "Interface Properties"

    ''' <summary>
    ''' Also read and written through MspObjectId. Any check added to this setter would apply to
    ''' that path too.
    ''' </summary>
    Public Property AgentId As Integer Implements IManagedRemoteMonitor.AgentId
        Get
            Return _AgentId
        End Get
        Set(value As Integer)

            _AgentId = value
        End Set
    End Property

    Public Property AlertAction As Integer Implements IManagedRemoteMonitor.AlertAction
        Get
            Return _AlertAction
        End Get
        Set(value As Integer)

            _AlertAction = value
        End Set
    End Property

    Public Property AlertMessage As String Implements IManagedRemoteMonitor.AlertMessage
        Get
            Return _AlertMessage
        End Get
        Set(value As String)

            _AlertMessage = value
        End Set
    End Property

    Public Property CheckAction As Integer Implements IManagedRemoteMonitor.CheckAction
        Get
            Return _CheckAction
        End Get
        Set(value As Integer)

            _CheckAction = value
        End Set
    End Property

    Public Property ContactId As Integer Implements IManagedRemoteMonitor.ContactId
        Get
            Return _ContactId
        End Get
        Set(value As Integer)

            _ContactId = value
        End Set
    End Property

    Public Property DataOut As String Implements IManagedRemoteMonitor.DataOut
        Get
            Return _DataOut
        End Get
        Set(value As String)

            _DataOut = value
        End Set
    End Property

    Public Property GroupId As Integer Implements IManagedRemoteMonitor.GroupId
        Get
            Return _GroupId
        End Get
        Set(value As Integer)

            _GroupId = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Integer, including zero and negative values, with no range check.
    ''' </summary>
    Public Property Interval As Integer Implements IManagedRemoteMonitor.Interval
        Get
            Return _Interval
        End Get
        Set(value As Integer)

            _Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Also read and written through MspObjectName, so both properties share this setter.
    ''' </summary>
    Public Property Name As String Implements IManagedRemoteMonitor.Name
        Get
            Return _Name
        End Get
        Set(value As String)

            _Name = value
        End Set
    End Property

    Public Property SearchId As Integer Implements IManagedRemoteMonitor.SearchId
        Get
            Return _SearchId
        End Get
        Set(value As Integer)

            _SearchId = value
        End Set
    End Property

    Public Property What As String Implements IManagedRemoteMonitor.What
        Get
            Return _What
        End Get
        Set(value As String)

            _What = value
        End Set
    End Property

    Public Property Where As String Implements IManagedRemoteMonitor.Where
        Get
            Return _Where
        End Get
        Set(value As String)

            _Where = value
        End Set
    End Property

#End Region

#Region " GetValueFromFieldMap Methods "

    ''' <summary>
    ''' The field map, context and doComparerOverride pass unchanged to the base lookup with this
    ''' type's key.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        ' Only FieldMapBase is supplied by this class, so the result depends on how the base type
        ' resolves fieldMap under the "RemoteMonitor" key.
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' Every field-map call in this class passes this key. GetFieldMapInformation also passes this
    ''' instance.
    ''' </summary>
    Const FieldMapBase As String = "RemoteMonitor"

#Region " GetStaticFieldMaps "

    ''' <summary>
    ''' Takes no instance, so the names returned depend only on the type key and not on this
    ''' object's property values.
    ''' </summary>
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

#End Region

#Region " GetFieldMapInformation "

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' dataContext and fieldMap are passed on as given, with no null check in this method.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
