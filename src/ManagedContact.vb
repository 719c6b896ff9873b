Imports System.Xml

''' <summary>
''' Holds one contact's identity, address, phone and messaging fields. The IManagedObject id and
''' name are not stored separately; they map onto ContactId and LastName.
''' </summary>
Public Class ManagedContact
    Inherits ManagedObject
    Implements IManagedObject, IManagedContact

#Region "Member Variables"
    ''' <summary>
    ''' Integer ids read as 0 until assigned. The string fields below read as Nothing, not an empty
    ''' string, until assigned.
    ''' </summary>
    Private _contactId As Integer
    ''' <summary>
    ''' These three ids are stored as given with no range or uniqueness check, and each is written
    ''' to and read from an XML element of the same name as its property.
    ''' </summary>
    Private _locationId As Integer
    Private _clientId As Integer
    Private _externalId As Integer

    ''' <summary>
    ''' Stored and returned as given; no flag bits are read or checked in this class.
    ''' </summary>
    Private _contactFlags As Integer
    ''' <summary>
    ''' Kept as a plain string rather than a System.Guid, so no format is checked on set or on load
    ''' from XML.
    ''' </summary>
    Private _guid As String

    ''' <summary>
    ''' Name and address text is stored exactly as assigned, with no trimming, casing or validation
    ''' anywhere in this class.
    ''' </summary>
    Private _firstName As String
    Private _lastName As String
    Private _address1 As String
    Private _address2 As String
    Private _city As String
    Private _state As String
    Private _zipcode As String

    ''' <summary>
    ''' Phone-type numbers are free text, so any separators or prefixes the caller supplies are kept
    ''' as they are.
    ''' </summary>
    Private _phone As String
    Private _cell As String
    Private _fax As String
    Private _pager As String

    ''' <summary>
    ''' Email and messaging handles are free text as well, and nothing here checks their format.
    ''' </summary>
    Private _email As String
    Private _msn As String
    Private _aim As String
    Private _icq As String
