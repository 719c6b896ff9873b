''' <summary>
''' Stores and loads IManagedRemoteMonitor records in the groupagents table through an
''' IManagedSqlRepository, with SqlHelper building each statement. PopulateHelperSelect names twelve
''' columns with Nothing values to form the select list for GetAll and GetGroupMonitors.
''' PopulateHelperFromMonitor supplies the same twelve columns with a monitor's values for Create
''' and Update. PopulateMonitorFromRow copies each returned row into a new ManagedRemoteMonitor, and
''' Update and Delete pick their row by AgentId.
''' </summary>
Public Class ManagedSqlRemoteMonitorRepository
    Implements IManagedRemoteMonitorRepository

    ''' <summary>
    ''' Executes each statement built here and returns a DataSet or an identifier.
    ''' </summary>
    Dim _db As IManagedSqlRepository
    Dim _context As IContext

    Public Sub New(ByRef argRepo As IManagedSqlRepository, ByRef context As IContext)
        _db = argRepo
        _context = context
    End Sub

    ''' <summary>
    ''' Returns the monitors whose GroupId equals argGroupId, and an empty list when nothing
    ''' matches.
    ''' </summary>
    Public Function GetGroupMonitors(argGroupId As Integer) As List(Of IManagedRemoteMonitor) Implements IManagedRemoteMonitorRepository.GetGroupMonitors
        Dim ret As New List(Of IManagedRemoteMonitor)

        Dim helper As New SqlHelper("groupagents")
        PopulateHelperSelect(helper)

        helper.AddQuickWhereData("GroupId", argGroupId, SqlHelper.ColumnTypes.SqlText)
        Using ds As DataSet = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet())
            ' A Nothing data set or one without tables yields an empty list, and an empty first
            ' table adds nothing.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim monitor As New ManagedRemoteMonitor
                    PopulateMonitorFromRow(row, monitor)
                    ret.Add(monitor)
                Next
            End If
        End Using

        Return ret
    End Function

    Public Function Create(entity As IManagedRemoteMonitor) As Integer Implements IManagedRepository(Of IManagedRemoteMonitor).Create
        Dim helper As New SqlHelper("groupagents")
        PopulateHelperFromMonitor(helper, entity)

        ' The insert's identifier overwrites entity.AgentId, so the caller's object changes too.
        ' AgentId is also one of the inserted columns and carries whatever value the entity held
        ' before the call.
        entity.AgentId = _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        Return entity.AgentId
    End Function

    Public Function Delete(entity As IManagedRemoteMonitor) As Integer Implements IManagedRepository(Of IManagedRemoteMonitor).Delete
        Dim helper As New SqlHelper("groupagents")
        ' AgentId alone selects the row to delete, and the returned number comes from
        ' ExecuteInsertGetIdentifier.
        helper.AddQuickWhereData("AgentId", entity.AgentId, SqlHelper.ColumnTypes.SqlText)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    Public Function GetAll() As System.Collections.Generic.IList(Of IManagedRemoteMonitor) Implements IManagedRepository(Of IManagedRemoteMonitor).GetAll
        Dim ret As New List(Of IManagedRemoteMonitor)
        Dim helper As New SqlHelper("groupagents")
        PopulateHelperSelect(helper)

        Using ds As DataSet = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet())
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim monitor As New ManagedRemoteMonitor
                    PopulateMonitorFromRow(row, monitor)
                    ret.Add(monitor)
                Next
            End If
        End Using

        Return ret
    End Function

    Public Function Update(entity As IManagedRemoteMonitor) As Integer Implements IManagedRepository(Of IManagedRemoteMonitor).Update
        Dim helper As New SqlHelper("groupagents")
        PopulateHelperFromMonitor(helper, entity)
        ' The row is matched on AgentId, which is also in the set list, so the update writes back
        ' the same AgentId value it filters on.
        helper.AddQuickWhereData("AgentId", entity.AgentId)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

#Region "Monitor DB Helpers"
    ''' <summary>
    ''' Passing Nothing for every value turns this into a column list for BuildQuickSelectStatmenet.
    ''' Interval and Where are wrapped in backticks because both are SQL keywords.
    ''' </summary>
    Private Sub PopulateHelperSelect(ByVal argHelper As SqlHelper)
        argHelper.AddQuickSetData("AgentId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertAction", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertMessage", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("CheckAction", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ContactId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DataOut", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("`Interval`", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("SearchId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("What", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("`Where`", Nothing, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Uses the same twelve columns in the same order as PopulateHelperSelect, now with the
    ''' monitor's values, and every value is typed as SqlText.
    ''' </summary>
    Private Sub PopulateHelperFromMonitor(ByVal argHelper As SqlHelper, ByVal argMon As IManagedRemoteMonitor)
        argHelper.AddQuickSetData("AgentId", argMon.AgentId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertAction", argMon.AlertAction, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AlertMessage", argMon.AlertMessage, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("CheckAction", argMon.CheckAction, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ContactId", argMon.ContactId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DataOut", argMon.DataOut, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupId", argMon.GroupId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("`Interval`", argMon.Interval, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", argMon.Name, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("SearchId", argMon.SearchId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("What", argMon.What, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("`Where`", argMon.Where, SqlHelper.ColumnTypes.SqlText)

    End Sub

    ''' <summary>
    ''' Result columns are read by their bare names, so Interval and Where appear here without
    ''' backticks. AlertMessage, DataOut, Name, What and Where go through ToString. The other seven
    ''' are assigned from the raw cell and depend on the property types to convert the value, so a
    ''' DBNull in any of them raises a cast error.
    ''' </summary>
    Private Sub PopulateMonitorFromRow(ByVal argRow As DataRow, ByVal argMonitor As IManagedRemoteMonitor)
        argMonitor.AgentId = argRow.Item("AgentId")
        argMonitor.AlertAction = argRow.Item("AlertAction")
        argMonitor.AlertMessage = argRow.Item("AlertMessage").ToString()
        argMonitor.CheckAction = argRow.Item("CheckAction")
        argMonitor.ContactId = argRow.Item("ContactId")
        argMonitor.DataOut = argRow.Item("DataOut").ToString()
        argMonitor.GroupId = argRow.Item("GroupId")
        argMonitor.Interval = argRow.Item("Interval")
        argMonitor.Name = argRow.Item("Name").ToString()
        argMonitor.SearchId = argRow.Item("SearchId")
        argMonitor.What = argRow.Item("What").ToString()
        argMonitor.Where = argRow.Item("Where").ToString()
    End Sub

#End Region
End Class
