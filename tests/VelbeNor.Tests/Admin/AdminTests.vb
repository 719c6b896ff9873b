Imports System.Numerics
Imports VelbeNor.Configuration.Models
Imports VelbeNor.Configuration.Repositories
Imports VelbeNor.Hosts
Imports VelbeNor.Tests.Data
Imports VelbeNor.Utilities

Namespace Admin

    <Collection("Database")>
    Public Class AdminTests
        Private Shared ReadOnly Sql As IManagedSqlRepository = TestDatabase.Sql

        Private Shared Function NewRepository() As PermissionRepository
            Return New PermissionRepository(TestDatabase.Settings, TestDatabase.Factory, TestDatabase.NewContext())
        End Function

        ''' <summary>A user in one new class (low and high permission words) with the given groups and flags.</summary>
        Private Shared Function NewUser(low As ULong, high As ULong, groups As String, flags As Integer, ByRef classId As Integer) As Integer
            ' NewUser creates a fresh user class and one user in it. The user's ClientID column
            ' holds the class id followed by a comma, so class 17 is stored as '17,'. Secondary
            ' holds the group list exactly as given. The name is 'u' plus 32 hex digits from the
            ' "N" GUID format, so each call gives a unique name. The class id comes back through
            ' ByRef so a test can set that class's plugin rights later.
            classId = Sql.ExecuteInsertGetIdentifier($"INSERT INTO userclasses (Name, Permissions, PermissionsHigh) VALUES ('c', {low}, {high})")
            Return Sql.ExecuteInsertGetIdentifier($"INSERT INTO users (Name, ClientID, Secondary, Flags) VALUES ('u{Guid.NewGuid():N}', '{classId},', '{groups}', {flags})")
        End Function

        ''' <summary>
        ''' Raises 2 to the power through BigInteger and narrows with CULng, so Bit(3) is 8 and
        ''' Bit(63) is 9223372036854775808. A position of 64 or more gives a value CULng cannot hold
        ''' and throws OverflowException. A ULong shift would wrap the count instead.
        ''' </summary>
        Private Shared Function Bit(position As Integer) As ULong
            Return CULng(BigInteger.Pow(2, position))
        End Function

        <Fact>
        Public Sub PermissionsManager_ReadsClassClientComputerGroupsAndFlags()
            ' Each group's Parents and Children lists end in a comma, so joining them in group
            ' order gives "p1,p2," and "c1,c2,", as asserted below.
            Dim g1 = Sql.ExecuteInsertGetIdentifier("INSERT INTO mastergroups (Name, Parents, Children) VALUES ('g1', 'p1,', 'c1,')")
            Dim g2 = Sql.ExecuteInsertGetIdentifier("INSERT INTO mastergroups (Name, Parents, Children) VALUES ('g2', 'p2,', 'c2,')")
            Dim classId As Integer
            ' The low permission word carries only the SystemConfig bit. The group list keeps its
            ' trailing comma. The flags set WebAccess and AllowSaveNavLayout, which the asserts
            ' below map to WebAccess and AllowSaveNav. AllowSaveStatus and TicketBasedSecurity
            ' stay false.
            Dim userId = NewUser(Bit(PermissionsManager.UserPermissions.SystemConfig), 0UL, $"{g1},{g2},", UserFlag.WebAccess Or UserFlag.AllowSaveNavLayout, classId)
            ' Two usersec rows for client 5: a client-wide row with ComputerID 0 and mask 8, and a
            ' row for computer 77 with mask 2. The test expects mask 8 to grant AllowVNC but not
            ' EditConfig, and mask 2 to grant EditInfo on 77. Computer 78 has no row and is
            ' denied. Each row adds its ClientID, so ClientIDList is {5, 5} with the duplicate
            ' kept. Only the nonzero ComputerID appears in ComputerIDList.
            Sql.ExecuteStatement($"INSERT INTO usersec (UserID, ClientID, ComputerID, Permission) VALUES ({userId}, 5, 0, 8), ({userId}, 5, 77, 2)")

            Dim pm As New PermissionsManager(userId, NewRepository())
            ' With bit 0 of the low word clear, SuperAdmin stays false. The next test sets that
            ' bit and gets every kind of access.
            Assert.False(pm.SuperAdmin)
            Assert.True(pm.SystemAccess(PermissionsManager.UserPermissions.SystemConfig))
            Assert.False(pm.SystemAccess(PermissionsManager.UserPermissions.ClassConfig))
            Assert.True(pm.ClientAccess(PermissionsManager.ClientPermissions.AllowVNC, 5))
            Assert.False(pm.ClientAccess(PermissionsManager.ClientPermissions.EditConfig, 5))
            Assert.True(pm.ComputerAccess(PermissionsManager.ComputerPermissions.EditInfo, 77))
            Assert.False(pm.ComputerAccess(PermissionsManager.ComputerPermissions.EditInfo, 78))
            Assert.True(pm.WebAccess)
            Assert.True(pm.AllowSaveNav)
            Assert.False(pm.AllowSaveStatus)
            Assert.False(pm.TicketBasedSecurity)
            Assert.Equal({g1, g2}, pm.AccessGroupIDList)
            ' Both groups of the comma list count, not only the first.
            Assert.Equal("p1,p2,", pm.Parents)
            Assert.Equal("c1,c2,", pm.Children)
            Assert.Equal({5, 5}, pm.ClientIDList)
            Assert.Equal({77}, pm.ComputerIDList)

            ' The host fills the group masks; an unfilled group is denied.
            pm.GroupPerm(g1) = 2L
            Assert.True(pm.GroupAccess(PermissionsManager.ComputerPermissions.EditInfo, g1))
            Assert.False(pm.GroupAccess(PermissionsManager.ComputerPermissions.EditInfo, g2))

            ' The by-name constructor is expected to reach the same row. The GUID-based name from
            ' NewUser keeps that lookup from matching another user.
            Dim byName As New PermissionsManager(pm.User.Name, NewRepository())
            Assert.Equal(userId, byName.User.UserID)
        End Sub

        <Fact>
        Public Sub PermissionsManager_SuperAdminHighWordAndTicketUsers()
            Dim classId As Integer
            ' A class whose low word is 1, bit 0 only, is expected to pass every check. That
            ' includes client and group 12345 and a random plugin GUID, none of which has any
            ' rows.
            Dim admin As New PermissionsManager(NewUser(1UL, 0UL, "", 0, classId), NewRepository())
            Assert.True(admin.SystemAccess(PermissionsManager.UserPermissions.ClassConfig))
            Assert.True(admin.ClientAccess(PermissionsManager.ClientPermissions.EditConfig, 12345))
            Assert.True(admin.GroupAccess(PermissionsManager.ComputerPermissions.EditConfig, 12345))
            Assert.True(admin.PluginAccess(Guid.NewGuid()))

            ' Bits 64-127 come from PermissionsHigh.
            Dim pluginManager As New PermissionsManager(NewUser(0UL, Bit(PermissionsManager.UserPermissions.PluginManager - 64), "", 0, classId), NewRepository())
            ' PluginManager is an index of 64 or more, so subtracting 64 gives its position inside
            ' PermissionsHigh; Bit would overflow on the unreduced index. Holding only that high
            ' bit is expected to allow Plugin on a plugin GUID that has no rows.
            Assert.False(pluginManager.SuperAdmin)
            Assert.True(pluginManager.SystemAccess(PermissionsManager.UserPermissions.PluginManager))
            Assert.True(pluginManager.Plugin(Guid.NewGuid(), 5))

            ' A ticket-based user sees the computers of its UserSec rows and their locations.
            Dim computerId = Sql.ExecuteInsertGetIdentifier("INSERT INTO computers (ClientID, LocationID, Name) VALUES (1, 4242, 'pc')")
            Dim ticketUserId = NewUser(0UL, 0UL, "", UserFlag.TicketBasedSecurity, classId)
            Sql.ExecuteStatement($"INSERT INTO usersec (UserID, ClientID, ComputerID, Permission) VALUES ({ticketUserId}, 1, {computerId}, 0)")
            Dim ticketUser As New PermissionsManager(ticketUserId, NewRepository())
            Assert.True(ticketUser.TicketBasedSecurity)
            Assert.Equal({computerId}, ticketUser.ComputerIDList)
            Assert.Equal({4242}, ticketUser.LocationIDList)
        End Sub

        <Fact>
        Public Sub PluginPermissions_SetAssignAndCheck()
            Dim repository = NewRepository()
            Dim enabled = Guid.NewGuid()
            Dim other = Guid.NewGuid()
            ' One plugin row is enabled and one disabled. GetEnabledPlugins must list only the
            ' first, compared by its GUID text.
            Sql.ExecuteStatement($"INSERT INTO plugins (GUID, Name, Enable) VALUES ('{enabled}', 'on', 1), ('{other}', 'off', 0)")
            Dim names = repository.GetEnabledPlugins().Cast(Of DataRow).Select(Function(r) r("GUID").ToString()).ToList()
            Assert.Contains(enabled.ToString(), names)
            Assert.DoesNotContain(other.ToString(), names)

            Dim classId As Integer
            Dim userId = NewUser(0UL, 0UL, "", 0, classId)
            ' The second call must replace the first. Afterwards "enabled" holds 5, not 1 and not
            ' 1 combined with 5. The 0 mask for "other" is expected to leave no entry at all
            ' rather than a stored zero.
            repository.SetUserClassPluginPermissions(New Dictionary(Of Guid, Long) From {{enabled, 1L}, {other, 4L}}, classId)
            repository.SetUserClassPluginPermissions(New Dictionary(Of Guid, Long) From {{enabled, 5L}, {other, 0L}}, classId)
            ' The class is read through a new context. AssignUserClassPluginPermmission then fills
            ' its UserClassPluginPermission dictionary, matching classes by the dictionary key,
            ' which is the class id.
            Dim userClass = TestDatabase.NewContext().UserClasses().GetAll().First(Function(c) c.UserClassID = classId)
            repository.AssignUserClassPluginPermmission(New Dictionary(Of Integer, IManagedUserClass) From {{classId, userClass}})
            Assert.Equal(5L, userClass.UserClassPluginPermission(enabled))
            Assert.False(userClass.UserClassPluginPermission.ContainsKey(other))
            ' Record.Exception returns Nothing when the call does not throw, so an empty class
            ' dictionary must be accepted quietly.
            Assert.Null(Record.Exception(Sub() repository.AssignUserClassPluginPermmission(New Dictionary(Of Integer, IManagedUserClass))))

            Dim pm As New PermissionsManager(userId, repository)
            ' Mask 5 is binary 101. The test expects Plugin(enabled, 2) to be true and
            ' Plugin(enabled, 1) to be false, which fits the second argument being a bit position:
            ' bits 0 and 2 are set, bit 1 is not. "other" lost its entry above and is denied.
            Assert.True(pm.PluginAccess(enabled))
            Assert.True(pm.Plugin(enabled, 2))
            Assert.False(pm.Plugin(enabled, 1))
            Assert.False(pm.PluginAccess(other))
        End Sub

        <Fact>
        Public Sub AdvancedConfig_SavesAndReads()
            Dim repository As New AdvancedConfigRepository(TestDatabase.Settings, TestDatabase.Factory)
            ' ForceFasTalk is left unset and must read back as false. That shows unset members are
            ' saved as their defaults.
            repository.Set(New AdvancedConfig With {
                .Heartbeat = New HeartbeatSettings With {.DatabaseUpdateIntervalSeconds = 12, .ForceScriptKeepAlive = True},
                .Replication = New ReplicationSettings With {.SlaveServerAddress = "db2", .SlaveServerPort = 3307},
                .VisioneersUserExpereienceEnabled = True})
            Dim saved = repository.Get()
            Assert.Equal(12, saved.Heartbeat.DatabaseUpdateIntervalSeconds)
            Assert.False(saved.Heartbeat.ForceFasTalk)
            Assert.True(saved.Heartbeat.ForceScriptKeepAlive)
            Assert.Equal("db2", saved.Replication.SlaveServerAddress)
            Assert.Equal(3307, saved.Replication.SlaveServerPort)
            Assert.True(saved.VisioneersUserExpereienceEnabled)

            ' A config without replication, then one without heartbeat, save the defaults.
            repository.Set(New AdvancedConfig With {.Heartbeat = New HeartbeatSettings})
            Assert.Equal("", repository.Get().Replication.SlaveServerAddress)
            repository.Set(New AdvancedConfig With {.Replication = New ReplicationSettings})
            saved = repository.Get()
            Assert.Equal(HeartbeatSettings.HeartbeatIntervalDefaultSeconds, saved.Heartbeat.DatabaseUpdateIntervalSeconds)
            Assert.False(saved.VisioneersUserExpereienceEnabled)
        End Sub

        <Fact>
        Public Sub WebServerConfiguration_SetGetUpdate()
            ' Random.Next(99999) returns 0 to 99998, so ids fall in 900000 to 999998. The tests
            ' leave their rows behind, and a random id keeps repeated runs from reading one
            ' another's rows.
            Dim serverId = 900000 + New Random().Next(99999)
            Using connection = TestDatabase.Factory.CreateConnection(TestDatabase.Settings)
                Dim repository As New WebServerConfigurationRepository(connection)
                repository.Set(New WebServerConfiguration(0) With {.ServerId = serverId, .LogAllSQL = True, .MaxLogSize = 64, .MACSignUpBlackList = "aa"})
                ' A second Set for the same ServerId is expected to replace the first row's values
                ' (128, "bb"). Get for an id with no row returns Nothing.
                repository.Set(New WebServerConfiguration(0) With {.ServerId = serverId, .LogAllSQL = True, .MaxLogSize = 128, .MACSignUpBlackList = "bb"})
                Dim saved = repository.Get(serverId)
                Assert.True(saved.LogAllSQL)
                Assert.False(saved.EnableASPDebug)
                Assert.Equal(128, saved.MaxLogSize)
                Assert.Equal("bb", saved.MACSignUpBlackList)
                Assert.Null(repository.Get(serverId + 1))
                Assert.Contains(repository.GetAll(), Function(c) c.ServerId = serverId)

                ' The lt_servers row gives the server its FriendlyName. Update is expected to
                ' write both EnableASPDebug and the new name "web1" over "old".
                Sql.ExecuteStatement($"INSERT INTO lt_servers (ServerID, FriendlyName) VALUES ({serverId}, 'old')")
                saved.EnableASPDebug = True
                saved.FriendlyName = "web1"
                repository.Update(saved)
                Dim updated = repository.Get(serverId)
                Assert.True(updated.EnableASPDebug)
                Assert.Equal("web1", updated.FriendlyName)
                ' A server with no name is written with an empty one.
                updated.FriendlyName = Nothing
                repository.Update(updated)
                Assert.Equal("", repository.Get(serverId).FriendlyName)
                ' A copy updates the row it was copied from.
                Dim copy As New WebServerConfiguration(repository.Get(serverId)) With {.LogAllSQL = False, .FriendlyName = "copy"}
                repository.Update(copy)
                Assert.False(repository.Get(serverId).LogAllSQL)
                Assert.Equal("copy", repository.Get(serverId).FriendlyName)
            End Using
        End Sub

        <Fact>
        Public Sub WebServerConfiguration_GlobalMergedIntoAServersOwn()
            Dim serverId = 900000 + New Random().Next(99999)
            Using connection = TestDatabase.Factory.CreateConnection(TestDatabase.Settings)
                Dim repository As New WebServerConfigurationRepository(connection)
                ' ServerId 0 holds the global settings. Its black list ",aa," has a leading and a
                ' trailing comma, to show how the merge treats them.
                repository.Set(New WebServerConfiguration(0) With {.ServerId = 0, .LogAllSQL = True, .MaxLogSize = 10, .MACSignUpTimeLimit = 30, .MACSignUpBlackList = ",aa,"})
                repository.Set(New WebServerConfiguration(0) With {.ServerId = serverId, .EnableASPDebug = True, .MaxLogSize = 20, .MACSignUpTimeLimit = 10, .MACSignUpBlackList = "bb"})
                Dim globalConfig = repository.GetGlobalConfig()
                ' Both values are compared in one string array. The global config is expected to
                ' carry the name "Global" and its own MaxLogSize of 10.
                Assert.Equal({"Global", "10"}, {globalConfig.FriendlyName, CStr(globalConfig.MaxLogSize)})

                ' Worked merge. The server keeps its own id. Flags combine, so LogAllSQL comes
                ' from the global config and EnableASPDebug from the server's own, while
                ' LogLoginErrors is false in both and stays false. For numbers the server's own
                ' value wins: MaxLogSize is 20 over 10, and MACSignUpTimeLimit is 10 over 30. The
                ' black lists join as the server's "bb" followed by the global ",aa," with the
                ' stray commas dropped, giving "bb,aa".
                Dim merged = WebServerConfiguration.MergeConfiguration(repository.Get(serverId), globalConfig)
                Assert.Equal(serverId, merged.ServerId)
                Assert.True(merged.LogAllSQL AndAlso merged.EnableASPDebug)
                Assert.False(merged.LogLoginErrors)
                Assert.Equal({20, 10}, {merged.MaxLogSize, merged.MACSignUpTimeLimit})
                Assert.Equal("bb,aa", merged.MACSignUpBlackList)
                ' Equal settings are left as they are, so a list is not doubled.
                Assert.Equal(",aa,", WebServerConfiguration.MergeConfiguration(globalConfig, New WebServerConfiguration(globalConfig)).MACSignUpBlackList)
            End Using
        End Sub

        <Fact>
        Public Sub ReplicationTest_AnsweredByTheAutomationServer()
            Dim tests As New AutomationServerTestFunctions(TestDatabase.Settings, TestDatabase.Factory)
            Dim server As New AutomationServerStandIn(TestDatabase.Settings, TestDatabase.Factory)
            ' ProcessPending returns how many queued requests it handled. Draining here first
            ' means the later check for exactly 1 counts only the request that Run itself queued.
            server.ProcessPending()
            Dim Run = Function(settings As ReplicationSettings) As ReplicationTestResult
                          Dim command As New AutomationServerTestReplicationCommand With {.Parameters = settings}
                          tests.StartReplicationConnectionTestAsync(command).Wait()
                          Assert.Equal(ReplicationTestResult.Statuses.NotStarted, tests.GetReplicationConnectionTestResult(command).Status)
                          Assert.Equal(1, server.ProcessPending())
                          Return tests.GetReplicationConnectionTestResult(command)
                      End Function

            ' Pointing at the test database's own server, port and user is expected to connect.
            ' The result echoes the settings, including the port.
            Dim connected = Run(New ReplicationSettings With {.SlaveServerAddress = TestDatabase.Settings.ServerName, .SlaveServerPort = TestDatabase.Settings.Port, .ReplicationUser = TestDatabase.Settings.Username})
            Assert.Equal(ReplicationTestResult.Statuses.Connected, connected.Status)
            Assert.Equal(TestDatabase.Settings.Port, connected.Config.SlaveServerPort)
            ' The same server with an unknown user is expected to fail authentication. An empty
            ' address is expected to fail before any connection as InvalidAddress.
            Assert.Equal(ReplicationTestResult.Statuses.AuthenticationFailed, Run(New ReplicationSettings With {.SlaveServerAddress = TestDatabase.Settings.ServerName, .SlaveServerPort = TestDatabase.Settings.Port, .ReplicationUser = "no_such_user"}).Status)
            Assert.Equal(ReplicationTestResult.Statuses.InvalidAddress, Run(New ReplicationSettings With {.SlaveServerAddress = ""}).Status)
            ' A name that does not resolve; its 64-character label is longer than DNS allows, so the
            ' resolver fails it without sending a query.
            Assert.Equal(ReplicationTestResult.Statuses.InvalidAddress, Run(New ReplicationSettings With {.SlaveServerAddress = "replica." & New String("x"c, 64) & ".invalid"}).Status)
        End Sub

        <Fact>
        Public Sub AlertTemplates_FromTheRepositoryAndSeverities()
            ' Written as System.Guid because the local named guid would otherwise clash with the
            ' type name Guid, since VB names are not case-sensitive.
            Dim guid = System.Guid.NewGuid()
            Dim id = Sql.ExecuteInsertGetIdentifier($"INSERT INTO alerttemplate (Name, Comment, Guid) VALUES ('Disk', 'low space', '{guid}')")
            Dim factory As New AlertTemplateFactory(TestDatabase.Factory, TestDatabase.Settings, New ListLogger)
            ' Passing True asks for a refresh before the lookup. An id with no template, such as
            ' -1, gives Nothing.
            Dim template = factory.GetAlertTemplateByID(id, True)
            Assert.Equal("Disk", template.Name)
            Assert.Equal("low space", template.Comment)
            Assert.Equal(guid, template.Guid)
            Assert.Null(factory.GetAlertTemplateByID(-1))
            ' A refresh that fails keeps the templates read before.
            Dim refused As New EvvaLinConnectionSettings With {.ServerName = TestDatabase.Settings.ServerName, .Port = TestDatabase.Settings.Port,
                .Database = TestDatabase.Settings.Database, .Username = "no_such_user", .Password = "wrong"}
            ' A new factory whose login is refused still returns "Disk". The test thereby expects
            ' templates read earlier to outlast a single factory instance and to survive a refresh
            ' that fails.
            Assert.Equal("Disk", New AlertTemplateFactory(TestDatabase.Factory, refused, New ListLogger).GetAlertTemplateByID(id, True).Name)
            Assert.Equal("Disk", factory.GetAlertTemplateByID(id).Name)

            ' The mapping does not round-trip for every value. Error goes to proper Error and back
            ' to Error2, while Critical comes back as Critical. A proper severity of 9 must throw,
            ' and Assert.Throws(Of Exception) accepts only exactly System.Exception, not a
            ' subclass.
            Assert.Equal(ManagedEnums.AlertSeverityProper.Error, GetAlertSeverityProper(ManagedEnums.AlertSeverity.Error))
            Assert.Equal(ManagedEnums.AlertSeverity.Error2, GetAlertSeverity(GetAlertSeverityProper(ManagedEnums.AlertSeverity.Error)))
            Assert.Equal(ManagedEnums.AlertSeverity.Critical, GetAlertSeverity(GetAlertSeverityProper(ManagedEnums.AlertSeverity.Critical)))
            Assert.Throws(Of Exception)(Function() GetAlertSeverity(CType(9, ManagedEnums.AlertSeverityProper)))
        End Sub

        ''' <summary>
        ''' ListLogger keeps only the message text of each Error or Debug call and drops the format
        ''' arguments.
        ''' </summary>
        Private Class ListLogger
            Implements EvvaLin.Interfaces.ILogger
            Public ReadOnly Lines As New List(Of String)
            Public Sub [Error](message As String, ParamArray args() As Object) Implements EvvaLin.Interfaces.ILogger.Error
                Lines.Add(message)
            End Sub
            Public Sub Debug(message As String, ParamArray args() As Object) Implements EvvaLin.Interfaces.ILogger.Debug
                Lines.Add(message)
            End Sub
        End Class
    End Class

End Namespace
