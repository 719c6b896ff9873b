Imports System.Math
Imports System.Numerics
Imports EvvaLin.Framework.BusinessObjects.Common

''' <summary>
''' Works out what one user may do from a permission repository. Every check except GroupAccess
''' grants everything when the user has the SuperAdmin bit, before any table or repository
''' lookup.
''' </summary>
Public Class PermissionsManager
    Private _User As IManagedUser

    ''' <summary>
    ''' Each value is a bit position, not a mask: SystemAccess tests 2 ^ value against
    ''' UserPermission. Positions above 63 do not fit a Long, which is why UserPermission is a
    ''' BigInteger. Missing numbers are positions with no member. Renumbering a member makes it
    ''' read a different stored bit.
    ''' </summary>
    Public Enum UserPermissions
        SuperAdmin = 0 '0
        SystemConfig = 1        '2
        ClassConfig = 2         '4
        CreateTickets = 3       '8
        Sharedlinks = 5
        templateread = 6        '64 - View Scripts
        templateedit = 7        '128- Edit Scripts
        templatedel = 8         '256- Delete Scripts
        clientread = 9          '512- View Clients
        clientedit = 10         '1024-Edit Clients
        clientdel = 11          '2048-Delete Clients
        reportread = 12         '4096-View Reports
        reportedit = 13         '8192-Edit Reports
        reportdel = 14          '16384-Delete Reports
        contactread = 15        '32768-View Contacts
        contactedit = 16        '65536-Edit Contacts
        contactdel = 17         '131072-Delete Contacts
        userread = 18           '262144-View Users
        useredit = 19           '524288-Edit Users
        userdel = 20            '1048576-Delete Users
        toolread = 21           '2097152-View Reminders
        tooledit = 22           '4194304-Edit Reminders
        tooldel = 23            '8388608-Delete Reminders
        scriptread = 24         '16777216-View Saved Searches
        scriptedit = 25         '33554432-Edit Saved Searches
        scriptdel = 26          '67108864-Delete Saved Searches
        managegroups = 27       '134217728-Manage Computer Groups
        ''Added in 6.8
        dashticketing = 28      '268435456-Dashboard Panel Ticketing Stats
        dashtime = 29           '536870912-Dashboard Panel Time Sheets
        dashmanage = 30         '1073741824-Dashboard Panel Computer Management
        dashtrending = 31       '2147483648-Dashboard Panel Computer Trends
        dashoverview = 32       '4294967296-Dashboard Panel Client Overview
        HudUpdate = 33          '8589934592-Update a HUD
        HudShowAll = 34         '17179869184-Show All HUDS (Show HUDS that were not owned by user)
        DataviewUpdate = 35     '34359738368-Update a Dataview
        DataviewDelete = 36     '68719476736-Delete a Dataview
        DataviewShowAll = 37    '137438953472-Show All Dataviews (Show Data Views that were not owned by user)
        UsersShowAll = 39       '549755813888-Show All Users (Show Users that were not the owner)
        UserclassCreate = 40    '1099511627776-Create User Classes
        UserclassUpdate = 41    '2199023255552-Modify User Classes
        PatchManagerConfig = 42 '4398046511104-Manage the Global Patch Manager Configuration
        ReportsCreate = 43      '8796093022208-Create Report
        ProbeTemplatesExecute = 46 'Execute Probe Templates
        '47
        ScheduledScriptsUpdate = 48
        '49
        ClientShowAll = 50          'Show all clients to user
        ShowPasswords = 51          'Show all passwords to user
        LocationsShowAll = 52       'Show all locations to user
        ComputersCreate = 53        'Ability to create computers (Installation Kit)
        ComputersUpdate = 54        'Ability to update computers (Extended Data)
        ComputersDelete = 55        'Ability to delete computers
        ComputersShowAll = 56       'Show all computers to user
        ComputersForceUpdate = 57 'agent data update
        NetworkDeviceUpdate = 59
        NetworkDeviceDelete = 60
        NetworkDeviceShowAll = 61
        RetiredAssetsDelete = 62
        GroupsCreate = 64
        GroupsDelete = 65
        GroupsShowAll = 66
        GroupsScheduleScript = 67
        GroupsMonitorsUpdate = 68
        GroupInfoUpdate = 69
        GroupManagedServices = 70
        RemoteMonitorsCreate = 71
        RemoteMonitorsDelete = 72
        InternalMonitorsCreate = 74
        InternalMonitorsUpdate = 75
        InternalMonitorsDelete = 76
        AlertsUpdate = 77
        AlertsDeleteAll = 79
        TicketsRead = 80
        TicketsUpdate = 81
        TicketsDelete = 82
        TicketsRequest = 83
        SearchesRead = 85
        SearchesUpdate = 86
        SearchesDelete = 87
        PatchManagerRead = 88
        PatchManagerUpdate = 89
        LanguagepackEditor = 90
        ManagedServiceCatalog = 91
        NavMenuUpdate = 92
        RssFeedRead = 94
        RssFeedUpdate = 95
        LinksDelete = 96
        PluginManager = 97
        SolutionCenter = 98
        DatabaseExecute = 99
        ServerStatus = 100
        ManageAudits = 102
        ManageRemoteCommands = 103
        ManageServiceLogs = 104
        ManageOutdated = 105
        ManageOfflineComputers = 106
        ManageScheduleClientScripts = 107
        DashboardConfig = 109
        ConfigAppList = 110
        ConfigEventBlacklist = 111
        QuickConnect = 112
        PermissionsUpdated = 113
        UserclassRead = 114
        UserclassDelete = 115
    End Enum

    ''' <summary>
    ''' Bit positions into the per-client Long cached in ClientPerm. The highest position is 32,
    ''' so 2 ^ 32 still fits the Long mask.
    ''' </summary>
    Public Enum ClientPermissions
        EditConfig = 0
        EditInfo = 1
        SendCommands = 2
        AllowVNC = 3
        AllowRedir = 4
        AllowFileExplorer = 5
        AllowRegedit = 6
        CommandPrompt = 7
        SniffNetwork = 8
        Install = 9
        History = 10
        ViewCommands = 11
        monitorDel = 12
        monitorAdd = 13
        monitorEdit = 14
        clearAlerts = 15
        scheduleScripts = 16
        delScheduleScripts = 17
        Locationread = 18
        LocationEdit = 19
        LocationDel = 20
        Projectread = 21
        ProjectEdit = 22
        ProjectDel = 23
        Productread = 24
        ProductEdit = 25
        ProductDel = 26
        Documentread = 27
        DocumentEdit = 28
        DocumentDel = 29
        Passwordread = 30
        PasswordEdit = 31
        PasswordDel = 32
    End Enum

    Public Enum ContactPermissions
        'Computer Remote Tools
        Tickets = 0
        Vnc = 1
        InstallAgent = 2
        Reboot = 3
        Shutdown = 4
        WakeOnLan = 5
    End Enum

    Public Enum NetworkDevicePermissions
        EditConfig = 0
        AddMonitor = 1
        RemoveMonitor = 2
        EditMonitor = 3
        ClearAlerts = 4
        ScheduleScripts = 5
        RemoveScheduledScripts = 6
    End Enum

    ''' <summary>
    ''' Repeats ClientPermissions 0 to 17 with the same numbers, so a computer bit and a client
    ''' bit of the same name sit at the same position. GroupAccess also takes this enum.
    ''' </summary>
    Public Enum ComputerPermissions
        EditConfig = 0
        EditInfo = 1
        SendCommands = 2
        AllowVNC = 3
        AllowRedir = 4
        AllowFileExplorer = 5
        AllowRegedit = 6
        CommandPrompt = 7
        SniffNetwork = 8
        Install = 9
        History = 10
        ViewCommands = 11
        monitorDel = 12
        monitorAdd = 13
        monitorEdit = 14
        clearAlerts = 15
        scheduleScripts = 16
        delScheduleScripts = 17
    End Enum

    ''' <summary>
    ''' The User to work with. Contains UserID and seed values used for encryption.
    ''' </summary>
    Public Property User() As IManagedUser
        Get
            Return _User
        End Get
        Set(ByVal value As IManagedUser)
            _User = value
        End Set
    End Property

    ''' <summary>
    ''' This and the three flag properties below read User.Flags, so User must be set first.
    ''' With the parameterless constructor they throw until it is.
    ''' </summary>
    Public ReadOnly Property TicketBasedSecurity() As Boolean
        Get
            Dim result As Boolean = False

            result = (User.Flags And UserFlag.TicketBasedSecurity) = UserFlag.TicketBasedSecurity

            Return result
        End Get
    End Property

    Public ReadOnly Property AllowSaveNav() As Boolean
        Get
            Dim result As Boolean = False

            result = (User.Flags And UserFlag.AllowSaveNavLayout) = UserFlag.AllowSaveNavLayout
            Return result
        End Get
    End Property

    Public ReadOnly Property AllowSaveStatus() As Boolean
        Get
            Dim result As Boolean = False

            result = (User.Flags And UserFlag.AllowSaveStatusLayout) = UserFlag.AllowSaveStatusLayout

            Return result
        End Get
    End Property

    ''' <summary>
    '''True when the user is allowed to access the web interface 
    '''
    '''false when they are not allowed to access the web interface.
    ''' </summary>
    Public ReadOnly Property WebAccess() As Boolean
        Get
            Dim result As Boolean = False

            result = (User.Flags And UserFlag.WebAccess) = UserFlag.WebAccess

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Cache of ComputerID to the permission Long from the repository. ComputerAccess fills it
    ''' on first use. BuildUserPermission replaces it with an empty table.
    ''' </summary>
    Private _ComputerPerm As Hashtable
    Public Property ComputerPerm() As Hashtable
        Get
            Return _ComputerPerm
        End Get
        Set(ByVal value As Hashtable)
            _ComputerPerm = value
        End Set
    End Property

    Private _ClientPerm As Hashtable
    Public Property ClientPerm() As Hashtable
        Get
            Return _ClientPerm
        End Get
        Set(ByVal value As Hashtable)
            _ClientPerm = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class adds entries. A caller must fill it, otherwise GroupAccess denies
    ''' every group.
    ''' </summary>
    Private _GroupPerm As Hashtable
    Public Property GroupPerm() As Hashtable
        Get
            Return _GroupPerm
        End Get
        Set(ByVal value As Hashtable)
            _GroupPerm = value
        End Set
    End Property

    ''' <summary>
    ''' Bit n set means the UserPermissions member with value n is granted. For example,
    ''' SuperAdmin plus reportread is 1 + 4096 = 4097.
    ''' </summary>
    Private _UserPermission As BigInteger
    ''' <summary>
    ''' Holds the sum of what User Perms the user has
    ''' </summary>
    Public Property UserPermission() As BigInteger
        Get
            Return _UserPermission
        End Get
        Set(ByVal value As BigInteger)
            _UserPermission = value
        End Set
    End Property

    ''' <summary>
    ''' (Read-Only) Long Integer holding the 2nd 64 bits of user permissions
    ''' </summary>
    Public ReadOnly Property UserPermissionHigh() As Long
        Get
            'Get bytes.
            Dim bytes() As Byte = UserPermission.ToByteArray()
            Dim int As Integer = 0
            Dim val As Byte

            ' ToByteArray is little-endian two's complement of minimal length. Eight bytes or
            ' fewer means no bit above 63 can be set. For example, 2 ^ 64 gives nine bytes
            ' ending in 1, so High is 1 and Low is 0.
            If bytes.Length < 9 Then
                Return 0
            End If

            Dim longArray(7) As Byte

            ' Bytes 8 to 15 go to positions 0 to 7. Bytes from 16 on are skipped, so bits
            ' above 127 never reach either Long. A shorter tail leaves the upper bytes zero.
            For Each val In bytes
                If int > 15 Then
                    Exit For
                End If

                If int > 7 Then
                    longArray(int - 8) = val
                End If
                int = int + 1
            Next val
            Return BitConverter.ToInt64(longArray, 0)
        End Get
    End Property

    ''' <summary>
    ''' (Read-Only) Long Integer holding the 1st 64 bits of user permissions
    ''' </summary>
    Public ReadOnly Property UserPermissionLow() As Long
        Get
            Dim bytes() As Byte = UserPermission.ToByteArray()
            Dim longArray(7) As Byte
            Dim int As Integer = 0
            Dim val As Byte
            ' A value shorter than eight bytes leaves the rest zero. For example, 4096 gives
            ' bytes 00 10, so Low is 4096. When bit 63 is set, Low comes out negative: 2 ^ 63
            ' gives Long.MinValue. ToByteArray then adds a ninth zero sign byte, so High stays
            ' 0.
            For Each val In bytes
                If int > 7 Then
                    Exit For
                End If
                longArray(int) = val
                int = int + 1
            Next val
            Return BitConverter.ToInt64(longArray, 0)
        End Get
    End Property

    ''' <summary>
    ''' Parents and Children are assigned only outside the ticket-based branch of
    ''' BuildUserPermission. They stay Nothing for a ticket-based user without SuperAdmin.
    ''' </summary>
    Private _Parents As String
    Public Property Parents() As String
        Get
            Return _Parents
        End Get
        Set(ByVal value As String)
            _Parents = value
        End Set
    End Property

    Private _Children As String
    Public Property Children() As String
        Get
            Return _Children
        End Get
        Set(ByVal value As String)
            _Children = value
        End Set
    End Property

    ''' <summary>
    ''' Every branch of BuildUserPermission assigns this list, as it does LocationIDList and
    ''' ComputerIDList.
    ''' </summary>
    Private _ClientIDList As List(Of Integer)

    ''' <summary>
    ''' Set by BuildUserPermission(), holds a list of ClientIDs that a user has access too
    ''' </summary>
    Public Property ClientIDList() As List(Of Integer)
        Get
            Return _ClientIDList
        End Get
        Set(ByVal value As List(Of Integer))
            _ClientIDList = value
        End Set
    End Property

    Private _LocationIDList As List(Of Integer)

    ''' <summary>
    ''' Set by BuildUserPermission(), holds a list of LocationIDs that a user has access too
    ''' </summary>
    Public Property LocationIDList() As List(Of Integer)
        Get
            Return _LocationIDList
        End Get
        Set(ByVal value As List(Of Integer))
            _LocationIDList = value
        End Set
    End Property

    Private _ComputerIDList As List(Of Integer)

    ''' <summary>
    ''' Set by BuildUserPermission(), holds a list of ComputerIDs that a user has access too
    ''' </summary>
    Public Property ComputerIDList() As List(Of Integer)
        Get
            Return _ComputerIDList
        End Get
        Set(ByVal value As List(Of Integer))
            _ComputerIDList = value
        End Set
    End Property

    Private _AccessGroupIDList As List(Of Integer)

    ''' <summary>
    ''' Set by BuildUserPermission(), holds a list of AccessGroupIDs that a user has access too
    ''' </summary>
    Public Property AccessGroupIDList() As List(Of Integer)
        Get
            Return _AccessGroupIDList
        End Get
        Set(ByVal value As List(Of Integer))
            _AccessGroupIDList = value
        End Set
    End Property

    ''' <summary>
    ''' ClientList
    '''
    ''' Returns a CSV list of integers representing the Client ID's that a user has been granted access to.
    ''' </summary>
    Public ReadOnly Property ClientList() As String
        Get
            Return SqlHelper.IntegerListToCSV(ClientIDList)
        End Get
    End Property

    ''' <summary>
    ''' LocationList
    '''
    ''' Returns a CSV list of integers representing the Location ID's that a user has been granted access to.
    ''' </summary>
    Public ReadOnly Property LocationList() As String
        Get
            Return SqlHelper.IntegerListToCSV(LocationIDList)
        End Get
    End Property

    ''' <summary>
    ''' ComputerList
    '''
    ''' Returns a CSV list of integers representing the ComputerID's that a user has been granted access to.
    ''' </summary>
    Public ReadOnly Property ComputerList() As String
        Get
            Return SqlHelper.IntegerListToCSV(ComputerIDList)
        End Get
    End Property

    ''' <summary>
    ''' AccessGroups
    '''
    ''' Returns a CSV list of integers representing the AccessGroup ID's that a user has been granted access to.
    ''' </summary>
    Public ReadOnly Property AccessGroups() As String
        Get
            Return SqlHelper.IntegerListToCSV(AccessGroupIDList)
        End Get
    End Property
    ''' <summary>
    ''' [ReadOnly] AccessGroupIDs
    '''
    ''' Returns a CSV list of integers representing the Parent ID for the access group
    ''' </summary>
    Public ReadOnly Property GetAccessGroups() As String
        Get
            ' Reads User.Groups, not AccessGroupIDList, so it can differ from AccessGroups.
            ' AccessGroups comes from RunSPUpdateUserSec.
            Return SqlHelper.IntegerListToCSV(User.Groups)
        End Get
    End Property

    ''' <summary>
    ''' [ReadOnly] True when the user is in the super admin group
    ''' </summary>
    ''' <returns>True</returns>
    Public ReadOnly Property SuperAdmin() As Boolean
        Get
            ' SuperAdmin is bit 0, so any odd UserPermission makes the user a super admin.
            Return (UserPermission And BigInteger.Pow(2, UserPermissions.SuperAdmin)) > 0
        End Get
    End Property

    Private _PermissionRepository As IPermissionRepository
    Public Property PermissionRepository() As IPermissionRepository
        Get
            Return _PermissionRepository
        End Get
        Set(ByVal value As IPermissionRepository)
            _PermissionRepository = value
        End Set
    End Property

    ''' <summary>
    ''' Plugin GUID to a Long of bit positions. Bit 0 means the plugin may be used at all, and
    ''' Plugin() tests the other bits.
    ''' </summary>
    Private _PluginPermissions As Dictionary(Of Guid, Long)
    Private Property PluginPermissions() As Dictionary(Of Guid, Long)
        Get
            Return _PluginPermissions
        End Get
        Set(ByVal argValue As Dictionary(Of Guid, Long))
            _PluginPermissions = argValue
        End Set
    End Property

    ''' <summary>
    ''' Sets up a new instance of a user's permissions, all settings within will be dependent on the repository provided.
    ''' </summary>
    Public Sub New(ID As Integer, repository As IPermissionRepository)
        MyBase.New()
        Me.PermissionRepository = repository
        'Don't bother checking users login status here, should probably be done in the configuration of the module.
        BuildUserPermission(Me.PermissionRepository.GetUser(ID))
    End Sub

    ''' <summary>
    ''' Sets up a new instance of a user's permissions, all settings will be dependent on the repository provided.
    ''' </summary>
    Public Sub New(UserName As String, repository As IPermissionRepository)
        MyBase.New()
        Me.PermissionRepository = repository
        'Don't bother checking users login status here, should probably be done in the configuration of the module.
        BuildUserPermission(Me.PermissionRepository.GetUser(UserName))
    End Sub

    ''' <summary>
    ''' Loads nothing. SystemAccess reports no permission, because UserPermission is zero. The
    ''' other checks and the flag properties need User, PermissionRepository and the matching
    ''' table assigned first.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub BuildUserPermission(User As IManagedUser)
        ' Me is needed because the parameter shadows the property. User must be set before
        ' TicketBasedSecurity reads its flags below.
        Me.User = User
        ' Fresh tables drop any cached per-client, per-computer or per-group answers.
        ComputerPerm = New Hashtable
        ClientPerm = New Hashtable
        GroupPerm = New Hashtable
        ' Must be loaded before the SystemAccess calls below, which read it.
        UserPermission = Me.PermissionRepository.GetUserPermissions(User.UserClasses)
        PluginPermissions = Me.PermissionRepository.GetPluginPermissions(User.UserClasses)
        Me.AccessGroupIDList = Me.PermissionRepository.RunSPUpdateUserSec(User.UserID)

        ' A ticket-based user without SuperAdmin sees only the clients and computers linked
        ' through tickets. Locations follow from those computers.
        If TicketBasedSecurity AndAlso Not SystemAccess(UserPermissions.SuperAdmin) Then
            'Recursively gather a list of all clients the user has tickets attached too (Ignoring permissions)
            Me.ClientIDList = Me.PermissionRepository.GetClientListForUserSec(User.UserID)
            'Recursively gather a list of all computers the user has tickets attached too
            Me.ComputerIDList = Me.PermissionRepository.GetComputerListForUserSec(User.UserID)
            Me.LocationIDList = Me.PermissionRepository.GetLocationListForComputers(Me.ComputerIDList)
        Else
            Me.Parents = Me.PermissionRepository.GetUserGroupParents(User.UserID)
            Me.Children = Me.PermissionRepository.GetUserGroupChildren(User.UserID)
            'Master Groups
            If Me.PermissionRepository.GetMasterGroupCount() > 0 Then
                ''''''''''''''''' Populate Client List
                If SystemAccess(UserPermissions.ComputersShowAll) Then
                    Me.ClientIDList = Me.PermissionRepository.GetClientListForAll()
                    Me.ComputerIDList = Me.PermissionRepository.GetComputerListForAll()
                    Me.LocationIDList = Me.PermissionRepository.GetLocationListForAll()
                Else
                    Me.ClientIDList = Me.PermissionRepository.GetClientListForUserSec(User.UserID)
                    Me.ComputerIDList = Me.PermissionRepository.GetComputerListForUserSec(User.UserID)
                    ' With LocationsShowAll, the user sees every location of each visible
                    ' client, not just locations holding a visible computer.
                    If SystemAccess(UserPermissions.LocationsShowAll) Then
                        Me.LocationIDList = Me.PermissionRepository.GetLocationListForClients(Me.ClientIDList)
                    Else
                        Me.LocationIDList = Me.PermissionRepository.GetLocationListForComputers(Me.ComputerIDList)
                    End If
                End If
            Else
                'No Master Groups
                Me.ClientIDList = Me.PermissionRepository.GetClientListForAll()
                Me.ComputerIDList = Me.PermissionRepository.GetComputerListForAll()
                Me.LocationIDList = Me.PermissionRepository.GetLocationListForAll()
            End If
        End If
    End Sub

    Private ClientAccessLock As New Object
    ''' <summary>
    ''' ClientAccess
    '''
    ''' returns true if the user is allowed to preform the requested action on the provided client
    ''' </summary>
    ''' <param name="Perm">ClientPermission.* is the requested action</param>
    ''' <param name="ClientID">Integer, the client in question</param>
    ''' <returns>True = User is allowed
    ''' False = User is not allowed</returns>
    Public Function ClientAccess(ByVal Perm As PermissionsManager.ClientPermissions, ByVal ClientID As Integer) As Boolean
        ' Per-client permission bits are fetched once per ClientID and kept for the life of
        ' the instance. For example, AllowVNC is 3, so the mask is 8. A cached value of 12
        ' gives 12 And 8 = 8, which allows access.
        If SuperAdmin Then
            'Super admin
            Return True
        End If
        ' The lock makes the check and the Add one step. Hashtable.Add throws on a duplicate
        ' key, which two threads missing the same ClientID would otherwise hit.
        SyncLock ClientAccessLock
            If Not ClientPerm.ContainsKey(ClientID) Then
                'The user permissions for the client have not been checked
                ClientPerm.Add(ClientID, Me.PermissionRepository.GetUserPermForClient(User.UserID, ClientID))
            End If
        End SyncLock
        'Check if the users permissions for the given client contain the action they've requested
        Return (CLng(ClientPerm(ClientID)) And CType(2 ^ CLng(Perm), Long)) > 0
    End Function

    Private ComputerAccessLock As New Object
    ''' <summary>
    ''' ComputerAccess
    '''
    ''' Returns true if the user is allowed to perform the requested action on the provided computer
    ''' </summary>
    ''' <param name="Perm">ComputerPermission.* requested action</param>
    ''' <param name="ComputerID">Integer numeric value for the computer</param>
    ''' <returns>True - The user is allowed to perform the action
    ''' False - The user is not allowed to perform the action</returns>
    Public Function ComputerAccess(ByVal Perm As PermissionsManager.ComputerPermissions, ByVal ComputerID As Integer) As Boolean
        ' Same lazy per-ID cache and bit test as ClientAccess, keyed by ComputerID.
        If SuperAdmin Then
            'Super admin
            Return True
        End If
        ' The lock keeps two first calls for one ComputerID from both calling Add, which would
        ' throw on the duplicate key.
        SyncLock ComputerAccessLock
            If Not ComputerPerm.ContainsKey(ComputerID) Then
                'The user permissions for the computer have not been checked
                ComputerPerm.Add(ComputerID, Me.PermissionRepository.GetUserPermForComputer(User.UserID, ComputerID))
            End If
        End SyncLock

        If ComputerPerm.ContainsKey(ComputerID) Then
            'Check if the users permissions for the given computer contain the action they've requested
            Return (CLng(ComputerPerm(ComputerID)) And CType(2 ^ CLng(Perm), Long)) > 0
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' GroupAccess
    '''
    ''' Returns true if the user is allowed to perform the requested action on the provided group
    ''' </summary>
    ''' <param name="Perm">ComputerPermission.* requested action</param>
    ''' <param name="GroupID">Integer numeric value for the group</param>
    ''' <returns>True - The user is allowed to perform the action
    ''' False - The user is not allowed to perform the action</returns>
    Public Function GroupAccess(ByVal Perm As PermissionsManager.ComputerPermissions, ByVal GroupID As Integer) As Boolean
        ' No repository lookup. A GroupID missing from GroupPerm yields Nothing, which CLng
        ' turns into 0, so the action is denied.
        If SuperAdmin Then
            'Super admin
            Return True
        End If
        'Check if the users permissions for the given computer contain the action they've requested
        Return (CLng(GroupPerm(GroupID)) And CType(2 ^ CLng(Perm), Long)) > 0
    End Function

    ''' <summary>
    ''' SystemAccess
    '''
    ''' Returns true if the user is allowed to perform the requested action
    ''' </summary>
    ''' <param name="Perm">UserPermission.* requested action</param>
    ''' <returns>True - The user is allowed to perform the action
    ''' False - The user is not allowed to perform the action</returns>
    Public Function SystemAccess(ByVal Perm As PermissionsManager.UserPermissions) As Boolean
        ' Before any bit test, SuperAdmin returns True for every permission.
        If SuperAdmin Then
            Return True
        End If
        ' BigInteger.Pow keeps positions above 63 exact. For example, UserclassDelete is 115
        ' and is tested against 2 ^ 115.
        Return (UserPermission And BigInteger.Pow(2, Perm)) > 0
    End Function

    Public Function PluginAccess(ByVal PluginGUID As Guid) As Boolean
        ' PluginManager grants every plugin, and so does SuperAdmin through SystemAccess.
        If SystemAccess(UserPermissions.PluginManager) Then
            Return True
        End If

        ' A plugin with no stored entry is denied.
        If PluginPermissions.ContainsKey(PluginGUID) Then
            Return (PluginPermissions(PluginGUID) And 1) > 0
        Else
            Return False 'Default to no
        End If
    End Function

    Public Function Plugin(ByVal PluginGUID As Guid, Perm As Integer) As Boolean
        ' PluginManager or SuperAdmin grants every bit of every plugin. Perm 0 gives the same
        ' answer as PluginAccess.
        If SystemAccess(UserPermissions.PluginManager) Then
            Return True
        End If

        If PluginPermissions.ContainsKey(PluginGUID) Then
            ' Perm must be 0 to 62. 2 ^ 63 does not fit a Long, so CLng throws
            ' OverflowException.
            Return (PluginPermissions(PluginGUID) And CLng(Math.Pow(2, Perm))) > 0
        Else
            Return False 'Default to no
        End If
    End Function
End Class
