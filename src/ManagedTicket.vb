' Holds one ticket's 22 fields as auto-properties and moves them to and from XML. StoreInXml
' writes each property as a named child of the given node. RetrieveFromXml walks that node's
' children and copies every child whose name matches back into the property of the same name.
' MspObjectId and MspObjectName expose TicketId and Subject under the shared IManagedObject
' contract. The three field-map functions pass the key "Ticket" to ManagedObject routines, which
' handle lookups by field-map name for this type.
Imports System.Xml
Public Class ManagedTicket
    Inherits ManagedObject
    Implements IManagedObject
    Implements IManagedTicket

    ''' <summary>
    ''' Type key handed to each ManagedObject field-map helper below. It is the only argument that
    ''' tells those shared helpers this object is a ticket, since the sibling classes pass
    ''' "TicketCategory", "TicketData", "TicketPriority" and "TicketStatus".
    ''' </summary>
    Private Const FieldMapBase As String = "Ticket"

    ''' <summary>
    ''' Leaves every property at its type default until RetrieveFromXml or a caller fills it: 0 for
    ''' integers, Nothing for strings and Date.MinValue for dates.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "IManagedObject"

    ''' <summary>
    ''' Alias for TicketId, not a separate value: reading or writing either one reads or writes the
    ''' same storage, so code working through IManagedObject sees the ticket's own id.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return TicketId
        End Get
        Set(ByVal value As Integer)
            TicketId = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for Subject, so setting MspObjectName changes the ticket's subject. StoreInXml writes
    ''' that value only once, under "Subject".
    ''' </summary>
    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return Subject
        End Get
        Set(ByVal value As String)
            Subject = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the ticket's fields into argXmlNode under the element names that RetrieveFromXml
    ''' matches. If an element is renamed here, rename it there too, or that field stops coming
    ''' back.
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml

        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Category", Category)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "CCEmail", CCEmail)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ComputerId", ComputerId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ContactDate", ContactDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "DueDate", DueDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ExternalId", ExternalId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "GroupId", GroupId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "GUID", GUID)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Level", Level)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocationId", LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "MonitorId", MonitorId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Priority", Priority)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ProjectId", ProjectId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "RequestorEmail", RequestorEmail)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "StartedDate", StartedDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Status", Status)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Subject", Subject)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketId", TicketId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Time", Time)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "UpdateDate", UpdateDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserId", UserId)
    End Sub

    ''' <summary>
    ''' Properties whose element is absent keep their current value instead of being reset, so
    ''' calling this on an already-filled ticket merges the XML over it. Children with unknown
    ''' names, including text or comment nodes, match no test and are skipped, and child order does
    ''' not matter.
    ''' </summary>
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        Dim xmlChildNode As XmlNode

        xmlChildNode = argXmlNode.FirstChild
        ' Each branch is a separate If, not ElseIf, so every child is compared against all 22
        ' names; the names are distinct, so at most one matches. If the same element appears
        ' twice, the later sibling's value wins.
        While Not xmlChildNode Is Nothing


            ' InnerText is always a String, and assigning it to an Integer or Date property relies
            ' on Visual Basic's implicit conversion. Text such as "abc", or an empty element,
            ' throws InvalidCastException at that assignment and stops the loop, leaving fields
            ' read earlier already set.
            If xmlChildNode.Name = "Category" Then
                Category = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "CCEmail" Then
                CCEmail = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "ClientId" Then
                ClientId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "ComputerId" Then
                ComputerId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "ContactDate" Then
                ' The text goes through the implicit String-to-Date conversion, which follows the
                ' current culture's date rules, so the same text can parse differently under
                ' another culture.
                ContactDate = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "DueDate" Then
                DueDate = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "ExternalId" Then
                ExternalId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "GroupId" Then
                GroupId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "GUID" Then
                GUID = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Level" Then
                Level = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "LocationId" Then
                LocationId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "MonitorId" Then
                MonitorId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Priority" Then
                Priority = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "ProjectId" Then
                ProjectId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "RequestorEmail" Then
                RequestorEmail = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "StartedDate" Then
                StartedDate = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Status" Then
                Status = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Subject" Then
                ' Also changes what MspObjectName returns.
                Subject = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "TicketId" Then
                ' Also changes what MspObjectId returns.
                TicketId = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "Time" Then
                Time = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "UpdateDate" Then
                UpdateDate = xmlChildNode.InnerText
            End If
            If xmlChildNode.Name = "UserId" Then
                UserId = xmlChildNode.InnerText
            End If
            xmlChildNode = xmlChildNode.NextSibling
        End While
    End Sub

#End Region


    ''' <summary>
    ''' Plain auto-properties with no validation. Each of the 22 has a matching element name in both
    ''' StoreInXml and RetrieveFromXml, so adding a property means adding it to both lists.
    ''' </summary>
    Public Property Category As Integer Implements IManagedTicket.Category
    Public Property CCEmail As String Implements IManagedTicket.CCEmail
    Public Property ClientId As Integer Implements IManagedTicket.ClientId
    Public Property ComputerId As Integer Implements IManagedTicket.ComputerId
    Public Property ContactDate As Date Implements IManagedTicket.ContactDate
    Public Property DueDate As Date Implements IManagedTicket.DueDate
    Public Property ExternalId As Integer Implements IManagedTicket.ExternalId
    Public Property GroupId As Integer Implements IManagedTicket.GroupId
    Public Property GUID As String Implements IManagedTicket.GUID
    Public Property Level As Integer Implements IManagedTicket.Level
    Public Property LocationId As Integer Implements IManagedTicket.LocationId
    Public Property MonitorId As Integer Implements IManagedTicket.MonitorId
    Public Property Priority As Integer Implements IManagedTicket.Priority
    Public Property ProjectId As Integer Implements IManagedTicket.ProjectId
    Public Property RequestorEmail As String Implements IManagedTicket.RequestorEmail
    Public Property StartedDate As Date Implements IManagedTicket.StartedDate
    Public Property Status As Integer Implements IManagedTicket.Status
    Public Property Subject As String Implements IManagedTicket.Subject
    Public Property TicketId As Integer Implements IManagedTicket.TicketId
    Public Property Time As Integer Implements IManagedTicket.Time
    Public Property UpdateDate As Date Implements IManagedTicket.UpdateDate
    Public Property UserId As Integer Implements IManagedTicket.UserId

#Region "IFieldMappedDataObject"
    ''' <summary>
    ''' Delegates to the base class with the "Ticket" key. context and doComparerOverride are passed
    ''' through unchanged, so their meaning is defined there.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' The list comes from the base class for the "Ticket" key alone; no instance is passed.
    ''' </summary>
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Unlike the other two functions, this one passes Me, giving the base routine this
        ' instance as well as the key.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region

End Class
