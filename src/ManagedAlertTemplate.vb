' Holds an alert template's action id, name and comment. It loads them from the child elements of
' an XML node and writes them back under the same element names, so the two methods round-trip.
' MspObjectId and MspObjectName are aliases of AlertActionID and Name. Field map requests are
' passed to the ManagedObject base helpers with the "AlertTemplate" prefix.
Imports System.Xml

Public Class ManagedAlertTemplate
  Inherits ManagedObject
  Implements IManagedAlertTemplate
#Region "Private Storage"
  Private _AlertActionID As Integer
  Private _Comment As String
  Private _Name As String
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' The prefix passed to every field map helper below.
  ''' </summary>
  Private Const FieldMapBase As String = "AlertTemplate"
  Public Property AlertActionID() As Integer Implements IManagedAlertTemplate.AlertActionID
    Get
      Return _AlertActionID
    End Get
    Set(value As Integer)
      _AlertActionID = value
    End Set
  End Property

  Public Property Comment() As String Implements IManagedAlertTemplate.Comment
    Get
      Return _Comment
    End Get
    Set(value As String)
      _Comment = value
    End Set
  End Property

  Public Property Name() As String Implements IManagedAlertTemplate.Name
    Get
      Return _Name
    End Get
    Set(value As String)
      _Name = value
    End Set
  End Property

  ''' <summary>
  ''' Alias for AlertActionID, so reading or writing either one changes the same field.
  ''' </summary>
  Public Property MspObjectId() As Integer Implements IManagedAlertTemplate.MspObjectId
    Get
      Return AlertActionID
    End Get
    Set(value As Integer)
      AlertActionID = value
    End Set
  End Property

  ''' <summary>
  ''' Alias for Name that returns an empty string when no name is set.
  ''' </summary>
  Public Property MspObjectName() As String Implements IManagedAlertTemplate.MspObjectName
    Get
      If Name IsNot Nothing Then
        Return Name
      End If
      Return ""
    End Get
    Set(value As String)
      Name = value
    End Set
  End Property
#End Region

#Region "Subs and Functions"
  ''' <summary>
  ''' Walks only the direct children of the node. Unknown element names are skipped, and a missing
  ''' element leaves the current value unchanged.
  ''' </summary>
  Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedAlertTemplate.RetrieveFromXml
    Dim XmlNode As XmlNode = argXmlNode.FirstChild
    Do Until XmlNode Is Nothing
      ' Non-numeric text cannot be converted to Integer here, and the implicit conversion throws
      ' InvalidCastException.
      If XmlNode.Name = "AlertActionID" Then AlertActionID = XmlNode.InnerText
      If XmlNode.Name = "Name" Then Name = XmlNode.InnerText
      If XmlNode.Name = "Comment" Then Comment = XmlNode.InnerText
      XmlNode = XmlNode.NextSibling
    Loop
  End Sub

  ''' <summary>
  ''' Uses the same element names that RetrieveFromXml reads.
  ''' </summary>
  Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedAlertTemplate.StoreInXml
    XmlHelper.ConditionalAddNameProperty(argXmlNode, "AlertActionID", AlertActionID)
    XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
    XmlHelper.ConditionalAddNameProperty(argXmlNode, "Comment", Comment)
  End Sub

  Public Function GetValueFromFieldMap(ByVal fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedAlertTemplate.GetValueFromFieldMap
    Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
  End Function
  ''' <summary>
  ''' returns field map elements this object type can handle.
  ''' </summary>

  Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedAlertTemplate.GetStaticFieldMapNames
    Return GetStaticFieldMapNamesForType(FieldMapBase)
  End Function

  Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
    Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
  End Function

#End Region

End Class

''' <summary>
''' Declares no members; its regions are empty.
''' </summary>
Public Class ManagedAvailableProduct

#Region "Properties"


#End Region

#Region "Subs and Functions"

#End Region



End Class
