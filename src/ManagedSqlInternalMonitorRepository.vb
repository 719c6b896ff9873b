' Reads and writes monitor records in the agents table through the injected IManagedSqlRepository.
' GetAll lists the columns with PopulateSqlHelperSelect and turns each returned row into a
' ManagedInternalMonitor through PopulateMonitorFromDataRow. Create and Update fill a SqlHelper
' from a monitor with PopulateSqlHelperFromMonitor, and Update and Delete filter on AgentId. The
' column list, the row reader and the writer must name the same twelve columns, with the
' LocationId property stored in the LocId column.
Imports Interfaces

Public Class ManagedSqlInternalMonitorRepository
    Implements IManagedInternalMonitorRepository

    ''' <summary>
    ''' Runs every statement built in this class; assigned once in the constructor.
    ''' </summary>
    Dim _db As IManagedSqlRepository
    Dim _context As IContext

    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _db = argDb
        _context = context
    End Sub


    ''' <summary>
    ''' The identifier returned by the insert is stored in entity.AgentId and also returned, so the
    ''' caller's object is updated in place.
    ''' </summary>
    Public Function Create(entity As IManagedInternalMonitor) As Integer Implements IManagedRepository(Of IManagedInternalMonitor).Create
        Dim helper As New SqlHelper("agents")
        PopulateSqlHelperFromMonitor(helper, entity)

        entity.AgentId = _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        Return entity.AgentId
    End Function


    ''' <summary>
    ''' Removes the record by AgentId alone; no other field of the entity takes part.
    ''' </summary>
    Public Function Delete(entity As IManagedInternalMonitor) As Integer Implements IManagedRepository(Of IManagedInternalMonitor).Delete
        Dim helper As New SqlHelper("agents")
        helper.AddQuickWhereData("AgentId", entity.AgentId, SqlHelper.ColumnTypes.SqlText)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function


    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query gives no data set or no table; each row
    ''' becomes a separate monitor object.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedInternalMonitor) Implements IManagedInternalMonitorRepository.GetAll
        Dim result As New List(Of IManagedInternalMonitor)
        Dim helper As New SqlHelper("agents")
        PopulateSqlHelperSelect(helper)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows

                    Dim newMon As New ManagedInternalMonitor
                    PopulateMonitorFromDataRow(row, newMon)

                    result.Add(newMon)
                Next
            End If
        End Using

        Return result
    End Function


    ''' <summary>
    ''' All twelve columns, AgentId included, are written; the where clause uses the
    ''' AddQuickWhereData overload without a column type, whereas Delete passes SqlText.
    ''' </summary>
    Public Function Update(entity As IManagedInternalMonitor) As Integer Implements IManagedRepository(Of IManagedInternalMonitor).Update
        Dim helper As New SqlHelper("agents")
        PopulateSqlHelperFromMonitor(helper, entity)
        helper.AddQuickWhereData("AgentId", entity.AgentId)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' CInt throws InvalidCastException on a NULL (DBNull) value, so the seven integer columns must
    ''' be filled, while the five text columns turn NULL into an empty string; Where is read by its
    ''' bare name, without the backticks used when selecting it.
    ''' </summary>
    Private Sub PopulateMonitorFromDataRow(argRow As DataRow, argMonitor As IManagedInternalMonitor)
        argMonitor.AgentId = CInt(argRow.Item("AgentId"))
        argMonitor.AlertAction = CInt(argRow.Item("AlertAction"))
        argMonitor.CheckAction = CInt(argRow.Item("CheckAction"))
        argMonitor.ClientId = CInt(argRow.Item("ClientId"))
        argMonitor.ComputerId = CInt(argRow.Item("ComputerId"))
        argMonitor.LocationId = CInt(argRow.Item("LocId"))
        argMonitor.FailCount = CInt(argRow.Item("FailCount"))

        argMonitor.What = argRow.Item("What").ToString
        argMonitor.Where = argRow.Item("Where").ToString
        argMonitor.DataOut = argRow.Item("DataOut").ToString

        argMonitor.AlertMessage = argRow.Item("AlertMessage").ToString
        argMonitor.Name = argRow.Item("Name").ToString
    End Sub


    ''' <summary>
    ''' Column names for GetAll, matching those PopulateMonitorFromDataRow reads; DataRow.Item
    ''' throws if one of them is missing from the result.
    ''' </summary>
    Private Sub PopulateSqlHelperSelect(argHelper As SqlHelper)
        argHelper.AddQuickSetData("AgentId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LocId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ClientId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ComputerId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("CheckAction", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DataOut", Nothing, SqlHelper.ColumnTypes.SqlText)
        ' Backticks quote Where because WHERE is an SQL keyword; PopulateSqlHelperFromMonitor
        ' quotes it the same way.
        argHelper.AddQuickSetData("`Where`", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("What", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertAction", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertMessage", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("FailCount", Nothing, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' A Nothing monitor raises NullReferenceException on the first property read, since nothing
    ''' checks for it here.
    ''' </summary>
    Private Sub PopulateSqlHelperFromMonitor(argHelper As SqlHelper, argMon As IManagedInternalMonitor)
        argHelper.AddQuickSetData("AgentId", argMon.AgentId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", argMon.Name, SqlHelper.ColumnTypes.SqlText)
        ' The LocationId property is stored in the LocId column, the same name
        ' PopulateMonitorFromDataRow reads back.
        argHelper.AddQuickSetData("LocId", argMon.LocationId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ClientId", argMon.ClientId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ComputerId", argMon.ComputerId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("CheckAction", argMon.CheckAction, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DataOut", argMon.DataOut, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("`Where`", argMon.Where, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("What", argMon.What, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertAction", argMon.AlertAction, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertMessage", argMon.AlertMessage, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("FailCount", argMon.FailCount, SqlHelper.ColumnTypes.SqlText)
    End Sub

End Class
