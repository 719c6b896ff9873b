Imports System.Globalization
Imports System.Text

''' <summary>
''' Serves as the data context: each accessor lazily builds one SQL-backed repository over a shared
''' synchronous repository, passing itself so repositories can reach one another, and only the
''' computer repository also gets the optional asynchronous one. GetObjectsFromSQL maps raw query
''' rows onto attributed objects by reflection. The remaining code turns an AbstractSearch tree into
''' SQL. A SqlInformationHolder is seeded with the target's base table, default joins and columns,
''' and the target repository supplies a model lookup dictionary. ProcessAbstractSearchNode then
''' recurses through the tree, appending WHERE text while the comparison converters add joins and
''' columns to the same holder, which is finally returned or assembled into one SELECT; JoinCounter,
''' shared across the whole walk, keeps join aliases unique.
''' </summary>
Public Class ManagedSqlContext
    Implements IContext
    ''' <summary>
    ''' The synchronous repository that every entity repository and both query helpers run their SQL
    ''' through.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository
    ''' <summary>
    ''' Optional asynchronous repository; Nothing when the one-argument constructor is used, and
    ''' only the computer repository receives it.
    ''' </summary>
    Private _sqlRepositoryAsync As IManagedSqlRepositoryAsync
#Region "IContext"
    ''' <summary>
    ''' Each field below caches one repository, created on first request by its accessor and then
    ''' returned for the life of this context; Nothing means not yet created.
    ''' </summary>
    Private _clients As IManagedClientRepository
    Private _contacts As IManagedContactRepository
    Private _vendor As IManagedVendorRepository
    Private _computer As IManagedComputerRepository
    Private _possibility As IManagedPossibilityRepository
    Private _product As IManagedProductRepository
    Private _opportunities As IManagedOpportunityRepository
    Private _locations As IManagedLocationRepository
    Private _groups As IManagedGroupRepository
    Private _intMonitors As IManagedInternalMonitorRepository
    Private _remMonitors As IManagedRemoteMonitorRepository
    Private _users As IManagedUserRepository
    Private _userClasses As IManagedUserClassRepository
    Private _mobileDevices As IManagedMobileDeviceRepository
    Private _networkDevices As IManagedNetworkDeviceRepository
    Private _tickets As IManagedTicketRepository
    Private _ticketData As IManagedTicketDataRepository
    Private _ticketPriorities As IManagedTicketPriorityRepository
    Private _ticketStatuses As IManagedTicketStatusRepository
    Private _ticketCategories As IManagedTicketCategoryRepository
    Private _permissions As IManagedPermissionRepository
    Private _retiredAssets As IManagedRetiredAssetRepository
    Private _alertTemplates As IManagedAlertTemplateRepository
    Private _roleDefinitions As IManagedRoleDefinitionRepository

