' Maps retired-asset records between IManagedRetiredAsset objects and the RetiredAssets table,
' using SqlHelper to build the SQL text and the injected IManagedSqlRepository to run it. Create
' and Update both fill a helper with the same column values through AddQuickSetData, then add a
' WHERE clause when needed and hand the built statement to the repository. The three filtered
' reads each format a single "column = number" condition, select the same column list, and copy
' each non-null column of every returned row onto a new ManagedRetiredAsset. GetByComputerId keeps
' only the first matching row and returns Nothing when the query yields no data. Instances hold no
' mutable state beyond the two references set in the constructor, so calls can come in any order.
Imports VelbeNor.Interfaces

''' <summary>
''' Implements IManagedRetiredAssetRepository over SQL. Every read builds its own statement and
''' DataSet, and every write builds its own SqlHelper, so no query state carries over from one call
''' to the next.
''' </summary>
Public Class ManagedSqlRetiredAssetRepository
    Implements IManagedRetiredAssetRepository
#Region " Private Members "
    ''' <summary>
    ''' Executes every statement this class builds. It is set once in the constructor and never
    ''' replaced, so all operations on one instance go through the same repository.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Stores the two dependencies as given, with no null check. A Nothing sqlRepository is not
    ''' caught here; it surfaces as a NullReferenceException on the first Create, Delete, Update or
    ''' read, because each of those calls through _sqlRepository.
    ''' </summary>
    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        Me._sqlRepository = sqlRepository
        Me._context = context
    End Sub
#End Region

#Region " IManagedRetiredAssetRepository Implementation "
    ''' <summary>
    ''' Inserts the asset and writes the value returned by the repository back into retiredAsset.ID,
    ''' so the caller's object is changed as a side effect. The same number is also returned, which
    ''' lets callers either read the property or use the result.
    ''' </summary>
    Public Function Create(retiredAsset As IManagedRetiredAsset) As Integer Implements IManagedRetiredAssetRepository.Create
        ' A fresh helper per call keeps the set-column list from a previous insert out of this
        ' statement. The helper is bound to the RetiredAssets table here, and the insert text is
        ' later built from that binding.
        Dim helper As New SqlHelper(SqlHelper.Tables.RetiredAssets)

        ' Loads every column value that AddQuickSetData covers into the helper. ID is not among
        ' them, so the insert never carries the caller's ID; the stored ID comes back from the
        ' repository on the next line instead.
        AddQuickSetData(helper, retiredAsset)

        ' Builds the insert text with both flags False and runs it through
        ' ExecuteInsertGetIdentifier. The returned integer overwrites whatever ID the object held
        ' before, so an object reused for a second Create gets the new value.
        retiredAsset.ID = Me._sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))

        ' Returns the property just assigned rather than the call result directly. That matches
        ' only as long as the ID setter stores the value unchanged.
        Return retiredAsset.ID
    End Function

    ''' <summary>
    ''' Builds a delete for RetiredAssets filtered on the asset's ComputerId, not on its ID. Every
    ''' row sharing that computer id matches the filter. The result is whatever
    ''' ExecuteInsertGetIdentifier returns for the delete text.
    ''' </summary>
    Public Function Delete(retiredAsset As IManagedRetiredAsset) As Integer Implements IManagedRetiredAssetRepository.Delete
        Dim helper As New SqlHelper(SqlHelper.Tables.RetiredAssets)

        ' The filter key comes from SqlHelper.Columns.Computers, while the table is RetiredAssets.
        ' The value is typed SqlInteger, so the helper is told to treat ComputerId as a number
        ' rather than quoted text.
        helper.AddQuickWhereData(SqlHelper.Columns.Computers.ComputerID,
                                 retiredAsset.ComputerId,
                                 SqlHelper.ColumnTypes.SqlInteger)

        ' Passes False to BuildQuickDeleteSqlStatment and sends the text through the same execute
        ' call that Create and Update use.
        Return Me._sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Reads every row of RetiredAssets with an empty filter string and maps each row to a new
    ''' ManagedRetiredAsset. When the query gives no populated DataSet, the result is an empty list,
    ''' never Nothing.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedRetiredAsset) Implements IManagedRetiredAssetRepository.GetAll
        ' Created before the query so that every path, including the not-populated one, returns a
        ' list object.
        Dim collection As New List(Of IManagedRetiredAsset)
        ' The empty initial value is replaced on the next statement.
        Dim sSQL As String = ""

        ' An empty search criteria string is passed as the filter, so no WHERE condition is meant
        ' to limit the rows. The column list is the same one used by the three filtered reads, so
        ' a column added to the mapping below has to be added to all four lists and to the four
        ' mapping blocks.
        sSQL = SqlHelper.BuildSelectStatement(SqlHelper.Tables.RetiredAssets,
                                              "",
                                              {SqlHelper.Columns.RetiredAssets.Assetdate,
                                               SqlHelper.Columns.RetiredAssets.AssetTag,
                                               SqlHelper.Columns.RetiredAssets.BiosFlash,
                                               SqlHelper.Columns.RetiredAssets.BiosMFG,
                                               SqlHelper.Columns.RetiredAssets.BiosName,
                                               SqlHelper.Columns.RetiredAssets.BiosVer,
                                               SqlHelper.Columns.RetiredAssets.ClientID,
                                               SqlHelper.Columns.RetiredAssets.Comment,
                                               SqlHelper.Columns.RetiredAssets.ComputerID,
                                               SqlHelper.Columns.RetiredAssets.DNSInfo,
                                               SqlHelper.Columns.RetiredAssets.ID,
                                               SqlHelper.Columns.RetiredAssets.LocalAddress,
                                               SqlHelper.Columns.RetiredAssets.LocationID,
                                               SqlHelper.Columns.RetiredAssets.Memory,
                                               SqlHelper.Columns.RetiredAssets.Modems,
                                               SqlHelper.Columns.RetiredAssets.Name,
                                               SqlHelper.Columns.RetiredAssets.Nic,
                                               SqlHelper.Columns.RetiredAssets.OS,
                                               SqlHelper.Columns.RetiredAssets.Parallel,
                                               SqlHelper.Columns.RetiredAssets.Password,
                                               SqlHelper.Columns.RetiredAssets.Processors,
                                               SqlHelper.Columns.RetiredAssets.RetireComments,
                                               SqlHelper.Columns.RetiredAssets.RetiredDate,
                                               SqlHelper.Columns.RetiredAssets.RouterAddress,
                                               SqlHelper.Columns.RetiredAssets.SCSI,
                                               SqlHelper.Columns.RetiredAssets.Serial,
                                               SqlHelper.Columns.RetiredAssets.Sound,
                                               SqlHelper.Columns.RetiredAssets.Tape,
                                               SqlHelper.Columns.RetiredAssets.USB,
                                               SqlHelper.Columns.RetiredAssets.Version,
                                               SqlHelper.Columns.RetiredAssets.Video,
                                               SqlHelper.Columns.RetiredAssets.WinDir})

        ' The Using block disposes the DataSet when the method leaves the block, whether by the
        ' normal return or by an exception thrown while a row is being converted.
        Using ds = Me._sqlRepository.RetrieveDataSet(sSQL)
            ' Guards the Tables(0) access below. When the check fails, the loop is skipped and the
            ' empty list is returned.
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' Rows are handled in the order the DataSet holds them. The list keeps that order
                ' because each asset is appended as soon as its row is mapped.
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' A new object per row. Columns that are DBNull are skipped, so those
                    ' properties keep the defaults ManagedRetiredAsset gives them rather than
                    ' being cleared.
                    Dim retiredAsset As New ManagedRetiredAsset

                    ' The date goes through its string form and back via CDate. VB's CDate parses
                    ' with the current culture, so the round trip depends on the process culture.
                    ' DateTime.ToString with no format drops fractional seconds, so a stored
                    ' 10:15:30.750 comes back as 10:15:30.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Assetdate) Then retiredAsset.AssetDate = CDate(dr(SqlHelper.Columns.RetiredAssets.Assetdate).ToString)
                    ' Non-date columns are assigned straight from the row's Object value. The
                    ' conversion to the property's type happens at run time, so a value that
                    ' cannot convert throws here and ends the whole read.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.AssetTag) Then retiredAsset.AssetTag = dr(SqlHelper.Columns.RetiredAssets.AssetTag)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosFlash) Then retiredAsset.BiosFlash = dr(SqlHelper.Columns.RetiredAssets.BiosFlash)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosMFG) Then retiredAsset.BiosMFG = dr(SqlHelper.Columns.RetiredAssets.BiosMFG)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosName) Then retiredAsset.BiosName = dr(SqlHelper.Columns.RetiredAssets.BiosName)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosVer) Then retiredAsset.BiosVer = dr(SqlHelper.Columns.RetiredAssets.BiosVer)
                    ' ClientID is assigned without a string step, so whatever numeric type the
                    ' column holds is converted directly to the property's type.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ClientID) Then retiredAsset.ClientId = dr(SqlHelper.Columns.RetiredAssets.ClientID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Comment) Then retiredAsset.Comment = dr(SqlHelper.Columns.RetiredAssets.Comment)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ComputerID) Then retiredAsset.ComputerId = dr(SqlHelper.Columns.RetiredAssets.ComputerID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.DNSInfo) Then retiredAsset.DNSInfo = dr(SqlHelper.Columns.RetiredAssets.DNSInfo)
                    ' The row's ID is read back here. It is the value Update later uses in its
                    ' WHERE clause, so an asset loaded with a DBNull ID keeps the default ID and
                    ' updates against that default.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ID) Then retiredAsset.ID = dr(SqlHelper.Columns.RetiredAssets.ID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocalAddress) Then retiredAsset.LocalAddress = dr(SqlHelper.Columns.RetiredAssets.LocalAddress)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocationID) Then retiredAsset.LocationId = dr(SqlHelper.Columns.RetiredAssets.LocationID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Memory) Then retiredAsset.Memory = dr(SqlHelper.Columns.RetiredAssets.Memory)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Modems) Then retiredAsset.Modems = dr(SqlHelper.Columns.RetiredAssets.Modems)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Name) Then retiredAsset.Name = dr(SqlHelper.Columns.RetiredAssets.Name)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Nic) Then retiredAsset.Nic = dr(SqlHelper.Columns.RetiredAssets.Nic)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.OS) Then retiredAsset.OS = dr(SqlHelper.Columns.RetiredAssets.OS)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Parallel) Then retiredAsset.Parallel = dr(SqlHelper.Columns.RetiredAssets.Parallel)
                    ' Password is read back here on every load, but AddQuickSetData never writes
                    ' it. A value changed on the object does not reach the table through Create or
                    ' Update.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Password) Then retiredAsset.Password = dr(SqlHelper.Columns.RetiredAssets.Password)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Processors) Then retiredAsset.Processors = dr(SqlHelper.Columns.RetiredAssets.Processors)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetireComments) Then retiredAsset.RetireComments = dr(SqlHelper.Columns.RetiredAssets.RetireComments)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetiredDate) Then retiredAsset.RetiredDate = CDate(dr(SqlHelper.Columns.RetiredAssets.RetiredDate).ToString)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RouterAddress) Then retiredAsset.RouterAddress = dr(SqlHelper.Columns.RetiredAssets.RouterAddress)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.SCSI) Then retiredAsset.SCSI = dr(SqlHelper.Columns.RetiredAssets.SCSI)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Serial) Then retiredAsset.Serial = dr(SqlHelper.Columns.RetiredAssets.Serial)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Sound) Then retiredAsset.Sound = dr(SqlHelper.Columns.RetiredAssets.Sound)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Tape) Then retiredAsset.Tape = dr(SqlHelper.Columns.RetiredAssets.Tape)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.USB) Then retiredAsset.USB = dr(SqlHelper.Columns.RetiredAssets.USB)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Version) Then retiredAsset.Version = dr(SqlHelper.Columns.RetiredAssets.Version)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Video) Then retiredAsset.Video = dr(SqlHelper.Columns.RetiredAssets.Video)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.WinDir) Then retiredAsset.WinDir = dr(SqlHelper.Columns.RetiredAssets.WinDir)

                    ' The object is added only after every column has been copied. A conversion
                    ' error on any column therefore leaves no partly filled asset in the list,
                    ' because the exception leaves the method.
                    collection.Add(retiredAsset)
                Next
            End If
        End Using

        ' The list may hold zero or more assets. Callers can count it or loop over it without a
        ' null check.
        Return collection
    End Function

    ''' <summary>
    ''' Writes every column covered by AddQuickSetData onto the row whose ID equals entity.ID. The
    ''' return value comes from ExecuteInsertGetIdentifier, the same call Create uses. With no
    ''' matching ID, the statement still runs and no row is changed.
    ''' </summary>
    Public Function Update(entity As IManagedRetiredAsset) As Integer Implements IManagedRetiredAssetRepository.Update
        Dim helper As New SqlHelper(SqlHelper.Tables.RetiredAssets)
        ' Uses the same set-column list as Create, so the two operations always write the same
        ' columns. ID and Password are not among them, so an update never changes either one.
        AddQuickSetData(helper, entity)
        ' The WHERE value is typed SqlInteger, while the set values are all typed SqlText. The key
        ' is therefore written as a number even though the same kind of id columns go in as text
        ' in the SET part.
        helper.AddQuickWhereData(SqlHelper.Columns.RetiredAssets.ID, entity.ID, SqlHelper.ColumnTypes.SqlInteger)

        ' BuildQuickUpdateSqlStatment is called after both the set and where data are loaded. The
        ' helper needs both to produce an update limited to one ID.
        Return Me._sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function
