' ManagedClient holds one client record as auto-properties and moves it to and from an XML node.
' StoreInXml writes each field as a named entry through XmlHelper.ConditionalAddNameProperty, and
' RetrieveFromXml walks the node's children and assigns fields whose element names match.
' MspObjectId and MspObjectName read and write ClientId and Name directly, so the generic
' IManagedObject view and the IManagedClient view share the same state. Field-map queries go to
' inherited ManagedObject helpers, keyed by the constant "Client" prefix.
Imports Interfaces.Common
Imports Interfaces.Mediator
Imports Interfaces.ScheduleEngine
Imports System.Xml

Public Class ManagedClient
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedClient

    ''' <summary>
    ''' Every field-map helper call below receives this key to select this type's mappings, so
    ''' changing it changes which field maps resolve.
    ''' </summary>
    Private Const FieldMapBase As String = "Client"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Has no storage of its own: setting MspObjectId to 5 makes ClientId 5, and the reverse also
    ''' holds.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return ClientId
        End Get
        Set(value As Integer)
            ClientId = value
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    ''' <summary>
    ''' Whether each entry is actually written is decided inside the helper, not here. The element
    ''' names used must stay identical to the strings tested in RetrieveFromXml, or a stored field
    ''' will not load back.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ExternalId", ExternalId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Guid", Guid)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "FirstName", FirstName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastName", LastName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Company", Company)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address1", Address1)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address2", Address2)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "City", City)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "State", State)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Zipcode", Zipcode)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Country", Country)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Phone", Phone)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Fax", Fax)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Comment", Comment)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Permissions", Permissions)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastDate", LastDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastUser", LastUser)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "SupportMins", SupportMins)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Flags", Flags)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Score", Score)
    End Sub

    Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        ' Only direct children are visited, via FirstChild and NextSibling, so nested elements are
        ' ignored. Unknown names match no test and are skipped. If a name appears twice, the later
        ' element wins because each assignment overwrites. Fields with no matching element keep
        ' their current values.
        Dim XmlNode As XmlNode = argXmlNode.FirstChild
        Do Until XmlNode Is Nothing
            ' InnerText is a string, and assigning it to an Integer property relies on implicit
            ' conversion. Text such as "abc" or an empty string throws InvalidCastException, which
            ' stops the loop and leaves the fields already read in place.
            If XmlNode.Name = "ClientId" Then ClientId = XmlNode.InnerText
            If XmlNode.Name = "ExternalId" Then ExternalId = XmlNode.InnerText
            If XmlNode.Name = "Guid" Then Guid = XmlNode.InnerText
            If XmlNode.Name = "Name" Then Name = XmlNode.InnerText
            If XmlNode.Name = "FirstName" Then FirstName = XmlNode.InnerText
            If XmlNode.Name = "LastName" Then LastName = XmlNode.InnerText
            If XmlNode.Name = "Company" Then Company = XmlNode.InnerText
            If XmlNode.Name = "Address1" Then Address1 = XmlNode.InnerText
            If XmlNode.Name = "Address2" Then Address2 = XmlNode.InnerText
            If XmlNode.Name = "City" Then City = XmlNode.InnerText
            If XmlNode.Name = "State" Then State = XmlNode.InnerText
            If XmlNode.Name = "Zipcode" Then Zipcode = XmlNode.InnerText
            If XmlNode.Name = "Country" Then Country = XmlNode.InnerText
            If XmlNode.Name = "Phone" Then Phone = XmlNode.InnerText
            If XmlNode.Name = "Fax" Then Fax = XmlNode.InnerText
            If XmlNode.Name = "Comment" Then Comment = XmlNode.InnerText
            If XmlNode.Name = "Permissions" Then Permissions = XmlNode.InnerText
            ' The Date conversion from text follows the current culture, so the same string can
            ' parse differently, or fail, on machines with different regional settings.
            If XmlNode.Name = "LastDate" Then LastDate = XmlNode.InnerText
            If XmlNode.Name = "LastUser" Then LastUser = XmlNode.InnerText
            If XmlNode.Name = "SupportMins" Then SupportMins = XmlNode.InnerText
            If XmlNode.Name = "Flags" Then Flags = XmlNode.InnerText
            If XmlNode.Name = "Score" Then Score = XmlNode.InnerText
            ' This advance must stay outside the If tests; without it the loop would never end.
            XmlNode = XmlNode.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' The context and doComparerOverride arguments pass through unchanged; only the "Client"
    ''' prefix is added here.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    ''' <summary>
    ''' Unlike the other two lookups, this one passes Me, so the base helper can read values from
    ''' this instance.
    ''' </summary>
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedClient.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    ''' <summary>
    ''' These are plain auto-properties with no validation. Until they are set or loaded, strings
    ''' are Nothing, numbers are 0 and LastDate holds the Date default.
    ''' </summary>
    Public Property Name As String Implements IManagedClient.Name
    Public Property Address1 As String Implements IManagedClient.Address1
    Public Property Address2 As String Implements IManagedClient.Address2
    Public Property City As String Implements IManagedClient.City
    Public Property ClientId As Integer Implements IManagedClient.ClientId
    Public Property ExternalId As Integer Implements IManagedClient.ExternalId
    Public Property Fax As String Implements IManagedClient.Fax
    Public Property FirstName As String Implements IManagedClient.FirstName
    Public Property Guid As String Implements IManagedClient.Guid
    Public Property LastName As String Implements IManagedClient.LastName
    Public Property Phone As String Implements IManagedClient.Phone
    Public Property State As String Implements IManagedClient.State
    Public Property Zipcode As String Implements IManagedClient.Zipcode
    Public Property Comment As String Implements IManagedClient.Comment
    Public Property Company As String Implements IManagedClient.Company
    Public Property Country As String Implements IManagedClient.Country
    Public Property Permissions As Integer Implements IManagedClient.Permissions
    Public Property Flags As Integer Implements IManagedClient.Flags
    Public Property LastDate As Date Implements IManagedClient.LastDate
    Public Property LastUser As String Implements IManagedClient.LastUser
    Public Property Score As Integer Implements IManagedClient.Score
    Public Property SupportMins As Integer Implements IManagedClient.SupportMins
End Class
