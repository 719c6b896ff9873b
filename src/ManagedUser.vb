Option Strict On

Imports EvvaLinComparer.Comparers

''' <summary>
''' Plain user data. Groups, PreferredClients and UserClasses start as Nothing, not as empty lists,
''' so callers must check before enumerating.
''' </summary>
Public Class ManagedUser
 Inherits ManagedObject
 Implements IManagedUser

#Region "Properties"

 Public Property AuditLevel As Integer Implements IManagedUser.AuditLevel
 Public Property CommandLevel As Integer Implements IManagedUser.CommandLevel
 Public Property Email As String Implements IManagedUser.Email
 Public Property Flags As Integer Implements IManagedUser.Flags
 Public Property Groups As List(Of Integer) Implements IManagedUser.Groups
 Public Property GroupSecurity As Integer Implements IManagedUser.GroupSecurity
 Public Property LastDate As Date Implements IManagedUser.LastDate
 Public Property LastUser As String Implements IManagedUser.LastUser
 Public Property LimitAddress As String Implements IManagedUser.LimitAddress
 Public Property LoginReport As Boolean Implements IManagedUser.LoginReport
 Public Property LogoutReport As Boolean Implements IManagedUser.LogoutReport
 Public Property Manager As Boolean Implements IManagedUser.Manager
 Public Property MapiProfile As String Implements IManagedUser.MapiProfile
 Public Property Name As String Implements IManagedUser.Name
 Public Property NewTickets As Integer Implements IManagedUser.NewTickets
 Public Property OpenTickets As Integer Implements IManagedUser.OpenTickets
 Public Property PreferredClients As List(Of Integer) Implements IManagedUser.PreferredClients
 Public Property RegionID As Integer Implements IManagedUser.RegionID
 Public Property TicketLevel As Integer Implements IManagedUser.TicketLevel
 Public Property TicketRouter As Boolean Implements IManagedUser.TicketRouter
 Public Property UserClasses As List(Of Integer) Implements IManagedUser.UserClasses
 Public Property UserID As Integer Implements IManagedUser.UserID

 ''' <summary>
 ''' Alias of UserID, so setting either one changes both.
 ''' </summary>
 Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
  Get
   Return UserID
  End Get
  Set(value As Integer)
   UserID = value
  End Set
 End Property

 ''' <summary>
 ''' Alias of Name, so setting either one changes both.
 ''' </summary>
 Public Property MspObjectName As String Implements IManagedObject.MspObjectName
  Get
   Return Name
  End Get
  Set(value As String)
   Name = value
  End Set
 End Property

#End Region

#Region "Methods"
 ''' <summary>
 ''' Selects this type's field-map set in the base-class lookups.
 ''' </summary>
 Private Const FieldMapBase As String = "User"

 ''' <summary>
 ''' Loading from XML does nothing, so every property keeps the value it held before the call.
 ''' </summary>
 Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml

 End Sub

 ''' <summary>
 ''' Nothing is written, so XML holds no user data to reload.
 ''' </summary>
 Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml

 End Sub

 ''' <summary>
 ''' Used for retrieving values specific to a field map specific to the data utilizing the manager.
 ''' </summary>
 ''' <param name="fieldMap"></param>
 ''' <param name="context"></param>
 ''' <returns></returns>
 Public Function GetValueFromFieldMap(fieldMap As String, Optional ByVal context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
  Return MyBase.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
 End Function

 Public Shadows Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
  Return MyBase.GetStaticFieldMapNamesForType(FieldMapBase)
 End Function

 Public Shadows Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
  Return MyBase.GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
 End Function

#End Region

End Class