#End Region

#Region " IManagedRetiredAssetGetByClientId Implementation "
    ''' <summary>
    ''' Returns every retired asset whose ClientID equals clientId, mapped exactly as GetAll maps
    ''' rows. An id with no rows gives an empty list.
    ''' </summary>
    Public Function GetByClientId(clientId As Integer) As IList(Of IManagedRetiredAsset) Implements IManagedRetiredAssetRepository.GetByClientId
        Dim collection As New List(Of IManagedRetiredAsset)
        ' The integer is formatted straight into the condition text. For clientId 42 the condition
        ' is the ClientID column name followed by " = 42"; for -5 it ends in " = -5". Because the
        ' parameter is an Integer, only digits and an optional minus sign can reach the SQL text.
        Dim searchCriteria As String = String.Format("{0} = {1}",
                                             SqlHelper.Columns.RetiredAssets.ClientID,
                                             clientId)
        ' Same column list as GetAll. Only the criteria string differs, and it is handed to
        ' BuildSelectStatement to form the filter.
        Dim sSQL As String = SqlHelper.BuildSelectStatement(SqlHelper.Tables.RetiredAssets,
                                              searchCriteria,
                                              {SqlHelper.Columns.RetiredAssets.Assetdate,
                                               SqlHelper.Columns.RetiredAssets.AssetTag,
                                               SqlHelper.Columns.RetiredAssets.BiosFlash,
                                               SqlHelper.Columns.RetiredAssets.BiosMFG,
                                               SqlHelper.Columns.RetiredAssets.BiosName,
                                               SqlHelper.Columns.RetiredAssets.BiosVer,
                                               SqlHelper.Columns.RetiredAssets.ClientID,
                                               SqlHelper.Columns.RetiredAssets.Comment,
                                               SqlHelper.Columns.RetiredAssets.ComputerID,
                                               SqlHelper.Columns.RetiredAssets.DNSInfo,
                                               SqlHelper.Columns.RetiredAssets.ID,
                                               SqlHelper.Columns.RetiredAssets.LocalAddress,
                                               SqlHelper.Columns.RetiredAssets.LocationID,
                                               SqlHelper.Columns.RetiredAssets.Memory,
                                               SqlHelper.Columns.RetiredAssets.Modems,
                                               SqlHelper.Columns.RetiredAssets.Name,
                                               SqlHelper.Columns.RetiredAssets.Nic,
                                               SqlHelper.Columns.RetiredAssets.OS,
                                               SqlHelper.Columns.RetiredAssets.Parallel,
                                               SqlHelper.Columns.RetiredAssets.Password,
                                               SqlHelper.Columns.RetiredAssets.Processors,
                                               SqlHelper.Columns.RetiredAssets.RetireComments,
                                               SqlHelper.Columns.RetiredAssets.RetiredDate,
                                               SqlHelper.Columns.RetiredAssets.RouterAddress,
                                               SqlHelper.Columns.RetiredAssets.SCSI,
                                               SqlHelper.Columns.RetiredAssets.Serial,
                                               SqlHelper.Columns.RetiredAssets.Sound,
                                               SqlHelper.Columns.RetiredAssets.Tape,
                                               SqlHelper.Columns.RetiredAssets.USB,
                                               SqlHelper.Columns.RetiredAssets.Version,
                                               SqlHelper.Columns.RetiredAssets.Video,
                                               SqlHelper.Columns.RetiredAssets.WinDir})

        ' The DataSet is disposed when the block ends, after every row has been copied into plain
        ' objects. The returned assets do not depend on it.
        Using ds = Me._sqlRepository.RetrieveDataSet(sSQL)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim retiredAsset As New ManagedRetiredAsset

                    ' Same culture-dependent date round trip as in GetAll. A date string the
                    ' current culture cannot parse throws InvalidCastException and ends the whole
                    ' call.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Assetdate) Then retiredAsset.AssetDate = CDate(dr(SqlHelper.Columns.RetiredAssets.Assetdate).ToString)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.AssetTag) Then retiredAsset.AssetTag = dr(SqlHelper.Columns.RetiredAssets.AssetTag)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosFlash) Then retiredAsset.BiosFlash = dr(SqlHelper.Columns.RetiredAssets.BiosFlash)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosMFG) Then retiredAsset.BiosMFG = dr(SqlHelper.Columns.RetiredAssets.BiosMFG)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosName) Then retiredAsset.BiosName = dr(SqlHelper.Columns.RetiredAssets.BiosName)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosVer) Then retiredAsset.BiosVer = dr(SqlHelper.Columns.RetiredAssets.BiosVer)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ClientID) Then retiredAsset.ClientId = dr(SqlHelper.Columns.RetiredAssets.ClientID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Comment) Then retiredAsset.Comment = dr(SqlHelper.Columns.RetiredAssets.Comment)
                    ' ComputerId is copied so that an asset from this list can be passed straight
                    ' to Delete, which filters on this value.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ComputerID) Then retiredAsset.ComputerId = dr(SqlHelper.Columns.RetiredAssets.ComputerID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.DNSInfo) Then retiredAsset.DNSInfo = dr(SqlHelper.Columns.RetiredAssets.DNSInfo)
                    ' ID is copied so that an asset from this list can be passed straight to
                    ' Update.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ID) Then retiredAsset.ID = dr(SqlHelper.Columns.RetiredAssets.ID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocalAddress) Then retiredAsset.LocalAddress = dr(SqlHelper.Columns.RetiredAssets.LocalAddress)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocationID) Then retiredAsset.LocationId = dr(SqlHelper.Columns.RetiredAssets.LocationID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Memory) Then retiredAsset.Memory = dr(SqlHelper.Columns.RetiredAssets.Memory)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Modems) Then retiredAsset.Modems = dr(SqlHelper.Columns.RetiredAssets.Modems)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Name) Then retiredAsset.Name = dr(SqlHelper.Columns.RetiredAssets.Name)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Nic) Then retiredAsset.Nic = dr(SqlHelper.Columns.RetiredAssets.Nic)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.OS) Then retiredAsset.OS = dr(SqlHelper.Columns.RetiredAssets.OS)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Parallel) Then retiredAsset.Parallel = dr(SqlHelper.Columns.RetiredAssets.Parallel)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Password) Then retiredAsset.Password = dr(SqlHelper.Columns.RetiredAssets.Password)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Processors) Then retiredAsset.Processors = dr(SqlHelper.Columns.RetiredAssets.Processors)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetireComments) Then retiredAsset.RetireComments = dr(SqlHelper.Columns.RetiredAssets.RetireComments)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetiredDate) Then retiredAsset.RetiredDate = CDate(dr(SqlHelper.Columns.RetiredAssets.RetiredDate).ToString)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RouterAddress) Then retiredAsset.RouterAddress = dr(SqlHelper.Columns.RetiredAssets.RouterAddress)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.SCSI) Then retiredAsset.SCSI = dr(SqlHelper.Columns.RetiredAssets.SCSI)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Serial) Then retiredAsset.Serial = dr(SqlHelper.Columns.RetiredAssets.Serial)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Sound) Then retiredAsset.Sound = dr(SqlHelper.Columns.RetiredAssets.Sound)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Tape) Then retiredAsset.Tape = dr(SqlHelper.Columns.RetiredAssets.Tape)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.USB) Then retiredAsset.USB = dr(SqlHelper.Columns.RetiredAssets.USB)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Version) Then retiredAsset.Version = dr(SqlHelper.Columns.RetiredAssets.Version)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Video) Then retiredAsset.Video = dr(SqlHelper.Columns.RetiredAssets.Video)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.WinDir) Then retiredAsset.WinDir = dr(SqlHelper.Columns.RetiredAssets.WinDir)

                    ' Each mapped asset is appended, one per returned row.
                    collection.Add(retiredAsset)
                Next
            End If
        End Using

        ' Returns zero or more assets for the client, never Nothing.
        Return collection
    End Function

