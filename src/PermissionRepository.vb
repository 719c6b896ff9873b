' Reads and writes user permission data in a SQL database for the IPermissionRepository contract.
' It covers per-computer and per-client permission values, the client, computer and location IDs a
' user can reach, group parent and child strings, 128-bit class permissions and per-plugin
' permission masks. Each database method builds a ParameterizedQuery, asks the factory for a new
' connection from the stored settings, runs the query inside a Using block and turns the scalar or
' the first result table into .NET values. User lookups go through the injected context instead.
' Only the three constructor arguments are kept between calls, so the methods can be called in any
' order.
Option Explicit On
Imports EvvaLin.Interfaces.EvvaLin.Interfaces.Models.User
Imports EvvaLin.Interfaces
Imports System.Text
Imports System.Numerics

Public Class PermissionRepository
    Implements IPermissionRepository
    ''' <summary>
    ''' Used only by the two GetUser overloads; every other method goes through ConnectionFactory
    ''' instead.
    ''' </summary>
    Private Property SQLContext As IContext
    ''' <summary>
    ''' Passed to CreateConnection on each call, so every query gets a fresh connection built from
    ''' the same settings.
    ''' </summary>
    Private Property ConnectionSettings As IEvvaLinConnectionSettings
    ''' <summary>
    ''' Every database method calls CreateConnection on this inside a Using block, so no connection
    ''' is shared between calls.
    ''' </summary>
    Private Property ConnectionFactory As IEvvaLinConnectionFactory

    ''' <summary>
    ''' config and factory are checked at once. ManagedSQLContext is stored unchecked, so a Nothing
    ''' context fails only when a GetUser overload dereferences it.
    ''' </summary>
    Public Sub New(config As IEvvaLinConnectionSettings, factory As IEvvaLinConnectionFactory, ManagedSQLContext As IContext)
        If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
        If factory Is Nothing Then Throw New ArgumentNullException(NameOf(factory))

        ConnectionSettings = config
        ConnectionFactory = factory
        Me.SQLContext = ManagedSQLContext
    End Sub

    ''' <summary>
    ''' Delegates straight to the context's Users collection; no database connection is opened here.
    ''' </summary>
    Public Function GetUser(UserID As Integer) As IManagedUser Implements IPermissionRepository.GetUser
        Return SQLContext.Users.GetUser(UserID)
    End Function

    Public Function GetUser(UserName As String) As IManagedUser Implements IPermissionRepository.GetUser
        Return SQLContext.Users.GetUser(UserName)
    End Function

    Public Function GetUserPermForComputer(UserID As Integer, ComputerID As Integer) As Long Implements IPermissionRepository.GetUserPermForComputer
        Dim SQL As String = "SELECT Permission FROM UserSec WHERE UserID=@userid AND ComputerID=@computerid"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        ' Values are passed as their string form, as in every QueryParameter in this class.
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Params.Add(New QueryParameter("@computerid", ComputerID.ToString))
        Query.Parameters = Params.ToArray

        ' The Using block disposes the connection even though Return leaves from inside it.
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            ' CLng converts the scalar, and under Visual Basic conversion rules a Nothing result
            ' becomes 0.
            Return CLng(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetUserPermForClient(UserID As Integer, ClientID As Integer) As Long Implements IPermissionRepository.GetUserPermForClient
        ' ComputerID=0 picks the client-wide row rather than the per-computer rows, which
        ' GetComputerListForUserSec selects with ComputerID > 0.
        Dim SQL As String = "SELECT Permission FROM UserSec WHERE UserID=@userid AND ClientID=@clientid AND ComputerID=0"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Params.Add(New QueryParameter("@clientid", ClientID.ToString))
        Query.Parameters = Params.ToArray

        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return CLng(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetClientListForAll() As List(Of Integer) Implements IPermissionRepository.GetClientListForAll
        Dim SQL As String = "SELECT clientid FROM clients"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        ' Filled inside the Using blocks and returned after they close, so the list outlives both
        ' the connection and the data set.
        Dim ReturnList As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                ' The list readers below share this guard. A Nothing data set, no tables or no
                ' rows skip the loop, so the caller gets an empty list rather than Nothing.
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        ReturnList.Add(Convert.ToInt32(row.Item("clientid")))
                    Next
                End If
            End Using
        End Using
        Return ReturnList
    End Function

    Public Function GetClientListForUserSec(UserID As Integer) As List(Of Integer) Implements IPermissionRepository.GetClientListForUserSec
        ' There is no DISTINCT and no ComputerID filter, so the same ClientID is returned once for
        ' every matching UserSec row, duplicates included.
        Dim SQL As String = "SELECT ClientID FROM UserSec Where UserID=@userid"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Query.Parameters = Params.ToArray

        Dim Return_List As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        Return_List.Add(Convert.ToInt32(row.Item("ClientID")))
                    Next
                End If
            End Using
        End Using

        Return Return_List
    End Function

    Public Function GetComputerListForAll() As List(Of Integer) Implements IPermissionRepository.GetComputerListForAll
        Dim SQL As String = "SELECT ComputerID FROM Computers"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Dim ReturnList As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        ReturnList.Add(Convert.ToInt32(row.Item("ComputerID")))
                    Next
                End If
            End Using
        End Using
        Return ReturnList
    End Function

    Public Function GetComputerListForUserSec(UserID As Integer) As List(Of Integer) Implements IPermissionRepository.GetComputerListForUserSec
        ' ComputerID > 0 drops the client-wide rows (ComputerID 0) that GetUserPermForClient
        ' reads, leaving only per-computer entries.
        Dim SQL As String = "Select ComputerID From UserSec Where UserID=@userid AND `ComputerID` > 0"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Query.Parameters = Params.ToArray

        Dim Return_List As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        Return_List.Add(Convert.ToInt32(row.Item("ComputerID")))
                    Next
                End If
            End Using
        End Using

        Return Return_List
    End Function

    ''' <summary>
    ''' Same pattern as GetClientListForAll, over the locations table.
    ''' </summary>
    Public Function GetLocationListForAll() As List(Of Integer) Implements IPermissionRepository.GetLocationListForAll
        Dim SQL As String = "SELECT locationid FROM locations"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Dim ReturnList As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        ReturnList.Add(Convert.ToInt32(row.Item("locationid")))
                    Next
                End If
            End Using
        End Using
        Return ReturnList
    End Function

    ''' <summary>
    ''' ClientIDs is ByRef but only read. The ID list is written into the SQL text and matched with
    ''' MySQL FIND_IN_SET, which tests membership in a comma-separated string: if the helper yields
    ''' '3,7', locations whose clientid is 3 or 7 are returned.
    ''' </summary>
    Public Function GetLocationListForClients(ByRef ClientIDs As List(Of Integer)) As List(Of Integer) Implements IPermissionRepository.GetLocationListForClients
        Dim SQL As String = $"SELECT locationid FROM locations WHERE FIND_IN_SET(clientid,'{SqlHelper.IntegerListToCSV(ClientIDs)}')"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Dim ReturnList As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        ReturnList.Add(Convert.ToInt32(row.Item("locationid")))
                    Next
                End If
            End Using
        End Using
        Return ReturnList
    End Function

    Public Function GetLocationListForComputers(ByRef ComputerIDs As List(Of Integer)) As List(Of Integer) Implements IPermissionRepository.GetLocationListForComputers
        ' DISTINCT collapses computers that share a location, so computers 10 and 11 both at
        ' location 2 return 2 only once. FIND_IN_SET matching works as in
        ' GetLocationListForClients.
        Dim SQL As String = $"SELECT Distinct locationid FROM Computers WHERE FIND_IN_SET(ComputerID, '{SqlHelper.IntegerListToCSV(ComputerIDs)}')"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Dim ReturnList As List(Of Integer) = New List(Of Integer)
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                If SQL_Data IsNot Nothing AndAlso SQL_Data.Tables.Count > 0 AndAlso SQL_Data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In SQL_Data.Tables(0).Rows
                        ReturnList.Add(Convert.ToInt32(row.Item("locationid")))
                    Next
                End If
            End Using
        End Using
        Return ReturnList
    End Function

    ''' <summary>
    ''' Count(*) always gives one row, so the scalar is converted straight to Integer.
    ''' </summary>
    Public Function GetMasterGroupCount() As Integer Implements IPermissionRepository.GetMasterGroupCount
        Dim SQL As String = "SELECT Count(*) FROM MasterGroups"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return Convert.ToInt32(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetUserGroupParents(UserID As Integer) As String Implements IPermissionRepository.GetUserGroupParents
        ' The subquery reads the user's Secondary column as a comma-separated set of group IDs.
        ' GROUP_CONCAT with an empty separator then joins the Parents text of every matching group
        ' with nothing in between, so pieces 'x' and 'y' become 'xy'.
        Dim SQL As String = "Select GROUP_CONCAT(Parents separator '') FROM MasterGroups Where FIND_IN_SET(GroupID, (SELECT Secondary From `Users` WHERE UserID = @userid));"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Query.Parameters = Params.ToArray

        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return CStr(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetUserGroupChildren(UserID As Integer) As String Implements IPermissionRepository.GetUserGroupChildren
        ' Same lookup as GetUserGroupParents, but concatenating the Children column.
        Dim SQL As String = "Select GROUP_CONCAT(Children separator '') FROM MasterGroups Where FIND_IN_SET(GroupID, (SELECT Secondary From `Users` WHERE UserID = @userid));"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Query.Parameters = Params.ToArray

        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return CStr(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetUserPermissions(UserClasses As List(Of Integer)) As BigInteger Implements IPermissionRepository.GetUserPermissions
        ' BIT_OR without GROUP BY folds all matched classes into one row and ORs each half
        ' separately. If no class matches, MySQL's BIT_OR yields 0 for both halves.
        Dim SQL As String = $"Select BIT_OR(u.Permissions) as lo, BIT_OR(u.PermissionsHigh) as hi from userclasses u where FIND_IN_SET(u.ClassID, '{SqlHelper.IntegerListToCSV(UserClasses)}')"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using data As DataSet = SQL_Con.ExecuteQuery(Query)
                If data IsNot Nothing AndAlso data.Tables.Count > 0 AndAlso data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In data.Tables(0).Rows
                        'Permissions are stored as a 128bit number. Keep as two separate integers and combine bytes for each for a BigInteger
                        Dim hi As ULong = Convert.ToUInt64(row.Item("hi"))
                        Dim lo As ULong = Convert.ToUInt64(row.Item("lo"))
                        ' BitConverter emits bytes in machine order, and BigInteger reads its
                        ' array as little-endian two's complement. On a little-endian host lo
                        ' fills bytes 0-7 and hi fills bytes 8-15, so lo=1 and hi=1 give 2^64 + 1
                        ' = 18446744073709551617. A hi value with its top bit set makes the result
                        ' negative.
                        Dim bytes As List(Of Byte) = New List(Of Byte)(BitConverter.GetBytes(lo))
                        bytes.AddRange(BitConverter.GetBytes(hi))
                        ' Only the first row is used; the aggregate returns at most one.
                        Return New BigInteger(bytes.ToArray)
                    Next
                End If
            End Using
        End Using
        ' Reached only when no data set, table or row came back.
        Throw New Exception("Error getting user class permissions")
    End Function

    Public Function RunSPUpdateUserSec(UserID As Integer) As List(Of Integer) Implements IPermissionRepository.RunSPUpdateUserSec
        ' SqlHelper.CSVToIntegerList parses the procedure's scalar (first column of the first row)
        ' back into integers.
        Dim SQL As String = "CALL sp_UpdateUserSec(@userid)"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Dim Params As New List(Of QueryParameter)
        Params.Add(New QueryParameter("@userid", UserID.ToString))
        Query.Parameters = Params.ToArray

        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return SqlHelper.CSVToIntegerList(SQL_Con.ExecuteScalarQuery(Query))
        End Using
    End Function

    Public Function GetPluginPermissions(UserClasses As List(Of Integer)) As Dictionary(Of Guid, Long) Implements IPermissionRepository.GetPluginPermissions
        Dim returndata = New Dictionary(Of Guid, Long)
        ' GROUP BY gives one row per plugin, and BIT_OR merges the masks of all listed classes:
        ' masks 5 and 3 for the same plugin give 7.
        Dim SQL As String = $"SELECT ucp.PluginGUID, BIT_OR(ucp.Permissions) as Permissions FROM userclasspluginpermissions ucp WHERE FIND_IN_SET(ucp.ClassID, '{SqlHelper.IntegerListToCSV(UserClasses)}') Group BY ucp.PluginGUID;"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using data As DataSet = SQL_Con.ExecuteQuery(Query)
                If data IsNot Nothing AndAlso data.Tables.Count > 0 AndAlso data.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In data.Tables(0).Rows
                        ' The GUID column is parsed from its text form; text that is not a valid
                        ' GUID makes the Guid constructor throw.
                        returndata.Add(New Guid(row.Item("PluginGUID").ToString), Convert.ToInt64(row.Item("Permissions")))
                    Next
                End If
            End Using
        End Using
        Return returndata
    End Function

    ''' <summary>
    ''' Deletes one plugin/class row on its own connection. It has no Implements clause, and
    ''' SetUserClassPluginPermissions calls it for zero masks.
    ''' </summary>
    Public Sub RemovePluginPermission(PluginGUID As Guid, ClassID As Integer)
        Dim SQL As String = "DELETE FROM userclasspluginpermissions WHERE `PluginGUID`=@pluginguid AND `ClassID`=@classid;"
        Dim Query = New ParameterizedQuery With {.Query = SQL}

        Dim Params As List(Of QueryParameter) = New List(Of QueryParameter)
        Params.Add(New QueryParameter("@pluginguid", PluginGUID.ToString))
        Params.Add(New QueryParameter("@classid", ClassID.ToString))
        Query.Parameters = Params.ToArray()
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            SQL_Con.ExecuteNonQuery(Query)
        End Using
    End Sub

    ''' <summary>
    ''' The DataSet is an in-memory copy, so the returned rows stay readable after the connection is
    ''' disposed. Tables(0) needs the result to hold at least one table, otherwise the indexing
    ''' throws.
    ''' </summary>
    Public Function GetEnabledPlugins() As DataRowCollection Implements IPermissionRepository.GetEnabledPlugins
        Dim SQL As String = "SELECT `GUID`, `Name` FROM `Plugins` WHERE `Enable` = 1 ORDER BY `Name`"

        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Return SQL_Con.ExecuteQuery(Query).Tables(0).Rows
        End Using
    End Function


    ''' <summary>
    ''' A mask of 0 deletes the row instead of storing zero, so zero masks never persist; any other
    ''' mask is upserted.
    ''' </summary>
    Public Sub SetUserClassPluginPermissions(pluginPermissions As Dictionary(Of Guid, Long), ClassID As Integer) Implements IPermissionRepository.SetUserClassPluginPermissions
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            For Each pair As KeyValuePair(Of Guid, Long) In pluginPermissions
                ' The delete runs on a separate connection through RemovePluginPermission while
                ' SQL_Con stays open for the upserts.
                If pair.Value = 0 Then
                    'remove
                    RemovePluginPermission(pair.Key, ClassID)
                Else
                    'insert/update
                    Dim sql As String = "INSERT INTO userclasspluginpermissions (`PluginGUID`, `ClassID`, `Permissions`) VALUES(@pluginguid, @classid, @pluginpermission) ON DUPLICATE KEY UPDATE `Permissions` = VALUES(`Permissions`);"
                    ' When the insert collides with an existing key, ON DUPLICATE KEY UPDATE
                    ' overwrites only Permissions, replacing the old mask rather than OR-ing into
                    ' it.
                    Dim Query = New ParameterizedQuery With {.Query = sql}
                    Dim Params As List(Of QueryParameter) = New List(Of QueryParameter)
                    Params.Add(New QueryParameter("@pluginpermission", pair.Value.ToString))
                    Params.Add(New QueryParameter("@pluginguid", pair.Key.ToString))
                    Params.Add(New QueryParameter("@classid", ClassID.ToString))
                    Query.Parameters = Params.ToArray()
                    SQL_Con.ExecuteNonQuery(Query)
                End If
            Next
        End Using
    End Sub

    Public Sub AssignUserClassPluginPermmission(userClasses As Dictionary(Of Integer, IManagedUserClass)) Implements IPermissionRepository.AssignUserClassPluginPermmission
        ' An empty dictionary returns early, which also keeps the IN list below from being empty.
        If userClasses.Count = 0 Then Exit Sub
        ' Integer keys are joined with commas, so keys 4 and 9 give IN (4,9).
        Dim SQL As String = $"SELECT ClassID, PluginGUID, Permissions FROM userclasspluginpermissions WHERE ClassID IN ({String.Join(",", userClasses.Keys.ToList())})"
        Dim Query = New ParameterizedQuery With {.Query = SQL}
        Using SQL_Con As IEvvaLinConnection = Me.ConnectionFactory.CreateConnection(ConnectionSettings)
            Using SQL_Data As DataSet = SQL_Con.ExecuteQuery(Query)
                ' Without a populated data set no class is touched, and existing plugin
                ' dictionaries stay as they were.
                If Not SqlHelper.IsDataSetPopulated(SQL_Data) Then Exit Sub
                For Each row As DataRow In SQL_Data.Tables(0).Rows
                    ' CInt and CLng throw on DBNull, so ClassID and Permissions must be non-null
                    ' in every returned row.
                    Dim tClassID As Integer = CInt(row.Item("ClassID"))
                    If userClasses.ContainsKey(tClassID) Then
                        Dim tUserClass As IManagedUserClass = userClasses(tClassID)
                        Dim tPluginGUID As Guid = New Guid(row.Item("PluginGUID").ToString)
                        Dim tPluginPermission As Long = CLng(row.Item("Permissions"))
                        ' The per-class dictionary is created on first use only.
                        If tUserClass.UserClassPluginPermission Is Nothing Then tUserClass.UserClassPluginPermission = New Dictionary(Of Guid, Long)
                        If Not tUserClass.UserClassPluginPermission.ContainsKey(tPluginGUID) Then
                            tUserClass.UserClassPluginPermission.Add(tPluginGUID, tPluginPermission)
                        Else
                            ' Bits merge into what is already there instead of replacing it: an
                            ' existing mask of 4 plus a row of 1 leaves 5, so repeated calls can
                            ' only add bits.
                            tUserClass.UserClassPluginPermission(tPluginGUID) = tUserClass.UserClassPluginPermission(tPluginGUID) Or tPluginPermission
                        End If
                    End If
                Next

            End Using
        End Using
    End Sub
End Class
