' Holds a ticket priority as an id and a name and converts both to and from child elements of an
' XmlNode named by NameOf on the properties. MspObjectId and MspObjectName alias Id and Name.
' Field-map lookups go to ManagedObject under the "TicketPriority" key.
Imports System.Xml
Public Class ManagedTicketPriority
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedTicketPriority

    Private Const FieldMapBase As String = "TicketPriority"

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
            Return Name
        End Get
        Set(ByVal value As String)
            Name = value
        End Set
    End Property

    ''' <summary>
    ''' Walks the children once. A child named Id goes through CInt, which throws
    ''' InvalidCastException on empty or non-numeric text, while Name is copied as is. Missing
    ''' elements leave the property unchanged, and later duplicates overwrite earlier ones.
    ''' </summary>
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As XmlNode = argXmlNode.FirstChild
        While xmlChildNode IsNot Nothing
            Select Case xmlChildNode.Name
                Case NameOf(Id) : Id = CInt(xmlChildNode.InnerText)
                Case NameOf(Name) : Name = xmlChildNode.InnerText
            End Select
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Element names match the ones RetrieveFromXml compares against because both sides use NameOf.
    ''' Renaming a property changes both sides together, but XML saved under the old name then stops
    ''' being read.
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Id), Id)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(Name), Name)
    End Sub


#End Region

    Public Property Id As Integer Implements IManagedTicketPriority.Id
    Public Property Name As String Implements IManagedTicketPriority.Name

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
