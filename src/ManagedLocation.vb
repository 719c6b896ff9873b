' Holds the contact and address details of a location and maps them to and from XML child elements
' one field at a time. Its generic managed-object identity forwards to LocationId and Name, so
' setting either side changes the other. Field-map queries go to the shared base helpers under the
' "Location" prefix, with this instance supplied when it is needed.
Option Explicit On

''' <summary>
''' Represents Location object and its values/behaviors
''' </summary>
Public Class ManagedLocation
    Inherits ManagedObject
    Implements IManagedLocation


#Region "Properties"

    Public Property Address As String Implements IManagedLocation.Address

    Public Property City As String Implements IManagedLocation.City

    Public Property ClientId As Integer Implements IManagedLocation.ClientId

    Public Property Comments As String Implements IManagedLocation.Comments

    Public Property ContactId As Integer Implements IManagedLocation.ContactId

    Public Property Fax As String Implements IManagedLocation.Fax

    Public Property LocationId As Integer Implements IManagedLocation.LocationId

    Public Property Name As String Implements IManagedLocation.Name

    Public Property Phone As String Implements IManagedLocation.Phone

    Public Property State As String Implements IManagedLocation.State

    Public Property Zip As String Implements IManagedLocation.Zip

    Public Property Country As String Implements IManagedLocation.Country

#End Region

#Region " Explicitly Implemented functions "

    ''' <summary>
    ''' Reads and writes LocationId directly, so assigning 42 here makes LocationId 42.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return LocationId
        End Get
        Set(value As Integer)
            LocationId = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by Name rather than a separate field.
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
    ''' Walks only the direct children of the given node, matching each element name exactly.
    ''' Unknown elements are skipped, properties with no matching element keep their current values,
    ''' and a repeated element overwrites the earlier one.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim XmlNode As Xml.XmlNode = argXmlNode.FirstChild
        Do Until XmlNode Is Nothing
            ' The integer properties are assigned from InnerText through implicit conversion, so
            ' text such as "12" becomes 12, while empty or non-numeric text raises a conversion
            ' error and stops the loop partway.
            If XmlNode.Name = "LocationId" Then LocationId = XmlNode.InnerText
            If XmlNode.Name = "ClientId" Then ClientId = XmlNode.InnerText
            If XmlNode.Name = "ContactId" Then ContactId = XmlNode.InnerText
            If XmlNode.Name = "Name" Then Name = XmlNode.InnerText
            If XmlNode.Name = "Address" Then Address = XmlNode.InnerText
            If XmlNode.Name = "City" Then City = XmlNode.InnerText
            If XmlNode.Name = "State" Then State = XmlNode.InnerText
            If XmlNode.Name = "Zip" Then Zip = XmlNode.InnerText
            If XmlNode.Name = "Country" Then Country = XmlNode.InnerText
            If XmlNode.Name = "Phone" Then Phone = XmlNode.InnerText
            If XmlNode.Name = "Fax" Then Fax = XmlNode.InnerText
            If XmlNode.Name = "Comments" Then Comments = XmlNode.InnerText
            ' Advancing before the next pass is what ends the loop once the last sibling returns
            ' Nothing.
            XmlNode = XmlNode.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Uses the same element names that RetrieveFromXml matches, so renaming an element on one side
    ''' breaks round trips unless the other side is changed too.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocationId", LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ContactId", ContactId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address", Address)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "City", City)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "State", State)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Zip", Zip)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Country", Country)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Phone", Phone)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Fax", Fax)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Comments", Comments)
    End Sub

#Region "IFieldMap Functions"

    ''' <summary>
    ''' Field map prefix passed to the shared helpers. Lookups for a location resolve against
    ''' the names registered under "Location", so changing this string changes which field
    ''' maps a location exposes.
    ''' </summary>
    Private Const FieldMapBase As String = "Location"

    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    ''' <summary>
    ''' Passes Me so the helper can work with this location's own values when building the
    ''' information.
    ''' </summary>
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#End Region

End Class
