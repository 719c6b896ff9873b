' Central access point for data. One generic method returns objects of a caller-chosen type for a
' SQL string. Each other member hands out the managed repository for one kind of record, such as
' computers, clients, tickets, permissions or alert templates.
Imports System.Collections.Generic

Public Interface IContext

    ''' <summary>
    ''' T must be a reference type with a public parameterless constructor, as the Class and New
    ''' constraints require; the SQL comes in as one finished string, with no separate parameter
    ''' list.
    ''' </summary>
    Function GetObjectsFromSQL(Of T As {Class, New})(sql As String) As IEnumerable(Of T)

#Region "Standard Computers Cheating"


    Function Contacts() As IManagedContactRepository
    Function Vendors() As IManagedVendorRepository

#End Region

    Function Computers() As IManagedComputerRepository
    Function Possibilities() As IManagedPossibilityRepository

    Function Products() As IManagedProductRepository
    Function Opportunities() As IManagedOpportunityRepository
    Function Clients() As IManagedClientRepository
    Function Locations() As IManagedLocationRepository
    Function Groups() As IManagedGroupRepository
    Function InternalMonitors() As IManagedInternalMonitorRepository
    Function RemoteMonitors() As IManagedRemoteMonitorRepository
    Function Users() As IManagedUserRepository
    Function UserClasses() As IManagedUserClassRepository

    Function MobileDevices() As IManagedMobileDeviceRepository
    Function NetworkDevices() As IManagedNetworkDeviceRepository

    Function Tickets() As IManagedTicketRepository
    Function TicketDatas() As IManagedTicketDataRepository
    Function TicketPriorities() As IManagedTicketPriorityRepository
    Function TicketStatuses() As IManagedTicketStatusRepository
    Function TicketCategories() As IManagedTicketCategoryRepository
    Function Permissions() As IManagedPermissionRepository
    Function RetiredAssets() As IManagedRetiredAssetRepository
    Function AlertTemplates() As IManagedAlertTemplateRepository
    Function RoleDefinitions() As IManagedRoleDefinitionRepository

End Interface
