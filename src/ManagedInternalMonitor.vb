Option Explicit On

''' <summary>
''' Represents InternalMonitor object and its values/behaviors
''' </summary>
Public Class ManagedInternalMonitor
    Inherits ManagedObject
    Implements IManagedInternalMonitor


#Region "Properties"

    ''' <summary>
    ''' This id doubles as the MspObjectId of the monitor.
    ''' </summary>
    Public Property AgentId As Integer Implements IManagedInternalMonitor.AgentId

    Public Property AlertAction As Integer Implements IManagedInternalMonitor.AlertAction

    Public Property AlertMessage As String Implements IManagedInternalMonitor.AlertMessage

    Public Property CheckAction As Integer Implements IManagedInternalMonitor.CheckAction

    ''' <summary>
    ''' The client, computer and location ids are independent values. Nothing in this class
    ''' keeps them consistent with each other.
    ''' </summary>
    Public Property ClientId As Integer Implements IManagedInternalMonitor.ClientId

    Public Property ComputerId As Integer Implements IManagedInternalMonitor.ComputerId

    Public Property DataOut As String Implements IManagedInternalMonitor.DataOut

    Public Property FailCount As Integer Implements IManagedInternalMonitor.FailCount

    Public Property LocationId As Integer Implements IManagedInternalMonitor.LocationId

    Public Property Name As String Implements IManagedInternalMonitor.Name

    Public Property What As String Implements IManagedInternalMonitor.What

    Public Property Where As String Implements IManagedInternalMonitor.Where

#End Region

#Region " Explicitly Implemented functions "

    ''' <summary>
    ''' The IMspObject id is AgentId, not a separate monitor id. Setting MspObjectId overwrites
    ''' AgentId, so the two always match.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return AgentId
        End Get
        Set
            AgentId = value
        End Set
    End Property

    ''' <summary>
    ''' The IMspObject name is the monitor Name, and both properties read and write the same
    ''' value.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Name
        End Get
        Set
            Name = value
        End Set
    End Property

    ''' <summary>
    ''' Reads only the direct children of argXmlNode and matches each element's name against a
    ''' property name. Unknown elements are skipped. A missing element leaves its property
    ''' unchanged. A repeated element overwrites the earlier one, so the last occurrence wins.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As Xml.XmlNode = argXmlNode.FirstChild
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                ' CInt throws InvalidCastException on text such as "abc" or on empty text. Text
                ' with a fraction is rounded half to even, so "2.5" becomes 2 and "3.5" becomes 4.
                ' The same applies to every CInt case below.
                Case NameOf(AgentId) : AgentId = CInt(xmlChildNode.InnerText)
                Case NameOf(AlertAction) : AlertAction = CInt(xmlChildNode.InnerText)
                ' String properties take InnerText exactly as it is, with no trimming. An element
                ' with no text gives an empty string rather than Nothing.
                Case NameOf(AlertMessage) : AlertMessage = xmlChildNode.InnerText
                Case NameOf(CheckAction) : CheckAction = CInt(xmlChildNode.InnerText)
                Case NameOf(ClientId) : ClientId = CInt(xmlChildNode.InnerText)
                Case NameOf(ComputerId) : ComputerId = CInt(xmlChildNode.InnerText)
                Case NameOf(DataOut) : DataOut = xmlChildNode.InnerText
                Case NameOf(FailCount) : FailCount = CInt(xmlChildNode.InnerText)
                Case NameOf(LocationId) : LocationId = CInt(xmlChildNode.InnerText)
                Case NameOf(Name) : Name = xmlChildNode.InnerText
                Case NameOf(What) : What = xmlChildNode.InnerText
                Case NameOf(Where) : Where = xmlChildNode.InnerText
            End Select
            ' Stepping to NextSibling ends the loop once it returns Nothing. Comment or text nodes
            ' are visited too, but their names match no case, so they are passed over.
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Writes each property under the same NameOf name that RetrieveFromXml matches, so a node
    ''' written here reads back into the same properties. A new property needs a matching line in
    ''' both methods. Whether each value is actually written is decided inside
    ''' ConditionalAddNameProperty.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AgentId), AgentId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AlertAction), AlertAction)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(AlertMessage), AlertMessage)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(CheckAction), CheckAction)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ClientId), ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(ComputerId), ComputerId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(DataOut), DataOut)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(FailCount), FailCount)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(LocationId), LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Name), Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(What), What)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Where), Where)
    End Sub

#Region "IFieldMap Functions"

    ''' <summary>
    ''' Field map prefix passed to the shared helpers, so lookups resolve against the names
    ''' registered under "InternalMonitor".
    ''' </summary>
    Private Const FieldMapBase As String = "InternalMonitor"

    ''' <summary>
    ''' Forwards the lookup to the shared helper under the "InternalMonitor" prefix. The context and
    ''' doComparerOverride arguments pass through unchanged, including their defaults of Nothing and
    ''' False.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' The list of names comes entirely from the helper for this type's prefix. This class adds
    ''' nothing to it and filters nothing out.
    ''' </summary>
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me along with the prefix, so the helper can read values from this monitor
        ' instance as well as use the map name and context.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
