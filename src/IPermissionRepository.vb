' Declares the data access that permission checks rely on: users by id or name, per-computer and
' per-client permission values, class-wide and plugin permissions, group parents and children, and
' the client, location and computer lists a user may reach.
Imports System.Numerics
Imports EvvaLin.Interfaces.Consumers.Security

Public Interface IPermissionRepository
    Function GetUser(UserID As Integer) As IManagedUser
    Function GetUser(UserName As String) As IManagedUser

    Function GetUserPermForComputer(UserID As Integer, ComputerID As Integer) As Long

    Function GetUserPermForClient(UserID As Integer, ClientID As Integer) As Long

    ''' <summary>
    ''' Returns a BigInteger, so the combined mask for the given user classes can be wider than the
    ''' Long per-computer and per-client values.
    ''' </summary>
    Function GetUserPermissions(UserClasses As List(Of Integer)) As BigInteger


    ''' <summary>
    ''' Keys are plugin Guids, each mapped to a Long permission value for the given user classes.
    ''' </summary>
    Function GetPluginPermissions(UserClasses As List(Of Integer)) As Dictionary(Of Guid, Long)

    ' User Sec Clearing Methods

    Function RunSPUpdateUserSec(UserID As Integer) As List(Of Integer)

    Function GetMasterGroupCount() As Integer

    ' User Sec Parent Children for Group Perm Checking
    Function GetUserGroupParents(UserID As Integer) As String

    Function GetUserGroupChildren(UserID As Integer) As String

    ' User Sec Get client list
    Function GetClientListForUserSec(UserID As Integer) As List(Of Integer)


    Function GetClientListForAll() As List(Of Integer)

    ' User Sec Get location list
    Function GetLocationListForComputers(ByRef ComputerIDs As List(Of Integer)) As List(Of Integer)

    Function GetLocationListForClients(ByRef ClientIDs As List(Of Integer)) As List(Of Integer)

    Function GetLocationListForAll() As List(Of Integer)


    ' User Sec Get computer list
    Function GetComputerListForUserSec(UserID As Integer) As List(Of Integer)

    Function GetComputerListForAll() As List(Of Integer)

    Function GetEnabledPlugins() As DataRowCollection

    ' Plugins
    Sub SetUserClassPluginPermissions(pluginPermissions As Dictionary(Of Guid, Long), ClassID As Integer)

    Sub AssignUserClassPluginPermmission(userClasses As Dictionary(Of Integer, IManagedUserClass))
End Interface
