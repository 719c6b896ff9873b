' Maps ticket statuses to the TicketStatus table, where TicketStatusId holds the entity's Id and a
' column also named TicketStatus holds its Name. Create and Update share AddQuickSetData for these
' two columns, and GetAll maps each returned row with GetSetTableDataFromDataRow. Every write runs
' through the injected repository's ExecuteInsertGetIdentifier and returns its result.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Interfaces.Logging

Public Class ManagedSqlTicketStatusRepository
    Implements IManagedTicketStatusRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Function Create(ticketStatus As IManagedTicketStatus) As Integer Implements IManagedTicketStatusRepository.Create
        'Create new sqlHelper and add quickDAta
        Dim helper = New SqlHelper("TicketStatus")
        AddQuickSetData(helper, ticketStatus)

        'Build our statement
        Dim statement = helper.BuildQuickInsertSqlStatment(False, False)

        'Execute and set status id.
        ticketStatus.Id = _sqlRepository.ExecuteInsertGetIdentifier(statement)
        ' The new identifier is written back to Id before it is returned, so a result of 4 leaves
        ' ticketStatus.Id = 4 and Create returns 4.
        Return ticketStatus.Id
    End Function

    Function Delete(ticketStatus As IManagedTicketStatus) As Integer Implements IManagedTicketStatusRepository.Delete
        'Create new sqlHelper and add where data
        Dim helper = New SqlHelper("TicketStatus")
        ' Only the Id, matched against TicketStatusId, selects the row to delete.
        helper.AddQuickWhereData("TicketStatusId", ticketStatus.Id, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickDeleteSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Public Function GetAll() As IList(Of IManagedTicketStatus) _
        Implements IManagedTicketStatusRepository.GetAll
        'Create new empty list to add to
        Dim statuses = New List(Of IManagedTicketStatus)

        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("TicketStatus",
                                       "", New String() {"TicketStatusId", "TicketStatus"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            ' When the helper reports no data, an empty list comes back rather than Nothing.
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return statuses 'Empty List

            ' Only the first table's rows are read, and each becomes a new ManagedTicketStatus in
            ' result order.
            For Each row As DataRow In dSet.Tables(0).Rows
                Dim status = New ManagedTicketStatus
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, status)
                statuses.Add(status)
            Next
        End Using

        Return statuses
    End Function

    Function Update(ticketStatus As IManagedTicketStatus) As Integer Implements IManagedTicketStatusRepository.Update
        Dim helper = New SqlHelper("TicketStatus")
        AddQuickSetData(helper, ticketStatus)
        ' The where clause uses the current Id, which AddQuickSetData also writes to
        ' TicketStatusId, so the key is written back unchanged.
        helper.AddQuickWhereData("TicketStatusId", ticketStatus.Id, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickUpdateSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Private Sub AddQuickSetData(helper As SqlHelper, ticketStatus As IManagedTicketStatus)
        helper.AddQuickSetData("TicketStatusId", ticketStatus.Id, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("TicketStatus", ticketStatus.Name, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' TicketStatusId fills Id and the TicketStatus column fills Name, each only when that column
    ''' is present; a DBNull value in a present column makes the cast throw.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, status As IManagedTicketStatus)
        If row.Table.Columns.Contains("TicketStatusId") Then
            status.Id = CInt(row("TicketStatusId"))
        End If
        If row.Table.Columns.Contains("TicketStatus") Then
            status.Name = CStr(row("TicketStatus"))
        End If
    End Sub
End Class
