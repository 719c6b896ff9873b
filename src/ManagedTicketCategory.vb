' Holds a ticket category's id, name and description and converts them to and from child elements
' of an XmlNode, using the property names themselves as element names. MspObjectId and
' MspObjectName alias Id and CategoryName. The field-map functions hand the "TicketCategory" key
' to ManagedObject.
Imports System.Xml
Public Class ManagedTicketCategory
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedTicketCategory

    Private Const FieldMapBase As String = "TicketCategory"

    Public Sub New()

    End Sub

#Region "IManagedObject"

    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return Id
        End Get
        Set(ByVal value As Integer)
            Id = value
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return CategoryName
        End Get
        Set(ByVal value As String)
            CategoryName = value
        End Set
    End Property

    ''' <summary>
    ''' NameOf ties each element name to its property, so renaming a property also renames the
    ''' element read here and the one StoreInXml writes. XML saved under the old name then no longer
    ''' matches. Absent elements leave properties unchanged, unmatched children are ignored, and a
    ''' repeated element overwrites the earlier value.
    ''' </summary>
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As XmlNode = argXmlNode.FirstChild
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                ' CInt throws InvalidCastException when the text is empty or not numeric, which
                ' ends the walk with earlier fields already set.
                Case NameOf(Id) : Id = CInt(xmlChildNode.InnerText)
                Case NameOf(CategoryName) : CategoryName = xmlChildNode.InnerText
                Case NameOf(Description) : Description = xmlChildNode.InnerText
            End Select
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Id), Id)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(CategoryName), CategoryName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Description), Description)
    End Sub

#End Region

    Public Property Id As Integer Implements IManagedTicketCategory.Id
    Public Property CategoryName As String Implements IManagedTicketCategory.CategoryName
    ''' <summary>
    ''' Description belongs to neither MspObject alias; it reaches XML only through its own element.
    ''' </summary>
    Public Property Description As String Implements IManagedTicketCategory.Description

#Region "IFieldMappedDataObject"
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region

End Class
