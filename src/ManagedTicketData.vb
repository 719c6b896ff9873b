' Holds one ticket data entry: its own id, a TicketId, a type code, text, attachment, address,
' user and date. It copies those eight properties to and from child elements of an XmlNode.
' MspObjectId exposes TicketDataId, and MspObjectName exposes the Data text, so generic code that
' shows an object's name shows this entry's content. Field-map lookups go through ManagedObject
' with the "TicketData" key.
Imports System.Xml
Public Class ManagedTicketData
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedTicketData

    ''' <summary>
    ''' Type key that tells the shared ManagedObject helpers which field-map entries apply to this
    ''' class.
    ''' </summary>
    Private Const FieldMapBase As String = "TicketData"

    Public Sub New()
    End Sub

#Region "IManagedObject"

    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return TicketDataId
        End Get
        Set(ByVal value As Integer)
            TicketDataId = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes Data, the entry's content. There is no separate name property, so setting
    ''' MspObjectName overwrites that content.
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Data
        End Get
        Set(ByVal value As String)
            Data = value
        End Set
    End Property

    ''' <summary>
    ''' Writes fields under the element names that RetrieveFromXml compares against; keep the two
    ''' lists in step.
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml

        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketDataId", TicketDataId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketId", TicketId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "DataType", DataType)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Data", Data)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Attachment", Attachment)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Address", Address)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserId", UserId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketDataDate", TicketDataDate)
    End Sub

    ''' <summary>
    ''' Merges matching children into the current properties. An element that is missing leaves its
    ''' property as it was, unknown names are skipped, and a duplicated element resolves to the last
    ''' one read.
    ''' </summary>
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As XmlNode

        xmlChildNode = argXmlNode.FirstChild
        While Not xmlChildNode Is Nothing

            If xmlChildNode.Name = "TicketDataId" Then
                ' Integer and Date properties take InnerText through Visual Basic's implicit
                ' String conversion. Empty or non-numeric text throws InvalidCastException here
                ' and ends the walk part way, with earlier fields already assigned.
                TicketDataId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "TicketId" Then
                TicketId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "DataType" Then
                DataType = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Data" Then
                Data = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Attachment" Then
                Attachment = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Address" Then
                Address = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "UserId" Then
                UserId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "TicketDataDate" Then
                ' The text is parsed by the implicit String-to-Date conversion, which follows the
                ' current culture's date rules.
                TicketDataDate = xmlChildNode.InnerText
            End If

            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

#End Region

    Public Property Address As String Implements IManagedTicketData.Address
    Public Property Attachment As String Implements IManagedTicketData.Attachment
    Public Property Data As String Implements IManagedTicketData.Data
    Public Property DataType As Integer Implements IManagedTicketData.DataType
    Public Property TicketDataDate As Date Implements IManagedTicketData.TicketDataDate
    Public Property TicketDataId As Integer Implements IManagedTicketData.TicketDataId
    Public Property TicketId As Integer Implements IManagedTicketData.TicketId
    Public Property UserId As Integer Implements IManagedTicketData.UserId

#Region "IFieldMappedDataObject"
    ''' <summary>
    ''' Differs from the sibling ticket classes only in the key it passes.
    ''' </summary>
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
