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

 ''' <summary>
 ''' Properties not set by a caller or by RetrieveFromXml keep their type defaults: 0 for the
 ''' integers, False for the booleans, Nothing for the strings, and Date.MinValue (midnight on 1
 ''' January of year 1) for LastDate.
 ''' </summary>
 Public Property AuditLevel As Integer Implements IManagedUser.AuditLevel
 Public Property CommandLevel As Integer Implements IManagedUser.CommandLevel
 Public Property Email As String Implements IManagedUser.Email
 Public Property Flags As Integer Implements IManagedUser.Flags
 ''' <summary>
 ''' Both RetrieveFromXml and StoreInXml carry this list as comma-separated text under an element of
 ''' the same name.
 ''' </summary>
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
 ''' Reads the direct children by name; a missing element leaves its property unchanged. The id
 ''' lists are read from their comma-separated text.
 ''' </summary>
 Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
  ' Only the immediate children of argXmlNode are visited, so values nested deeper are never read.
  ' Passing Nothing throws a NullReferenceException here.
  Dim XmlNode As System.Xml.XmlNode = argXmlNode.FirstChild
  ' The loop ends when NextSibling returns Nothing after the last child. A node with no children
  ' changes nothing.
  Do Until XmlNode Is Nothing
   ' The tests are separate Ifs rather than ElseIf, so each child is checked against every name.
   ' An unmatched name is silently skipped. If a name repeats, the later element's value wins.
   ' CInt rejects empty or non-numeric text with an InvalidCastException. Properties assigned from
   ' earlier children are not rolled back when that happens, so a failed read can leave the object
   ' partly updated.
   If XmlNode.Name = "UserID" Then UserID = CInt(XmlNode.InnerText)
   If XmlNode.Name = "Name" Then Name = XmlNode.InnerText
   If XmlNode.Name = "Email" Then Email = XmlNode.InnerText
   If XmlNode.Name = "Flags" Then Flags = CInt(XmlNode.InnerText)
   ' CInt rounds fractional text half to even, so "2.5" becomes 2 and "3.5" becomes 4.
   If XmlNode.Name = "AuditLevel" Then AuditLevel = CInt(XmlNode.InnerText)
   If XmlNode.Name = "CommandLevel" Then CommandLevel = CInt(XmlNode.InnerText)
   If XmlNode.Name = "GroupSecurity" Then GroupSecurity = CInt(XmlNode.InnerText)
   If XmlNode.Name = "TicketLevel" Then TicketLevel = CInt(XmlNode.InnerText)
   If XmlNode.Name = "OpenTickets" Then OpenTickets = CInt(XmlNode.InnerText)
   If XmlNode.Name = "NewTickets" Then NewTickets = CInt(XmlNode.InnerText)
   If XmlNode.Name = "RegionID" Then RegionID = CInt(XmlNode.InnerText)
   ' CBool accepts "True" or "False" in any letter case, and numeric text such as "0" (False) or
   ' "1" (True). Any other text throws.
   If XmlNode.Name = "Manager" Then Manager = CBool(XmlNode.InnerText)
   If XmlNode.Name = "LoginReport" Then LoginReport = CBool(XmlNode.InnerText)
   If XmlNode.Name = "LogoutReport" Then LogoutReport = CBool(XmlNode.InnerText)
   If XmlNode.Name = "TicketRouter" Then TicketRouter = CBool(XmlNode.InnerText)
   If XmlNode.Name = "MapiProfile" Then MapiProfile = XmlNode.InnerText
   If XmlNode.Name = "LimitAddress" Then LimitAddress = XmlNode.InnerText
   ' CDate parses with the current culture's date settings, so the text must be in a form that
   ' culture accepts.
   If XmlNode.Name = "LastDate" Then LastDate = CDate(XmlNode.InnerText)
   If XmlNode.Name = "LastUser" Then LastUser = XmlNode.InnerText
   ' The result replaces the whole list rather than merging into an existing one.
   If XmlNode.Name = "Groups" Then Groups = SqlHelper.CSVToIntegerList(XmlNode.InnerText)
   If XmlNode.Name = "PreferredClients" Then PreferredClients = SqlHelper.CSVToIntegerList(XmlNode.InnerText)
   If XmlNode.Name = "UserClasses" Then UserClasses = SqlHelper.CSVToIntegerList(XmlNode.InnerText)
   ' The advance must stay after all the tests. Moving it earlier would test the next sibling in
   ' place of this one.
   XmlNode = XmlNode.NextSibling
  Loop
 End Sub

 ''' <summary>
 ''' One element per property; the id lists are written as comma-separated text.
 ''' </summary>
 Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
  ' The write order matches the read order, but RetrieveFromXml matches elements by name, so
  ' reordering these lines does not change what is read back.
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserID", UserID)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "Email", Email)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "Flags", Flags)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "AuditLevel", AuditLevel)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "CommandLevel", CommandLevel)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "GroupSecurity", GroupSecurity)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketLevel", TicketLevel)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "OpenTickets", OpenTickets)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "NewTickets", NewTickets)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "RegionID", RegionID)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "Manager", Manager)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "LoginReport", LoginReport)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "LogoutReport", LogoutReport)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "TicketRouter", TicketRouter)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "MapiProfile", MapiProfile)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "LimitAddress", LimitAddress)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastDate", LastDate)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "LastUser", LastUser)
  ' Groups, PreferredClients and UserClasses may still be Nothing here, because nothing in this
  ' class initialises them.
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "Groups", SqlHelper.IntegerListToCSV(Groups))
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "PreferredClients", SqlHelper.IntegerListToCSV(PreferredClients))
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserClasses", SqlHelper.IntegerListToCSV(UserClasses))
 End Sub

 ''' <summary>
 ''' Used for retrieving values specific to a field map specific to the data utilizing the manager.
 ''' </summary>
 ''' <param name="fieldMap"></param>
 ''' <param name="context"></param>
 ''' <returns></returns>
 Public Function GetValueFromFieldMap(fieldMap As String, Optional ByVal context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
  ' FieldMapBase selects the "User" map set, and context and doComparerOverride are passed to the
  ' base lookup unchanged.
  Return MyBase.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
 End Function

 ''' <summary>
 ''' Because this is Shadows, a call through a variable typed as ManagedObject reaches the base
 ''' member. A call through IManagedObject or ManagedUser reaches this one.
 ''' </summary>
 Public Shadows Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
  Return MyBase.GetStaticFieldMapNamesForType(FieldMapBase)
 End Function

 ''' <summary>
 ''' The same Shadows rule applies here as in GetStaticFieldMapNames.
 ''' </summary>
 Public Shadows Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
  ' The base lookup receives this instance as well as the "User" type key.
  Return MyBase.GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
 End Function

#End Region

End Class