#End Region

#Region " IManagedRetiredAssetGetByComputerId Implementation "
    ''' <summary>
    ''' Looks up retired assets by computer id and returns at most one. It gives the first row of
    ''' the result as an asset, or Nothing when the query produced no populated data. Further rows
    ''' with the same computer id are read by the query but not mapped.
    ''' </summary>
    Public Function GetByComputerId(computerId As Integer) As IManagedRetiredAsset Implements IManagedRetiredAssetRepository.GetByComputerId
        ' Built before the query. On the no-data path it is never returned, and the method returns
        ' Nothing instead.
        Dim retiredAsset As New ManagedRetiredAsset
        ' Same formatting as the other lookups. For computerId 7 the condition is the ComputerID
        ' column name followed by " = 7".
        Dim searchCriteria As String = String.Format("{0} = {1}",
                                             SqlHelper.Columns.RetiredAssets.ComputerID,
                                             computerId)
        ' Same column list as GetAll, so the single row returned has the same fields as a list
        ' entry.
        Dim sSQL As String = SqlHelper.BuildSelectStatement(SqlHelper.Tables.RetiredAssets,
                                              searchCriteria,
                                              {SqlHelper.Columns.RetiredAssets.Assetdate,
                                               SqlHelper.Columns.RetiredAssets.AssetTag,
                                               SqlHelper.Columns.RetiredAssets.BiosFlash,
                                               SqlHelper.Columns.RetiredAssets.BiosMFG,
                                               SqlHelper.Columns.RetiredAssets.BiosName,
                                               SqlHelper.Columns.RetiredAssets.BiosVer,
                                               SqlHelper.Columns.RetiredAssets.ClientID,
                                               SqlHelper.Columns.RetiredAssets.Comment,
                                               SqlHelper.Columns.RetiredAssets.ComputerID,
                                               SqlHelper.Columns.RetiredAssets.DNSInfo,
                                               SqlHelper.Columns.RetiredAssets.ID,
                                               SqlHelper.Columns.RetiredAssets.LocalAddress,
                                               SqlHelper.Columns.RetiredAssets.LocationID,
                                               SqlHelper.Columns.RetiredAssets.Memory,
                                               SqlHelper.Columns.RetiredAssets.Modems,
                                               SqlHelper.Columns.RetiredAssets.Name,
                                               SqlHelper.Columns.RetiredAssets.Nic,
                                               SqlHelper.Columns.RetiredAssets.OS,
                                               SqlHelper.Columns.RetiredAssets.Parallel,
                                               SqlHelper.Columns.RetiredAssets.Password,
                                               SqlHelper.Columns.RetiredAssets.Processors,
                                               SqlHelper.Columns.RetiredAssets.RetireComments,
                                               SqlHelper.Columns.RetiredAssets.RetiredDate,
                                               SqlHelper.Columns.RetiredAssets.RouterAddress,
                                               SqlHelper.Columns.RetiredAssets.SCSI,
                                               SqlHelper.Columns.RetiredAssets.Serial,
                                               SqlHelper.Columns.RetiredAssets.Sound,
                                               SqlHelper.Columns.RetiredAssets.Tape,
                                               SqlHelper.Columns.RetiredAssets.USB,
                                               SqlHelper.Columns.RetiredAssets.Version,
                                               SqlHelper.Columns.RetiredAssets.Video,
                                               SqlHelper.Columns.RetiredAssets.WinDir})

        ' Disposed on either exit. The early Return inside the block still runs the Using cleanup
        ' before the asset reaches the caller.
        Using ds = Me._sqlRepository.RetrieveDataSet(sSQL)
            ' Decides between the two results: a mapped asset when true, Nothing when false.
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' Rows(0) assumes the populated check means the first table has at least one row.
                ' Only that row is mapped, so with duplicates the result depends on the order the
                ' rows were returned in.
                Dim dr As DataRow = ds.Tables(0).Rows(0)

                ' Same string round trip through CDate as in the list methods, subject to the
                ' current culture.
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Assetdate) Then retiredAsset.AssetDate = CDate(dr(SqlHelper.Columns.RetiredAssets.Assetdate).ToString)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.AssetTag) Then retiredAsset.AssetTag = dr(SqlHelper.Columns.RetiredAssets.AssetTag)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosFlash) Then retiredAsset.BiosFlash = dr(SqlHelper.Columns.RetiredAssets.BiosFlash)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosMFG) Then retiredAsset.BiosMFG = dr(SqlHelper.Columns.RetiredAssets.BiosMFG)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosName) Then retiredAsset.BiosName = dr(SqlHelper.Columns.RetiredAssets.BiosName)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosVer) Then retiredAsset.BiosVer = dr(SqlHelper.Columns.RetiredAssets.BiosVer)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ClientID) Then retiredAsset.ClientId = dr(SqlHelper.Columns.RetiredAssets.ClientID)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Comment) Then retiredAsset.Comment = dr(SqlHelper.Columns.RetiredAssets.Comment)
                ' ComputerId is copied from the row, so the returned object carries the same value
                ' that was searched for.
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ComputerID) Then retiredAsset.ComputerId = dr(SqlHelper.Columns.RetiredAssets.ComputerID)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.DNSInfo) Then retiredAsset.DNSInfo = dr(SqlHelper.Columns.RetiredAssets.DNSInfo)
                ' ID is copied so the returned asset can be passed to Update.
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ID) Then retiredAsset.ID = dr(SqlHelper.Columns.RetiredAssets.ID)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocalAddress) Then retiredAsset.LocalAddress = dr(SqlHelper.Columns.RetiredAssets.LocalAddress)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocationID) Then retiredAsset.LocationId = dr(SqlHelper.Columns.RetiredAssets.LocationID)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Memory) Then retiredAsset.Memory = dr(SqlHelper.Columns.RetiredAssets.Memory)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Modems) Then retiredAsset.Modems = dr(SqlHelper.Columns.RetiredAssets.Modems)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Name) Then retiredAsset.Name = dr(SqlHelper.Columns.RetiredAssets.Name)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Nic) Then retiredAsset.Nic = dr(SqlHelper.Columns.RetiredAssets.Nic)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.OS) Then retiredAsset.OS = dr(SqlHelper.Columns.RetiredAssets.OS)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Parallel) Then retiredAsset.Parallel = dr(SqlHelper.Columns.RetiredAssets.Parallel)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Password) Then retiredAsset.Password = dr(SqlHelper.Columns.RetiredAssets.Password)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Processors) Then retiredAsset.Processors = dr(SqlHelper.Columns.RetiredAssets.Processors)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetireComments) Then retiredAsset.RetireComments = dr(SqlHelper.Columns.RetiredAssets.RetireComments)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetiredDate) Then retiredAsset.RetiredDate = CDate(dr(SqlHelper.Columns.RetiredAssets.RetiredDate).ToString)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RouterAddress) Then retiredAsset.RouterAddress = dr(SqlHelper.Columns.RetiredAssets.RouterAddress)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.SCSI) Then retiredAsset.SCSI = dr(SqlHelper.Columns.RetiredAssets.SCSI)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Serial) Then retiredAsset.Serial = dr(SqlHelper.Columns.RetiredAssets.Serial)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Sound) Then retiredAsset.Sound = dr(SqlHelper.Columns.RetiredAssets.Sound)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Tape) Then retiredAsset.Tape = dr(SqlHelper.Columns.RetiredAssets.Tape)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.USB) Then retiredAsset.USB = dr(SqlHelper.Columns.RetiredAssets.USB)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Version) Then retiredAsset.Version = dr(SqlHelper.Columns.RetiredAssets.Version)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Video) Then retiredAsset.Video = dr(SqlHelper.Columns.RetiredAssets.Video)
                If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.WinDir) Then retiredAsset.WinDir = dr(SqlHelper.Columns.RetiredAssets.WinDir)

                ' Returns from inside the Using block once the first row is mapped. Later rows are
                ' not examined.
                Return retiredAsset
            End If
        End Using

        ' Reached only when the populated check failed. Callers must test for Nothing, unlike the
        ' list methods, which return an empty list.
        Return Nothing
    End Function
#End Region

#Region " IManagedRetiredAssetGetByLocationId Implementation "
    ''' <summary>
    ''' Returns every retired asset whose LocationID equals locationId, using the same mapping as
    ''' GetAll and GetByClientId.
    ''' </summary>
    Public Function GetByLocationId(locationId As Integer) As IList(Of IManagedRetiredAsset) Implements IManagedRetiredAssetRepository.GetByLocationId
        Dim collection As New List(Of IManagedRetiredAsset)
        ' For locationId 3 the condition becomes the LocationID column name followed by " = 3".
        ' Only the integer's own digits can enter the text.
        Dim searchCriteria As String = String.Format("{0} = {1}",
                                             SqlHelper.Columns.RetiredAssets.LocationID,
                                             locationId)
        ' Same column list as the other reads, so the mapping below can test each of these columns
        ' by name.
        Dim sSQL As String = SqlHelper.BuildSelectStatement(SqlHelper.Tables.RetiredAssets,
                                              searchCriteria,
                                              {SqlHelper.Columns.RetiredAssets.Assetdate,
                                               SqlHelper.Columns.RetiredAssets.AssetTag,
                                               SqlHelper.Columns.RetiredAssets.BiosFlash,
                                               SqlHelper.Columns.RetiredAssets.BiosMFG,
                                               SqlHelper.Columns.RetiredAssets.BiosName,
                                               SqlHelper.Columns.RetiredAssets.BiosVer,
                                               SqlHelper.Columns.RetiredAssets.ClientID,
                                               SqlHelper.Columns.RetiredAssets.Comment,
                                               SqlHelper.Columns.RetiredAssets.ComputerID,
                                               SqlHelper.Columns.RetiredAssets.DNSInfo,
                                               SqlHelper.Columns.RetiredAssets.ID,
                                               SqlHelper.Columns.RetiredAssets.LocalAddress,
                                               SqlHelper.Columns.RetiredAssets.LocationID,
                                               SqlHelper.Columns.RetiredAssets.Memory,
                                               SqlHelper.Columns.RetiredAssets.Modems,
                                               SqlHelper.Columns.RetiredAssets.Name,
                                               SqlHelper.Columns.RetiredAssets.Nic,
                                               SqlHelper.Columns.RetiredAssets.OS,
                                               SqlHelper.Columns.RetiredAssets.Parallel,
                                               SqlHelper.Columns.RetiredAssets.Password,
                                               SqlHelper.Columns.RetiredAssets.Processors,
                                               SqlHelper.Columns.RetiredAssets.RetireComments,
                                               SqlHelper.Columns.RetiredAssets.RetiredDate,
                                               SqlHelper.Columns.RetiredAssets.RouterAddress,
                                               SqlHelper.Columns.RetiredAssets.SCSI,
                                               SqlHelper.Columns.RetiredAssets.Serial,
                                               SqlHelper.Columns.RetiredAssets.Sound,
                                               SqlHelper.Columns.RetiredAssets.Tape,
                                               SqlHelper.Columns.RetiredAssets.USB,
                                               SqlHelper.Columns.RetiredAssets.Version,
                                               SqlHelper.Columns.RetiredAssets.Video,
                                               SqlHelper.Columns.RetiredAssets.WinDir})

        ' Disposes the DataSet after every row is copied.
        Using ds = Me._sqlRepository.RetrieveDataSet(sSQL)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim retiredAsset As New ManagedRetiredAsset

                    ' Same culture-dependent date conversion as in the other list readers.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Assetdate) Then retiredAsset.AssetDate = CDate(dr(SqlHelper.Columns.RetiredAssets.Assetdate).ToString)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.AssetTag) Then retiredAsset.AssetTag = dr(SqlHelper.Columns.RetiredAssets.AssetTag)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosFlash) Then retiredAsset.BiosFlash = dr(SqlHelper.Columns.RetiredAssets.BiosFlash)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosMFG) Then retiredAsset.BiosMFG = dr(SqlHelper.Columns.RetiredAssets.BiosMFG)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosName) Then retiredAsset.BiosName = dr(SqlHelper.Columns.RetiredAssets.BiosName)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.BiosVer) Then retiredAsset.BiosVer = dr(SqlHelper.Columns.RetiredAssets.BiosVer)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ClientID) Then retiredAsset.ClientId = dr(SqlHelper.Columns.RetiredAssets.ClientID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Comment) Then retiredAsset.Comment = dr(SqlHelper.Columns.RetiredAssets.Comment)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ComputerID) Then retiredAsset.ComputerId = dr(SqlHelper.Columns.RetiredAssets.ComputerID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.DNSInfo) Then retiredAsset.DNSInfo = dr(SqlHelper.Columns.RetiredAssets.DNSInfo)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.ID) Then retiredAsset.ID = dr(SqlHelper.Columns.RetiredAssets.ID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocalAddress) Then retiredAsset.LocalAddress = dr(SqlHelper.Columns.RetiredAssets.LocalAddress)
                    ' LocationId is copied from the row, so every asset in this list carries the
                    ' requested location.
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.LocationID) Then retiredAsset.LocationId = dr(SqlHelper.Columns.RetiredAssets.LocationID)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Memory) Then retiredAsset.Memory = dr(SqlHelper.Columns.RetiredAssets.Memory)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Modems) Then retiredAsset.Modems = dr(SqlHelper.Columns.RetiredAssets.Modems)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Name) Then retiredAsset.Name = dr(SqlHelper.Columns.RetiredAssets.Name)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Nic) Then retiredAsset.Nic = dr(SqlHelper.Columns.RetiredAssets.Nic)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.OS) Then retiredAsset.OS = dr(SqlHelper.Columns.RetiredAssets.OS)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Parallel) Then retiredAsset.Parallel = dr(SqlHelper.Columns.RetiredAssets.Parallel)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Password) Then retiredAsset.Password = dr(SqlHelper.Columns.RetiredAssets.Password)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Processors) Then retiredAsset.Processors = dr(SqlHelper.Columns.RetiredAssets.Processors)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetireComments) Then retiredAsset.RetireComments = dr(SqlHelper.Columns.RetiredAssets.RetireComments)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RetiredDate) Then retiredAsset.RetiredDate = CDate(dr(SqlHelper.Columns.RetiredAssets.RetiredDate).ToString)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.RouterAddress) Then retiredAsset.RouterAddress = dr(SqlHelper.Columns.RetiredAssets.RouterAddress)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.SCSI) Then retiredAsset.SCSI = dr(SqlHelper.Columns.RetiredAssets.SCSI)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Serial) Then retiredAsset.Serial = dr(SqlHelper.Columns.RetiredAssets.Serial)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Sound) Then retiredAsset.Sound = dr(SqlHelper.Columns.RetiredAssets.Sound)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Tape) Then retiredAsset.Tape = dr(SqlHelper.Columns.RetiredAssets.Tape)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.USB) Then retiredAsset.USB = dr(SqlHelper.Columns.RetiredAssets.USB)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Version) Then retiredAsset.Version = dr(SqlHelper.Columns.RetiredAssets.Version)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.Video) Then retiredAsset.Video = dr(SqlHelper.Columns.RetiredAssets.Video)
                    If Not dr.IsNull(SqlHelper.Columns.RetiredAssets.WinDir) Then retiredAsset.WinDir = dr(SqlHelper.Columns.RetiredAssets.WinDir)

                    ' One asset is added per row, in the order the rows come back.
                    collection.Add(retiredAsset)
                Next
            End If
        End Using

        ' An empty list when the location has no retired assets.
        Return collection
    End Function
#End Region

#Region " Private Helper Methods "
    ''' <summary>
    ''' Loads the helper with one SET entry per writable column, shared by Create and Update so both
    ''' write the same set. ID and Password are not added. Every value, including the id and date
    ''' columns, is tagged SqlText, so the helper formats them all the same way.
    ''' </summary>
    Private Sub AddQuickSetData(helper As SqlHelper,
                                retiredAsset As IManagedRetiredAsset)
        ' The DateTime property is passed as it stands under the SqlText tag. Any conversion to
        ' text is left to the helper.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Assetdate,
                               retiredAsset.AssetDate,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.AssetTag,
                               retiredAsset.AssetTag,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.BiosFlash,
                               retiredAsset.BiosFlash,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.BiosMFG,
                               retiredAsset.BiosMFG,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.BiosName,
                               retiredAsset.BiosName,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.BiosVer,
                               retiredAsset.BiosVer,
                               SqlHelper.ColumnTypes.SqlText)
        ' ClientId is numeric on read but passed under the SqlText tag here, the same tag as the
        ' string columns.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.ClientID,
                               retiredAsset.ClientId,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Comment,
                               retiredAsset.Comment,
                               SqlHelper.ColumnTypes.SqlText)
        ' ComputerId is tagged SqlText here, while Delete filters on the same kind of value tagged
        ' SqlInteger.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.ComputerID,
                               retiredAsset.ComputerId,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.DNSInfo,
                               retiredAsset.DNSInfo,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.LocalAddress,
                               retiredAsset.LocalAddress,
                               SqlHelper.ColumnTypes.SqlText)
        ' LocationId is written as SqlText. GetByLocationId later compares this column against an
        ' unquoted number.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.LocationID,
                               retiredAsset.LocationId,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Memory,
                               retiredAsset.Memory,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Modems,
                               retiredAsset.Modems,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Name,
                               retiredAsset.Name,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Nic,
                               retiredAsset.Nic,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.OS,
                               retiredAsset.OS,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Parallel,
                               retiredAsset.Parallel,
                               SqlHelper.ColumnTypes.SqlText)
        ' The list moves from Parallel straight to Processors. Password, which sits between them
        ' in the select lists, is not written.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Processors,
                               retiredAsset.Processors,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.RetireComments,
                               retiredAsset.RetireComments,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.RetiredDate,
                               retiredAsset.RetiredDate,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.RouterAddress,
                               retiredAsset.RouterAddress,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.SCSI,
                               retiredAsset.SCSI,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Serial,
                               retiredAsset.Serial,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Sound,
                               retiredAsset.Sound,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Tape,
                               retiredAsset.Tape,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.USB,
                               retiredAsset.USB,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Version,
                               retiredAsset.Version,
                               SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.Video,
                               retiredAsset.Video,
                               SqlHelper.ColumnTypes.SqlText)
        ' WinDir is the last SET entry added. Create and Update add nothing after this call except
        ' Update's WHERE clause.
        helper.AddQuickSetData(SqlHelper.Columns.RetiredAssets.WinDir,
                               retiredAsset.WinDir,
                               SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Copies values from a DataRow into an asset, testing whether each column exists in the row's
    ''' table rather than whether its value is null. A row from a narrower select therefore leaves
    ''' the missing properties untouched. The read methods above use their own inline mapping and do
    ''' not call this one.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow,
                                           retiredAsset As IManagedRetiredAsset)
        ' Because only column presence is checked, a DBNull date arrives at CDate as the empty
        ' string from DBNull.ToString. CDate cannot parse that and throws, so an existing date
        ' column must hold a value.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Assetdate) Then retiredAsset.AssetDate = CDate(row(SqlHelper.Columns.RetiredAssets.Assetdate).ToString)
        ' ToString turns DBNull into an empty string, so a null text column clears AssetTag
        ' instead of leaving it unchanged as the inline mappings do.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.AssetTag) Then retiredAsset.AssetTag = row(SqlHelper.Columns.RetiredAssets.AssetTag).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.BiosFlash) Then retiredAsset.BiosFlash = row(SqlHelper.Columns.RetiredAssets.BiosFlash).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.BiosMFG) Then retiredAsset.BiosMFG = row(SqlHelper.Columns.RetiredAssets.BiosMFG).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.BiosName) Then retiredAsset.BiosName = row(SqlHelper.Columns.RetiredAssets.BiosName).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.BiosVer) Then retiredAsset.BiosVer = row(SqlHelper.Columns.RetiredAssets.BiosVer).ToString
        ' ClientID is assigned without ToString. A DBNull value here is handed to the numeric
        ' property as is, unlike the text columns, which become empty strings.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.ClientID) Then retiredAsset.ClientId = row(SqlHelper.Columns.RetiredAssets.ClientID)
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Comment) Then retiredAsset.Comment = row(SqlHelper.Columns.RetiredAssets.Comment).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.ComputerID) Then retiredAsset.ComputerId = row(SqlHelper.Columns.RetiredAssets.ComputerID)
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.DNSInfo) Then retiredAsset.DNSInfo = row(SqlHelper.Columns.RetiredAssets.DNSInfo).ToString
        ' ID is assigned directly like ClientID. A present but null ID column is not turned into a
        ' string first.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.ID) Then retiredAsset.ID = row(SqlHelper.Columns.RetiredAssets.ID)
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.LocalAddress) Then retiredAsset.LocalAddress = row(SqlHelper.Columns.RetiredAssets.LocalAddress).ToString
        ' LocationId is also assigned without ToString, the same as ClientId and ID.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.LocationID) Then retiredAsset.LocationId = row(SqlHelper.Columns.RetiredAssets.LocationID)
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Memory) Then retiredAsset.Memory = row(SqlHelper.Columns.RetiredAssets.Memory).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Modems) Then retiredAsset.Modems = row(SqlHelper.Columns.RetiredAssets.Modems).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Name) Then retiredAsset.Name = row(SqlHelper.Columns.RetiredAssets.Name).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Nic) Then retiredAsset.Nic = row(SqlHelper.Columns.RetiredAssets.Nic).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.OS) Then retiredAsset.OS = row(SqlHelper.Columns.RetiredAssets.OS).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Parallel) Then retiredAsset.Parallel = row(SqlHelper.Columns.RetiredAssets.Parallel).ToString
        ' Password is read here when the column exists, the same as in the inline mappings, though
        ' AddQuickSetData never writes it back.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Password) Then retiredAsset.Password = row(SqlHelper.Columns.RetiredAssets.Password).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Processors) Then retiredAsset.Processors = row(SqlHelper.Columns.RetiredAssets.Processors).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.RetireComments) Then retiredAsset.RetireComments = row(SqlHelper.Columns.RetiredAssets.RetireComments).ToString
        ' RetiredDate follows the same rule as AssetDate: a present column must hold a date string
        ' that the current culture can parse.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.RetiredDate) Then retiredAsset.RetiredDate = CDate(row(SqlHelper.Columns.RetiredAssets.RetiredDate).ToString)
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.RouterAddress) Then retiredAsset.RouterAddress = row(SqlHelper.Columns.RetiredAssets.RouterAddress).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.SCSI) Then retiredAsset.SCSI = row(SqlHelper.Columns.RetiredAssets.SCSI).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Serial) Then retiredAsset.Serial = row(SqlHelper.Columns.RetiredAssets.Serial).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Sound) Then retiredAsset.Sound = row(SqlHelper.Columns.RetiredAssets.Sound).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Tape) Then retiredAsset.Tape = row(SqlHelper.Columns.RetiredAssets.Tape).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.USB) Then retiredAsset.USB = row(SqlHelper.Columns.RetiredAssets.USB).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Version) Then retiredAsset.Version = row(SqlHelper.Columns.RetiredAssets.Version).ToString
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.Video) Then retiredAsset.Video = row(SqlHelper.Columns.RetiredAssets.Video).ToString
        ' WinDir is the last column checked. Any column in the row that is not named in this
        ' method is ignored.
        If row.Table.Columns.Contains(SqlHelper.Columns.RetiredAssets.WinDir) Then retiredAsset.WinDir = row(SqlHelper.Columns.RetiredAssets.WinDir).ToString
    End Sub
#End Region
End Class