#End Region

    ''' <summary>
    ''' ContactId is also reached through MspObjectId, so a write through either property changes
    ''' the value both return.
    ''' </summary>
    Public Property ContactId() As Integer Implements IManagedContact.ContactId
        Get
            Return _contactId
        End Get
        Set(value As Integer)
            _contactId = value
        End Set
    End Property

    Public Property LocationId() As Integer Implements IManagedContact.LocationId
        Get
            Return _locationId
        End Get
        Set(value As Integer)
            _locationId = value
        End Set
    End Property

    Public Property ClientId() As Integer Implements IManagedContact.ClientId
        Get
            Return _clientId
        End Get
        Set(value As Integer)
            _clientId = value
        End Set
    End Property

    Public Property ExternalId() As Integer Implements IManagedContact.ExternalId
        Get
            Return _externalId
        End Get
        Set(value As Integer)
            _externalId = value
        End Set
    End Property

    Public Property Guid() As String Implements IManagedContact.Guid
        Get
            Return _guid
        End Get
        Set(value As String)
            _guid = value
        End Set
    End Property

    Public Property FirstName() As String Implements IManagedContact.FirstName
        Get
            Return _firstName
        End Get
        Set(value As String)
            _firstName = value
        End Set
    End Property

    ''' <summary>
    ''' LastName doubles as MspObjectName, so generic code that renames the object replaces this
    ''' surname.
    ''' </summary>
    Public Property LastName() As String Implements IManagedContact.LastName
        Get
            Return _lastName
        End Get
        Set(value As String)
            _lastName = value
        End Set
    End Property

    Public Property Address1() As String Implements IManagedContact.Address1
        Get
            Return _address1
        End Get
        Set(value As String)
            _address1 = value
        End Set
    End Property

    Public Property Address2() As String Implements IManagedContact.Address2
        Get
            Return _address2
        End Get
        Set(value As String)
            _address2 = value
        End Set
    End Property

    Public Property City() As String Implements IManagedContact.City
        Get
            Return _city
        End Get
        Set(value As String)
            _city = value
        End Set
    End Property

    Public Property State() As String Implements IManagedContact.State
        Get
            Return _state
        End Get
        Set(value As String)
            _state = value
        End Set
    End Property

    Public Property Zipcode() As String Implements IManagedContact.Zipcode
        Get
            Return _zipcode
        End Get
        Set(value As String)
            _zipcode = value
        End Set
    End Property

    Public Property Phone() As String Implements IManagedContact.Phone
        Get
            Return _phone
        End Get
        Set(value As String)
            _phone = value
        End Set
    End Property

    Public Property Cell() As String Implements IManagedContact.Cell
        Get
            Return _cell
        End Get
        Set(value As String)
            _cell = value
        End Set
    End Property

    Public Property Fax() As String Implements IManagedContact.Fax
        Get
            Return _fax
        End Get
        Set(value As String)
            _fax = value
        End Set
    End Property

    Public Property Pager() As String Implements IManagedContact.Pager
        Get
            Return _pager
        End Get
        Set(value As String)
            _pager = value
        End Set
    End Property

    Public Property Email() As String Implements IManagedContact.Email
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
        End Set
    End Property

    Public Property MSN() As String Implements IManagedContact.MSN
        Get
            Return _msn
        End Get
        Set(value As String)
            _msn = value
        End Set
    End Property

    Public Property AIM() As String Implements IManagedContact.AIM
        Get
            Return _aim
        End Get
        Set(value As String)
            _aim = value
        End Set
    End Property

    Public Property ICQ() As String Implements IManagedContact.ICQ
        Get
            Return _icq
        End Get
        Set(value As String)
            _icq = value
        End Set
    End Property

    Public Property ContactFlags() As Integer Implements IManagedContact.ContactFlags
        Get
            Return _contactFlags
        End Get
        Set(value As Integer)
            _contactFlags = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for ContactId. Reading or writing either one touches the same field, so callers using
    ''' the generic id get the contact id.
    ''' </summary>
    Public Property MspObjectId() As Integer Implements IManagedObject.MspObjectId
        Get
            Return ContactId
        End Get
        Set(value As Integer)
            ContactId = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for LastName only. Setting the generic name overwrites the last name and leaves
    ''' FirstName untouched, so two contacts with the same surname have the same name here.
    ''' </summary>
    Public Property MspObjectName() As String Implements IManagedObject.MspObjectName
        Get
            Return LastName
        End Get
        Set(value As String)
            LastName = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one child element per property under argXmlNode, each named exactly as the property.
    ''' RetrieveFromXml finds fields only by these element names, so renaming one side without the
    ''' other drops that field on a round trip. The write order does not matter to the reader, which
    ''' matches by name alone.
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ContactId", ContactId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocationId", LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ExternalId", ExternalId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ContactFlags", ContactFlags)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Guid", Guid)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "FirstName", FirstName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastName", LastName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address1", Address1)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address2", Address2)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "City", City)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "State", State)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Zipcode", Zipcode)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Phone", Phone)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Cell", Cell)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Fax", Fax)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Pager", Pager)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Email", Email)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "MSN", MSN)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "AIM", AIM)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ICQ", ICQ)
    End Sub

    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        ' Only direct children are visited, starting at FirstChild and moving by NextSibling, so
        ' deeper elements are ignored. If argXmlNode has no children, FirstChild is Nothing, the
        ' loop never runs, and every field keeps its current value.
        Dim XmlNode As XmlNode = argXmlNode.FirstChild
        ' Fields that have no matching child are left as they were, so loading into an instance
        ' that is already filled merges values rather than resetting them. Children with unknown
        ' names match no test and are skipped. If a name appears twice, the later sibling wins
        ' because it is assigned last.
        Do Until XmlNode Is Nothing
            ' InnerText is a string assigned to an Integer property, which relies on implicit
            ' conversion. Text of "42" gives 42, while non-numeric text, including an empty
            ' element, throws InvalidCastException and stops the load partway. Fields assigned
            ' from earlier siblings keep their new values when that happens.
            If XmlNode.Name = "ContactId" Then ContactId = XmlNode.InnerText
            If XmlNode.Name = "LocationId" Then LocationId = XmlNode.InnerText
            If XmlNode.Name = "ClientId" Then ClientId = XmlNode.InnerText
            If XmlNode.Name = "ExternalId" Then ExternalId = XmlNode.InnerText
            ' ContactFlags goes through the same string-to-Integer conversion as the ids, so a
            ' non-numeric flags element fails the same way.
            If XmlNode.Name = "ContactFlags" Then ContactFlags = XmlNode.InnerText
            ' String fields take InnerText directly. An element with no text therefore assigns an
            ' empty string, which is not the Nothing an unassigned field holds.
            If XmlNode.Name = "Guid" Then Guid = XmlNode.InnerText
            If XmlNode.Name = "FirstName" Then FirstName = XmlNode.InnerText
            If XmlNode.Name = "LastName" Then LastName = XmlNode.InnerText
            If XmlNode.Name = "Address1" Then Address1 = XmlNode.InnerText
            If XmlNode.Name = "Address2" Then Address2 = XmlNode.InnerText
            If XmlNode.Name = "City" Then City = XmlNode.InnerText
            If XmlNode.Name = "State" Then State = XmlNode.InnerText
            If XmlNode.Name = "Zipcode" Then Zipcode = XmlNode.InnerText
            If XmlNode.Name = "Phone" Then Phone = XmlNode.InnerText
            If XmlNode.Name = "Cell" Then Cell = XmlNode.InnerText
            If XmlNode.Name = "Fax" Then Fax = XmlNode.InnerText
            If XmlNode.Name = "Pager" Then Pager = XmlNode.InnerText
            If XmlNode.Name = "Email" Then Email = XmlNode.InnerText
            If XmlNode.Name = "MSN" Then MSN = XmlNode.InnerText
            If XmlNode.Name = "AIM" Then AIM = XmlNode.InnerText
            If XmlNode.Name = "ICQ" Then ICQ = XmlNode.InnerText
            ' The advance must stay as the last step inside the loop body, because the Do Until
            ' test only ends the loop once NextSibling returns Nothing after the final child.
            ' Leaving it out would repeat the same node forever.
            XmlNode = XmlNode.NextSibling
        Loop
    End Sub

#Region "Field Map Information"
    ''' <summary>
    ''' Type key passed to every base field-map helper in this class. Renaming it changes which map
    ''' entries all three lookups resolve against.
    ''' </summary>
    Private Const FieldMapBase As String = "Contact"

    ''' <summary>
    ''' Delegates to the base helper under the "Contact" key. This method adds no lookup logic of
    ''' its own, so how a given fieldMap name resolves depends entirely on that helper.
    ''' </summary>
    Public Overloads Function GetValueFromFieldMap(ByVal fieldMap As String, _
                                                   Optional ByVal context As IContext = Nothing, _
                                                   Optional ByVal doComparerOverride As Boolean = False) As Object _
        Implements IManagedObject.GetValueFromFieldMap
        ' The context and comparer flag pass through unchanged. The context is Nothing when the
        ' caller omits it.
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' The result depends only on FieldMapBase, so every ManagedContact instance receives the same
    ''' list.
    ''' </summary>
    Public Overloads Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        ' The names come from the type key alone, not from this instance's values.
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    ''' <summary>
    ''' Unlike the two methods above, this one passes both the caller's dataContext and the current
    ''' instance to the base helper.
    ''' </summary>
    Public Overloads Function GetFieldMapInformation(ByVal fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Me is passed so the base helper can read this instance, unlike the name list above.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region
End Class