#End Region
    ''' <summary>
    ''' Creates a context with no asynchronous repository, so Computers builds its repository
    ''' through the synchronous-only constructor.
    ''' </summary>
    Public Sub New(ByVal argSqlRepository As IManagedSqlRepository)
        _sqlRepository = argSqlRepository
        _sqlRepositoryAsync = Nothing
    End Sub
    ''' <summary>
    ''' Supplies both repositories; the async one is stored for the computer repository alone, and
    ''' every other accessor still uses only argSqlRepository.
    ''' </summary>
    Public Sub New(ByVal argSqlRepository As IManagedSqlRepository, ByVal argSqlRepositoryAsync As IManagedSqlRepositoryAsync)
        _sqlRepository = argSqlRepository
        _sqlRepositoryAsync = argSqlRepositoryAsync
    End Sub
    ''' <summary>
    ''' Lazy accessor pattern shared by every accessor down to RoleDefinitions: build the repository
    ''' once with the shared SQL repository and this context, so it can reach sibling repositories
    ''' through it, then keep returning the same instance.
    ''' </summary>
    Public Function Clients() As IManagedClientRepository Implements IContext.Clients
        If _clients Is Nothing Then
            _clients = New ManagedSqlClientRepository(_sqlRepository, Me)
        End If
        Return _clients
    End Function
    Public Function Contacts() As IManagedContactRepository Implements IContext.Contacts
        If _contacts Is Nothing Then
            _contacts = New ManagedSqlContactRepository(_sqlRepository, Me)
        End If
        Return _contacts
    End Function
    Public Function Vendors() As IManagedVendorRepository Implements IContext.Vendors
        If _vendor Is Nothing Then
            _vendor = New ManagedSqlVendorRepository(_sqlRepository, Me)
        End If
        Return _vendor
    End Function
    ''' <summary>
    ''' Chooses the constructor by whether an async repository was given; the choice is made once,
    ''' on the first call, and kept in _computer.
    ''' </summary>
    Public Function Computers() As IManagedComputerRepository Implements IContext.Computers
        If _computer Is Nothing Then
            If _sqlRepositoryAsync Is Nothing Then
                _computer = New ManagedSqlComputerRepository(_sqlRepository, Me)
            Else
                _computer = New ManagedSqlComputerRepository(_sqlRepository, _sqlRepositoryAsync, Me)
            End If
        End If
        Return _computer
    End Function
    ''' <summary>
    ''' Builds and caches into the same _computer field as Computers, so both return one shared
    ''' instance whichever is called first; the search converters below call this one.
    ''' </summary>
    Public Function Computer() As IManagedComputerRepository
        If _computer Is Nothing Then
            If _sqlRepositoryAsync Is Nothing Then
                _computer = New ManagedSqlComputerRepository(_sqlRepository, Me)
            Else
                _computer = New ManagedSqlComputerRepository(_sqlRepository, _sqlRepositoryAsync, Me)
            End If
        End If
        Return _computer
    End Function

    Public Function Possibilities() As IManagedPossibilityRepository Implements IContext.Possibilities
        If _possibility Is Nothing Then
            _possibility = New ManagedSqlPossibilityRepository(_sqlRepository, Me)
        End If
        Return _possibility
    End Function
    Public Function Products() As IManagedProductRepository Implements IContext.Products
        If _product Is Nothing Then
            _product = New ManagedSqlProductRepository(_sqlRepository, Me)
        End If
        Return _product
    End Function
    Public Function Opportunities() As IManagedOpportunityRepository Implements IContext.Opportunities
        If _opportunities Is Nothing Then
            _opportunities = New ManagedSqlOpportunityRepository(_sqlRepository, Me)
        End If
        Return _opportunities
    End Function
    Public Function Locations() As IManagedLocationRepository Implements IContext.Locations
        If _locations Is Nothing Then
            _locations = New ManagedSqlLocationRepository(_sqlRepository, Me)
        End If
        Return _locations
    End Function
    Public Function Groups() As IManagedGroupRepository Implements IContext.Groups
        If _groups Is Nothing Then
            _groups = New ManagedSqlGroupRepository(_sqlRepository, Me)
        End If
        Return _groups
    End Function
    ''' <summary>
    ''' Returns a collection of internal monitors for this tset
    ''' </summary>
    Public Function InternalMonitors() As IManagedInternalMonitorRepository Implements IContext.InternalMonitors
        If _intMonitors Is Nothing Then
            _intMonitors = New ManagedSqlInternalMonitorRepository(_sqlRepository, Me)
        End If
        Return _intMonitors
    End Function
    Public Function RemoteMonitors() As IManagedRemoteMonitorRepository Implements IContext.RemoteMonitors
        If _remMonitors Is Nothing Then
            _remMonitors = New ManagedSqlRemoteMonitorRepository(_sqlRepository, Me)
        End If
        Return _remMonitors
    End Function
    Public Function Users() As IManagedUserRepository Implements IContext.Users
        If _users Is Nothing Then
            _users = New ManagedSqlUserRepository(_sqlRepository, Me)
        End If
        Return _users
    End Function
    Public Function UserClasses() As IManagedUserClassRepository Implements IContext.UserClasses
        If _userClasses Is Nothing Then
            _userClasses = New ManagedSqlUserClassRepository(_sqlRepository, Me)
        End If
        Return _userClasses
    End Function
    Public Function MobileDevices() As IManagedMobileDeviceRepository Implements IContext.MobileDevices
        If _mobileDevices Is Nothing Then
            _mobileDevices = New ManagedSqlMobileDeviceRepository(_sqlRepository, Me)
        End If
        Return _mobileDevices
    End Function
    Public Function NetworkDevices() As IManagedNetworkDeviceRepository Implements IContext.NetworkDevices
        If _networkDevices Is Nothing Then
            _networkDevices = New ManagedSqlNetworkDeviceRepository(_sqlRepository, Me)
        End If
        Return _networkDevices
    End Function
    Public Function Tickets() As IManagedTicketRepository Implements IContext.Tickets
        If _tickets Is Nothing Then
            _tickets = New ManagedSqlTicketRepository(_sqlRepository, Me)
        End If
        Return _tickets
    End Function
    Public Function TicketDatas() As IManagedTicketDataRepository Implements IContext.TicketDatas
        If _ticketData Is Nothing Then
            _ticketData = New ManagedSqlTicketDataRepository(_sqlRepository, Me)
        End If
        Return _ticketData
    End Function
    Public Function TicketPriorities() As IManagedTicketPriorityRepository Implements IContext.TicketPriorities
        If _ticketPriorities Is Nothing Then
            _ticketPriorities = New ManagedSqlTicketPriorityRepository(_sqlRepository, Me)
        End If
        Return _ticketPriorities
    End Function
    Public Function TicketStatuses() As IManagedTicketStatusRepository Implements IContext.TicketStatuses
        If _ticketStatuses Is Nothing Then
            _ticketStatuses = New ManagedSqlTicketStatusRepository(_sqlRepository, Me)
        End If
        Return _ticketStatuses
    End Function
    Public Function TicketCategories() As IManagedTicketCategoryRepository Implements IContext.TicketCategories
        If _ticketCategories Is Nothing Then
            _ticketCategories = New ManagedSqlTicketCategoryRepository(_sqlRepository, Me)
        End If
        Return _ticketCategories
    End Function
    Public Function Permissions() As IManagedPermissionRepository Implements IContext.Permissions
        If _permissions Is Nothing Then
            _permissions = New ManagedSqlPermissionRepository(_sqlRepository, Me)
        End If
        Return _permissions
    End Function
    Public Function RetiredAssets() As IManagedRetiredAssetRepository Implements IContext.RetiredAssets
        If _retiredAssets Is Nothing Then
            _retiredAssets = New ManagedSqlRetiredAssetRepository(_sqlRepository, Me)
        End If
        Return _retiredAssets
    End Function
    Public Function AlertTemplates() As IManagedAlertTemplateRepository Implements IContext.AlertTemplates
        If _alertTemplates Is Nothing Then
            _alertTemplates = New ManagedSqlAlertTemplateRepository(_sqlRepository, Me)
        End If
        Return _alertTemplates
    End Function
    Public Function RoleDefinitions() As IManagedRoleDefinitionRepository Implements IContext.RoleDefinitions
        If _roleDefinitions Is Nothing Then
            _roleDefinitions = New ManagedSqlRoleDefinitionRepository(_sqlRepository, Me)
        End If
        Return _roleDefinitions
    End Function

    ''' <summary>
    ''' Runs sql and maps each row of the first table of the returned DataSet to a new T, filling
    ''' only writable properties marked with ColumnAttribute; columns with no matching property and
    ''' properties with no matching column are left alone.
    ''' </summary>
    Public Function GetObjectsFromSQL(Of T As {Class, New})(ByVal sql As String) As System.Collections.Generic.IEnumerable(Of T) Implements IContext.GetObjectsFromSQL
        ' Keyed by result column name; the row loop looks names up with the default string
        ' comparer, so a column name must match the attribute's ColumnName, or the property name,
        ' in exact case.
        Dim infoDict As New Dictionary(Of String, System.Reflection.PropertyInfo)
        'Build up the reflectioninfo up-front so we only have to run through this once
        For Each prop In GetType(T).GetProperties
            If prop.CanWrite Then
                For Each attr In prop.GetCustomAttributes(True)
                    If TypeOf (attr) Is ColumnAttribute Then
                        Dim ca = TryCast(attr, ColumnAttribute)
                        ' A null ColumnName falls back to the property name. Two properties mapped
                        ' to the same column make Add throw an ArgumentException before any query
                        ' runs, and Exit For stops at the first ColumnAttribute on a property.
                        infoDict.Add(If(ca.ColumnName, prop.Name), prop)
                        Exit For
                    End If
                Next
            End If
        Next
        'If we have nothing to fill in the object with, we will always get back a blank list
        If infoDict.Count = 0 Then
            ' Returns before touching the database, so a type without mapped properties never
            ' causes a query.
            Return New List(Of T)
        End If

        Dim ds = _sqlRepository.RetrieveDataSet(sql)

        ' An empty list, not Nothing, is returned whenever SqlHelper reports the set as not
        ' populated, so callers can enumerate the result without a null check.
        If SqlHelper.IsDataSetPopulated(ds) = False Then
            Return New List(Of T)
        End If

        Dim ret As New List(Of T)
        ' Only Tables(0) is read; any further result sets produced by a multi-statement sql are
        ' ignored.
        For Each dr As DataRow In ds.Tables(0).Rows
            Dim newItem = New T
            For Each dc As DataColumn In dr.Table.Columns
                If infoDict.ContainsKey(dc.ColumnName) Then
                    Dim propType = infoDict(dc.ColumnName).PropertyType
                    ' DBNull becomes Nothing; other values go through Convert.ChangeType to the
                    ' property type, or to its underlying type when the property is Nullable,
                    ' because ChangeType cannot target Nullable(Of ...) directly. For an Integer?
                    ' property fed a Long 42 the target is Int32 and 42 is stored; a value that
                    ' cannot convert makes ChangeType throw and the whole call fails.
                    infoDict(dc.ColumnName).SetValue(newItem, If(IsDBNull(dr(dc)), Nothing, Convert.ChangeType(dr(dc), If(Nullable.GetUnderlyingType(propType), propType))))
                End If
            Next
            ret.Add(newItem)
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Passes SQL straight to the synchronous repository with no mapping, for callers that need the
    ''' raw DataSet, such as the text built by ConvertAbstractSearchToSql.
    ''' </summary>
    Public Function GetDataSet(SQL As String) As DataSet
        Return _sqlRepository.RetrieveDataSet(SQL)
    End Function


    ''' <summary>
    ''' Appends "=" or "&lt;&gt;" and then 1 or 0 to an SQL expression. The value counts as true
    ''' only when it starts with "t" in any case, so "True" and "t" give 1 while "false", "yes", "1"
    ''' and "" give 0; a Nothing value throws on ToLower. Example: ("X", Equals, "TRUE") gives
    ''' "X=1".
    ''' </summary>
    Private Function ConvertBooleanOperator(sql As String, c As EvvaLinComparer.Comparers, dataValue As String) As String
        Dim sb As New StringBuilder
        sb.Append(sql)
        If c = EvvaLinComparer.Comparers.Equals Then
            sb.Append("=")
        Else
            sb.Append("<>")
        End If
        If dataValue.ToLower.StartsWith("t") Then
            sb.Append("1")
        Else
            sb.Append("0")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Translates a simple comparer (Equals, NotEquals, Contains, NotContains) into the model
    ''' comparer enum and delegates to ConvertModelOperatorToSql; any other comparer throws. The
    ''' same dataValue is passed as both dataKey and dataValue there, so number and equality types
    ''' read the same text as text types.
    ''' </summary>
    Private Function ConvertComparisonToSql(sih As SqlInformationHolder, evvalinObjectKey As String, c As EvvaLinComparer.Comparers, dataValue As String, modelInformation As Dictionary(Of String, EvvaLinObjectModelInformation), allColumns As Boolean) As String
        Select Case evvalinObjectKey
            ' Handled without the model dictionary: a flag bit of Computers.flags is turned into 1
            ' or 0 by IF so ConvertBooleanOperator can compare it. No column is added for it even
            ' when allColumns is set.
            Case "Computer.IsProbe"
                Return ConvertBooleanOperator("IF(Computers.flags & 128,1,0)", c, dataValue)
            Case Else
                Dim lmo As EvvaLinObjectModelInformation.DataTypeComparersEnum
                Select Case c
                    Case EvvaLinComparer.Comparers.Equals, EvvaLinComparer.Comparers.NotEquals
                        ' On a Boolean field "equals false" is "not true", as ConvertBooleanOperator reads the value.
                        Dim isFalseBoolean = modelInformation.ContainsKey(evvalinObjectKey) AndAlso modelInformation(evvalinObjectKey).DataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean AndAlso Not dataValue.ToLower.StartsWith("t")
                        ' Xor flips the comparer for a false Boolean: Equals "false" gives
                        ' NotEqual, which ConvertModelOperatorToSql renders as field=0, and
                        ' NotEquals "false" gives Equals, rendered field<>0. For non-Boolean
                        ' fields, or a value starting with "t", Equals stays Equals and NotEquals
                        ' becomes NotEqual.
                        lmo = If((c = EvvaLinComparer.Comparers.Equals) Xor isFalseBoolean, EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals, EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual)
                    Case EvvaLinComparer.Comparers.Contains
                        lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                    Case EvvaLinComparer.Comparers.NotContains
                        lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                    Case Else
                        Throw New Exception("Unsupported comparer:" & c.ToString)
                End Select
                Return ConvertModelOperatorToSql(sih, evvalinObjectKey, lmo, dataValue, dataValue, modelInformation, allColumns)
        End Select
    End Function

    ''' <summary>
    ''' Builds an expression that reads one extra-field value for the row identified by
    ''' tablePrimaryKey, registering two LEFT JOINs in sih. The field is looked up by the text after
    ''' the last dot of edfKey, escaped for SQL. The row's own value wins; if absent, the value
    ''' stored under id 0 is used; if that too is absent, defaultContents.
    ''' </summary>
    Private Function GetEdfFieldAccess(sih As SqlInformationHolder, edfKey As String, tablePrimaryKey As String, modelInformation As Dictionary(Of String, EvvaLinObjectModelInformation)) As String
        Dim defaultContents As String = ""
        ' Number and Boolean fields default to '0' so a missing value compares as zero; every
        ' other type, and a key not in the dictionary, defaults to the empty string.
        If modelInformation.ContainsKey(edfKey) Then
            Select Case modelInformation(edfKey).DataType
                Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                    defaultContents = "0"
            End Select
        End If
        ' The counter is incremented before both aliases are built, so each call gets fresh
        ' edfAssignedN and edfDefaultN names and two extra-field conditions in one search never
        ' collide in TableJoins, whose Add would throw on a repeated key.
        sih.JoinCounter += 1
        Dim edfGuid = StringUtilities.EscapeStringForSql(edfKey.Substring(edfKey.LastIndexOf(".") + 1))
        sih.TableJoins.Add($"ExtraFieldData edfAssigned{sih.JoinCounter.ToString}", $"edfAssigned{sih.JoinCounter}.id={tablePrimaryKey} and edfAssigned{sih.JoinCounter}.ExtraFieldId =(Select ExtraField.id FROM ExtraField WHERE LTGuid='{edfGuid}')")
        sih.TableJoins.Add($"ExtraFieldData edfDefault{sih.JoinCounter.ToString}", $"edfDefault{sih.JoinCounter}.id=0 and edfDefault{sih.JoinCounter}.ExtraFieldId =(Select ExtraField.id FROM ExtraField WHERE LTGuid='{edfGuid}')")
        ' Example: with JoinCounter at 3 and a Number field, the result is
        ' IFNULL(IFNULL(edfAssigned3.Value,edfDefault3.value),'0').
        Return $"IFNULL(IFNULL(edfAssigned{sih.JoinCounter}.Value,edfDefault{sih.JoinCounter}.value),'{defaultContents}')"
    End Function

    ''' <summary>
    ''' Turns one model comparison into a WHERE fragment. As side effects on sih it may add joins,
    ''' bump JoinCounter and, when allColumns is set, add the compared field to the select list. The
    ''' field expression comes either from a special case below or from the model entry's
    ''' FieldAccess, and the data type of the entry or of the override picks how the value is
    ''' rendered. Unknown keys, comparers and data types throw.
    ''' </summary>
    Private Function ConvertModelOperatorToSql(sih As SqlInformationHolder, evvalinObjectKey As String, lmo As EvvaLinObjectModelInformation.DataTypeComparersEnum, dataKey As String, dataValue As String, ByVal modelInformation As Dictionary(Of String, EvvaLinObjectModelInformation), allColumns As Boolean) As String
        Dim sb As New StringBuilder
        Dim fieldAccess As String = ""
        Dim fieldDescription As String = ""
        Dim informationOverride As EvvaLinObjectModelInformation = Nothing
        ' Roles get a per-call join to ComputerRoleDefinitions for the role whose detection GUID
        ' is dataKey. The join matches when Type is 1, or when the role is currently detected and
        ' Type is not 2. The field is the matched RoleDefinitionId or 0, and the override forces
        ' TypeRole so only HasRole and NotHasRole are accepted.
        If evvalinObjectKey = "Computer.EvvaLin.Roles" Then
            'This is a special case, we need to  find the appropriate roleDefinitionId to use for this query
            'and make sure that the queried role is currently detected
            sih.JoinCounter += 1
            Dim tableName As String = $"ComputerRoleDefinitions crd{sih.JoinCounter}"
            Dim joinWhere As String = $"crd{sih.JoinCounter}.ComputerId=Computers.ComputerId And crd{sih.JoinCounter}.RoleDefinitionId=(Select RoleDefinitionId From RoleDefinitions Where RoleDetectionGuid='{StringUtilities.EscapeStringForSql(dataKey)}') And (crd{sih.JoinCounter}.Type=1 OR (crd{sih.JoinCounter}.CurrentlyDetected=1 and crd{sih.JoinCounter}.Type<>2))"
            sih.TableJoins.Add(tableName, joinWhere)
            fieldAccess = $"IFNULL(crd{sih.JoinCounter}.RoleDefinitionId,0)"
            ' The counter suffix keeps column descriptions distinct when the same role label is
            ' compared twice with allColumns set.
            fieldDescription = $"{dataValue}-{sih.JoinCounter}"
            informationOverride = New EvvaLinObjectModelInformation With {.DataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeRole, .RelatedTable = ""}
        Else
            ' Extra-field keys for computers, clients and locations differ only in the primary key
            ' the value is joined on. The data type comes from the dictionary when the key is
            ' present, TypeText otherwise, and the empty RelatedTable in the override keeps the
            ' related-table join below from running. Dots in the model text become " - " in the
            ' column description.
            If evvalinObjectKey.Contains("Computer.Edf.") Then
                fieldAccess = GetEdfFieldAccess(sih, evvalinObjectKey, "Computers.ComputerId", modelInformation)
                fieldDescription = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).ObjectModelText.Replace(".", " - "), "")
                Dim fieldType = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).DataType, EvvaLinObjectModelInformation.DataTypeEnum.TypeText)
                informationOverride = New EvvaLinObjectModelInformation With {.DataType = fieldType, .RelatedTable = ""}
            ElseIf evvalinObjectKey.Contains("Client.Edf.") Then
                fieldAccess = GetEdfFieldAccess(sih, evvalinObjectKey, "Clients.ClientId", modelInformation)
                fieldDescription = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).ObjectModelText.Replace(".", " - "), "")
                Dim fieldType = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).DataType, EvvaLinObjectModelInformation.DataTypeEnum.TypeText)
                informationOverride = New EvvaLinObjectModelInformation With {.DataType = fieldType, .RelatedTable = ""}
            ElseIf evvalinObjectKey.Contains("Location.Edf.") Then
                fieldAccess = GetEdfFieldAccess(sih, evvalinObjectKey, "Locations.LocationId", modelInformation)
                fieldDescription = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).ObjectModelText.Replace(".", " - "), "")
                Dim fieldType = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).DataType, EvvaLinObjectModelInformation.DataTypeEnum.TypeText)
                informationOverride = New EvvaLinObjectModelInformation With {.DataType = fieldType, .RelatedTable = ""}
            Else
                ' NetworkDevice and Contact keys are tested with two separate Ifs rather than
                ' ElseIf; a key containing both markers ends up with the Contact values, since
                ' that block runs last.
                If evvalinObjectKey.Contains("NetworkDevice.Edf.") Then
                    fieldAccess = GetEdfFieldAccess(sih, evvalinObjectKey, "NetworkDevices.DeviceID", modelInformation)
                    fieldDescription = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).ObjectModelText.Replace(".", " - "), "")
                    Dim fieldType = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).DataType, EvvaLinObjectModelInformation.DataTypeEnum.TypeText)
                    informationOverride = New EvvaLinObjectModelInformation With {.DataType = fieldType, .RelatedTable = ""}
                End If
                If evvalinObjectKey.Contains("Contact.Edf.") Then
                    fieldAccess = GetEdfFieldAccess(sih, evvalinObjectKey, "Contacts.ContactID", modelInformation)
                    fieldDescription = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).ObjectModelText.Replace(".", " - "), "")
                    Dim fieldType = If(modelInformation.ContainsKey(evvalinObjectKey), modelInformation(evvalinObjectKey).DataType, EvvaLinObjectModelInformation.DataTypeEnum.TypeText)
                    informationOverride = New EvvaLinObjectModelInformation With {.DataType = fieldType, .RelatedTable = ""}
                End If
            End If
        End If
        ' The check comes after the special cases, so every key, the role and extra-field keys
        ' included, must still be present in modelInformation; by the time it throws, the special
        ' cases have already added their joins to sih.
        If modelInformation.ContainsKey(evvalinObjectKey) = False Then
            Throw New Exception("Unknown Model key:" & evvalinObjectKey)
        End If
        Dim evvalinInformation As EvvaLinObjectModelInformation = If(informationOverride Is Nothing, modelInformation(evvalinObjectKey), informationOverride)
        ' RelatedTable holds "table|join condition". Only the first two parts are read, and a
        ' table already in TableJoins keeps its earlier condition, so the default joins from
        ' AddDefaultInformation or an earlier comparison take precedence.
        If evvalinInformation.RelatedTable.Length > 0 Then
            Dim joinInfo = evvalinInformation.RelatedTable.Split("|")
            If joinInfo.Count < 2 Then
                Throw New Exception("Invalid related table:" & evvalinInformation.RelatedTable)
            End If
            If sih.TableJoins.ContainsKey(joinInfo(0)) = False Then
                sih.TableJoins.Add(joinInfo(0), joinInfo(1))
            End If
        End If
        ' The special cases have already set fieldAccess; for ordinary keys both the expression
        ' and the column label come from the model entry.
        If fieldAccess.Length = 0 Then
            fieldAccess = evvalinInformation.FieldAccess
            fieldDescription = evvalinInformation.ObjectModelText
        End If
        If String.IsNullOrEmpty(fieldDescription) Then fieldDescription = evvalinInformation.ObjectModelText
        ' Columns are keyed by their SQL expression, so comparing one field several times adds one
        ' column, and the first description wins.
        If allColumns Then
            If sih.DataColumns.ContainsKey(fieldAccess) = False Then
                sih.DataColumns.Add(fieldAccess, fieldDescription)
            End If
        End If
        ' Assignment tests run before the data type switch, so they apply to every type and treat
        ' both NULL and the empty string as unassigned.
        If lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned Then Return $"({fieldAccess} IS NOT NULL AND {fieldAccess}<>'')"
        If lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned Then Return $"({fieldAccess} IS NULL OR {fieldAccess}='')"
        Select Case evvalinInformation.DataType
            ' Boolean fields compare against zero: Equals or IsTrue gives field<>0 and every other
            ' comparer gives field=0, so any nonzero value counts as true.
            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                sb.Append(fieldAccess)
                If lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals OrElse lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue Then
                    sb.Append("<>0")
                Else
                    sb.Append("=0")
                End If
            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                ' Escaped once here, before both the Instr and the operator forms, and then placed
                ' inside single quotes.
                dataValue = $"{StringUtilities.EscapeStringForSql(dataValue)}"
                ' Contains and NotContains use Instr, which gives the 1-based position of the
                ' value or 0 when absent; Exit Select skips the operator switch below.
                If lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains OrElse lmo = EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains Then
                    Select Case lmo
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains
                            sb.AppendFormat("Instr({0},'{1}') > 0", fieldAccess, dataValue)
                        Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains
                            sb.AppendFormat("Instr({0},'{1}') = 0", fieldAccess, dataValue)
                    End Select
                    Exit Select
                End If
                sb.Append(fieldAccess)
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                        sb.Append(" = ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                        sb.Append(" > ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                        sb.Append(" >= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                        sb.Append(" < ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                        sb.Append(" <= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike
                        ' For LIKE, each pair of backslashes in the already escaped value is
                        ' doubled again so it survives LIKE's own escape handling; % and _ in the
                        ' value still act as wildcards.
                        dataValue = dataValue.Replace("\\", "\\\\")
                        sb.Append(" like ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike
                        dataValue = dataValue.Replace("\\", "\\\\")
                        sb.Append(" not like ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                        sb.Append(" <> ")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select
                sb.Append($"'{dataValue}'")


            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
                ' Both sides go through DATE(), so only the calendar day is compared and the time
                ' part of either value is dropped.
                sb.Append($"DATE({fieldAccess})")
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                        sb.Append(" = ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                        sb.Append(" > ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                        sb.Append(" >= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                        sb.Append(" < ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                        sb.Append(" <= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                        sb.Append(" <> ")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select

                sb.Append($"DATE('{StringUtilities.EscapeStringForSql(dataValue)}')")


            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber
                sb.Append(fieldAccess)
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                        sb.Append(" = ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                        sb.Append(" > ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                        sb.Append(" >= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                        sb.Append(" < ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                        sb.Append(" <= ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                        sb.Append(" <> ")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select
                Dim numericValue As Decimal
                ' The number is parsed from dataKey with the invariant culture and written back in
                ' invariant form, so only numeric text reaches the SQL and it is never quoted.
                ' "2.50" is emitted as 2.50 and "1e3" as 1000, while "1,5" fails
                ' NumberStyles.Float and throws.
                If Not Decimal.TryParse(dataKey, NumberStyles.Float, CultureInfo.InvariantCulture, numericValue) Then
                    Throw New Exception("Invalid number:" & dataKey)
                End If
                sb.Append(numericValue.ToString(CultureInfo.InvariantCulture))
            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeRole
                ' fieldAccess here is the IFNULL(...,0) expression from the role special case, so
                ' a computer with no matching join row reads as 0 and fails HasRole.
                sb.Append(fieldAccess)
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole
                        sb.Append(" >0 ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole
                        sb.Append(" =0 ")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select
            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion
                ' The comparison is delegated to the database function LT_CompareVersions, whose
                ' result is tested against zero with the chosen operator; the value is escaped and
                ' passed as quoted text.
                sb.Append($"LT_CompareVersions({fieldAccess},'{StringUtilities.EscapeStringForSql(dataValue)}')")
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                        sb.Append(" = 0")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan
                        sb.Append(" > 0")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual
                        sb.Append(" >= 0")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan
                        sb.Append(" < 0")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual
                        sb.Append(" <= 0")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                        sb.Append(" <> 0")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select

            Case EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality
                ' Equality fields compare against dataKey as escaped, quoted text and accept only
                ' Equals and NotEqual.
                sb.Append(String.Format(fieldAccess))
                Select Case lmo
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals
                        sb.Append(" = ")
                    Case EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual
                        sb.Append(" <> ")
                    Case Else
                        Throw New Exception("Unsupported comparer:" & lmo.ToString)
                End Select
                sb.Append($"'{StringUtilities.EscapeStringForSql(dataKey)}'")
            Case Else
                Throw New Exception("Unsupported data type:" & evvalinInformation.DataType.ToString)
        End Select
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Walks the search tree depth first, appending each node's SQL to sih.WhereStatement in order.
    ''' Comparisons also add joins and columns to sih as they go, so the holder must already carry
    ''' the base table and default joins.
    ''' </summary>
    Private Sub ProcessAbstractSearchNode(asn As AbstractSearch.AbstractSearchNode, sih As SqlInformationHolder, modelInformation As Dictionary(Of String, EvvaLinObjectModelInformation), allColumns As Boolean)
        Dim i As Integer = 0
        ' An empty group writes the always-true 1=1, so for a Not node the negation is dropped
        ' rather than producing NOT (1=1).
        If asn.ChildrenNodes.Count = 0 AndAlso (asn.NodeType = AbstractSearch.SearchType.AndNode OrElse asn.NodeType = AbstractSearch.SearchType.OrNode OrElse asn.NodeType = AbstractSearch.SearchType.NotNode) Then
            sih.WhereStatement.Append("1=1")
            Return
        End If
        Select Case asn.NodeType
            Case AbstractSearch.SearchType.AndNode
                ' Every child gets its own parentheses so a nested OR inside an AND keeps its
                ' grouping, and the separator is written only from the second child on: two
                ' children give ((a) AND (b)).
                sih.WhereStatement.Append("(")
                For Each n In asn.ChildrenNodes
                    If i > 0 Then
                        sih.WhereStatement.Append(" AND ")
                    End If
                    sih.WhereStatement.Append("(")
                    ProcessAbstractSearchNode(n, sih, modelInformation, allColumns)
                    sih.WhereStatement.Append(")")
                    i += 1
                Next
                sih.WhereStatement.Append(")")
            Case AbstractSearch.SearchType.OrNode
                sih.WhereStatement.Append("(")
                For Each n In asn.ChildrenNodes
                    If i > 0 Then
                        sih.WhereStatement.Append(" OR ")
                    End If
                    sih.WhereStatement.Append("(")
                    ProcessAbstractSearchNode(n, sih, modelInformation, allColumns)
                    sih.WhereStatement.Append(")")
                    i += 1
                Next
                sih.WhereStatement.Append(")")
            Case AbstractSearch.SearchType.NotNode
                ' A Not node negates the AND of all its children: NOT ((a) AND (b)).
                sih.WhereStatement.Append("NOT (")
                For Each n In asn.ChildrenNodes
                    If i > 0 Then
                        sih.WhereStatement.Append(" AND ")
                    End If
                    sih.WhereStatement.Append("(")
                    ProcessAbstractSearchNode(n, sih, modelInformation, allColumns)
                    sih.WhereStatement.Append(")")
                    i += 1
                Next
                sih.WhereStatement.Append(")")
            Case AbstractSearch.SearchType.ComparisonNode
                ' ComparisonOperator takes priority over EvvaLinModeOperator; when both are
                ' Nothing nothing is appended and the parent's parentheses stay empty.
                If asn.ComparisonOperator IsNot Nothing Then
                    sih.WhereStatement.Append(ConvertComparisonToSql(sih, asn.EvvaLinObjectKey, CType(asn.ComparisonOperator, EvvaLinComparer.Comparers), asn.DataKey, modelInformation, allColumns))
                ElseIf asn.EvvaLinModeOperator IsNot Nothing Then
                    ' Unlike the simple comparer path, DataKey and DataValue are passed separately
                    ' here, so numbers, equality fields and role lookups read DataKey while text,
                    ' date and version comparisons read DataValue.
                    sih.WhereStatement.Append(ConvertModelOperatorToSql(sih, asn.EvvaLinObjectKey, CType(asn.EvvaLinModeOperator, EvvaLinObjectModelInformation.DataTypeComparersEnum), asn.DataKey, asn.DataValue, modelInformation, allColumns))
                End If
            Case AbstractSearch.SearchType.AnyMeetsNode
                Dim tableName As String = ""
                Dim tableSelector As String = ""
                ' The collection's table and link condition come from the first model entry, in
                ' dictionary enumeration order, whose CollectionNodes equals this node's key; its
                ' RelatedTable must split into at least two parts.
                For Each key In modelInformation.Keys
                    If modelInformation(key).CollectionNodes = asn.EvvaLinObjectKey Then
                        Dim joinInfo = modelInformation(key).RelatedTable.Split("|")
                        If joinInfo.Count > 1 Then
                            tableName = joinInfo(0)
                            tableSelector = joinInfo(1)
                        End If
                        Exit For
                    End If
                Next
                ' Thrown both when no entry names this collection and when the matching entry's
                ' RelatedTable has no "|".
                If tableName.Length < 1 OrElse tableSelector.Length < 1 Then
                    Throw New Exception("Invalid table specifications")
                End If
                ' A separate holder keeps joins made by the children inside the subquery instead
                ' of the outer FROM. Its columns are not copied to sih, so fields compared inside
                ' this node never become select columns.
                Dim subSearch As New SqlInformationHolder
                For Each n In asn.ChildrenNodes
                    ' Each child is prefixed with " AND " and not wrapped in parentheses, giving
                    ' "WHERE selector AND c1 AND c2".
                    subSearch.WhereStatement.Append(" AND ")
                    ProcessAbstractSearchNode(n, subSearch, modelInformation, allColumns)
                Next
                ' Joins on the collection table itself are dropped, since that table is already
                ' the FROM of the subquery.
                Dim subJoins = String.Concat(subSearch.TableJoins.Where(Function(j) j.Key <> tableName).Select(Function(j) $" LEFT JOIN {j.Key} ON ({j.Value})"))
                ' Example: a table T with selector S and one child C gives ((SELECT COUNT(*) FROM
                ' T WHERE S  AND C)>0), true when at least one related row meets every child.
                sih.WhereStatement.Append($"((SELECT COUNT(*) FROM {tableName}{subJoins} WHERE {tableSelector} {subSearch.WhereStatement})")
                If asn.NodeType = AbstractSearch.SearchType.AnyMeetsNode Then
                    sih.WhereStatement.Append(">0")
                End If
                sih.WhereStatement.Append(")")
            Case Else
                Throw New Exception("Unsupported")
        End Select
    End Sub
    ''' <summary>
    ''' Convenience overload with allColumns off, so only the defaults from AddDefaultInformation
    ''' are selected.
    ''' </summary>
    Public Function ConvertAbstractSearchToSql(targetType As Integer, searchDefinition As AbstractSearch) As String
        Return ConvertAbstractSearchToSql(targetType, searchDefinition, False, False)
    End Function
    ''' <summary>
    ''' Builds a complete SELECT for one target type: seed the holder, fetch the target repository's
    ''' model lookup, convert the tree into WHERE text, then assemble columns, FROM, joins and
    ''' WHERE.
    ''' </summary>
    Public Function ConvertAbstractSearchToSql(targetType As Integer, searchDefinition As AbstractSearch, allColumns As Boolean, Optional addDefaultColumns As Boolean = False) As String
        Dim sih As New SqlInformationHolder
        Dim olInformation As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        'Need to add in the System Diagnostic elements first
        sih.AddDefaultInformation(targetType)
        ' The accessors are cast to their concrete repository classes because
        ' GetObjectModelLookupInformation is called on the concrete type rather than the
        ' interface.
        Select Case targetType
            Case Enums.AbstractSearchTargets.Computer
                olInformation = CType(Computer(), ManagedSqlComputerRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.NetworkDevice
                olInformation = CType(NetworkDevices(), ManagedSqlNetworkDeviceRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.Contact
                olInformation = CType(Contacts(), ManagedSqlContactRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.MobileDevice
                olInformation = CType(MobileDevices(), ManagedSqlMobileDeviceRepository).GetObjectModelLookupInformation(False)
            Case Else
                Throw New NotImplementedException($"Unknown target type: {targetType}")
        End Select
        If olInformation IsNot Nothing Then
            ProcessAbstractSearchNode(searchDefinition.RootNode, sih, olInformation, allColumns)
        End If
        Dim sb As New StringBuilder
        Dim firstRun As Boolean = True
        sb.AppendLine("SELECT ")
        ' Each column is written as "expression as `label`", with backticks in the label doubled
        ' so a label such as a`b becomes `a``b` and cannot end the quoted identifier early.
        For Each dc In sih.DataColumns.Keys
            If firstRun = False Then
                sb.AppendLine(",")
            End If
            firstRun = False
            sb.Append($"   {dc} as `{sih.DataColumns(dc).Replace("`", "``")}`")
        Next
        sb.AppendLine("")
        sb.AppendLine($"FROM {sih.BaseTableName} ")
        ' Joins are emitted as LEFT JOINs so rows without a related record stay in the result; the
        ' missing side reads as NULL, which the IFNULL wrappers above turn into defaults.
        For Each jt In sih.TableJoins.Keys
            sb.AppendLine($"LEFT JOIN {jt} ON ({sih.TableJoins(jt)})")
        Next
        ' The WHERE keyword is written only when the tree walk produced text.
        If sih.WhereStatement.Length > 0 Then
            sb.AppendLine(" WHERE ")
            sb.AppendLine(sih.WhereStatement.ToString)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same seeding and tree walk as ConvertAbstractSearchToSql, but returns the holder unassembled
    ''' so a caller can build its own SELECT from DataColumns, SQLBody and WhereStatement.
    ''' </summary>
    Public Function ConvertAbstractSearchToSqlInformationHolder(targetType As Integer, searchDefinition As AbstractSearch, allColumns As Boolean, Optional addDefaultColumns As Boolean = False) As SqlInformationHolder
        Dim sih As New SqlInformationHolder
        Dim olInformation As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        'Need to add in the System Diagnostic elements first
        sih.AddDefaultInformation(targetType)
        Select Case targetType
            Case Enums.AbstractSearchTargets.Computer
                olInformation = CType(Computer(), ManagedSqlComputerRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.NetworkDevice
                olInformation = CType(NetworkDevices(), ManagedSqlNetworkDeviceRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.Contact
                olInformation = CType(Contacts(), ManagedSqlContactRepository).GetObjectModelLookupInformation(False)
            Case Enums.AbstractSearchTargets.MobileDevice
                olInformation = CType(MobileDevices(), ManagedSqlMobileDeviceRepository).GetObjectModelLookupInformation(False)
            Case Else
                Throw New NotImplementedException($"Unknown target type: {targetType}")
        End Select
        If olInformation IsNot Nothing Then
            ProcessAbstractSearchNode(searchDefinition.RootNode, sih, olInformation, allColumns)
        End If
        Return sih
    End Function

    ''' <summary>
    ''' Accumulates the pieces of one query while a search tree is converted: base table, joins
    ''' keyed by table expression (alias included) with their ON conditions, select columns keyed by
    ''' SQL expression with their labels, the WHERE text, and the counter that makes join aliases
    ''' unique.
    ''' </summary>
    Public Class SqlInformationHolder
        Public Property BaseTableName As String
        Public Property WhereStatement As New StringBuilder
        Public Property TableJoins As New Dictionary(Of String, String)
        Public Property DataColumns As New Dictionary(Of String, String)
        Public Property JoinCounter As Integer = 0
        ''' <summary>
        ''' The FROM clause with every join, formatted as in ConvertAbstractSearchToSql, without
        ''' SELECT or WHERE.
        ''' </summary>
        Public ReadOnly Property SQLBody As String
            Get
                Dim sb As New StringBuilder
                sb.AppendLine($"FROM {BaseTableName} ")
                For Each jt In TableJoins.Keys
                    sb.AppendLine($"LEFT JOIN {jt} ON ({TableJoins(jt)})")
                Next
                Return sb.ToString
            End Get
        End Property

        ''' <summary>
        ''' Lowercases the expression before using it as the key; a repeated expression is ignored
        ''' and keeps its first label.
        ''' </summary>
        Public Sub AddDataColumn(columnQuery As String, columnName As String)
            columnQuery = columnQuery.ToLower
            If DataColumns.ContainsKey(columnQuery) = False Then
                DataColumns.Add(columnQuery, columnName)
            End If
        End Sub

        ''' <summary>
        ''' Sets the base table, core joins and identifying columns for a target, and must run once
        ''' per holder before the tree is processed. Joins use Dictionary.Add, so a second call on
        ''' the same holder throws on a duplicate key, and model related tables with these keys are
        ''' later skipped rather than added twice.
        ''' </summary>
        Public Sub AddDefaultInformation(targetType As Integer)
            Select Case targetType
                Case Enums.AbstractSearchTargets.Computer
                    AddDataColumn("Computers.ComputerId", "Computer Id")
                    BaseTableName = "Computers"
                    TableJoins.Add("inv_operatingsystem", "Computers.ComputerId=inv_operatingsystem.ComputerId")
                    TableJoins.Add("Clients", "Computers.ClientId=Clients.ClientId")
                    TableJoins.Add("Locations", "Computers.LocationId=Locations.LocationID")
                    AddDataColumn("Computers.Name", "Computer Name")
                    AddDataColumn("Clients.Name", "Client Name")
                    AddDataColumn("Computers.Domain", "Computer Domain")
                    AddDataColumn("Computers.UserName", "Computer User")
                Case Enums.AbstractSearchTargets.NetworkDevice
                    AddDataColumn("NetworkDevices.DeviceId", "Network Device Id")
                    BaseTableName = "NetworkDevices"
                    TableJoins.Add("Locations", "NetworkDevices.LocationId=Locations.LocationID")
                    ' Network devices reach their client through the location, so this condition
                    ' refers to the Locations join added just before it.
                    TableJoins.Add("Clients", "Clients.ClientId=Locations.ClientId")
                    TableJoins.Add("LookupDeviceCode", "LookupDeviceCode.DeviceCode = NetworkDevices.DeviceType")
                    AddDataColumn("NetworkDevices.Name", "Device Name")
                    AddDataColumn("Clients.Name", "Client Name")
                Case Enums.AbstractSearchTargets.Contact
                    AddDataColumn("Contacts.ContactId", "Contact Id")
                    BaseTableName = "Contacts"
                    TableJoins.Add("Clients", "Clients.ClientId=Contacts.ClientId")
                    TableJoins.Add("Locations", "Locations.LocationId=Contacts.LocationID")
                    AddDataColumn("Contacts.FirstName", "First Name")
                    AddDataColumn("Contacts.LastName", "Last Name")
                Case Enums.AbstractSearchTargets.MobileDevice
                    AddDataColumn("MobileDevices.MobileId", "Mobile Device Id")
                    BaseTableName = "MobileDevices"
                    TableJoins.Add("MobileDeviceInfo", "MobileDevices.MobileId=MobileDeviceInfo.MobileId")
                    TableJoins.Add("Clients", "MobileDevices.ClientId=Clients.ClientId")
                    TableJoins.Add("Locations", "MobileDevices.LocationId=Locations.LocationId")
                    AddDataColumn("MobileDeviceInfo.DeviceName", "Mobile Device Name")
                    AddDataColumn("Clients.Name", "Client Name")
                Case Else
                    Throw New NotImplementedException($"Unknown target type: {targetType}")
            End Select
        End Sub
    End Class
End Class
