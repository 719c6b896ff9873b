' Maps ticket priorities to and from the TicketPriority table, whose key column is named Priority
' and maps onto the entity's Id. Create and Update share AddQuickSetData for the Priority and Name
' columns. GetAll maps every returned row through GetSetTableDataFromDataRow. Statements run
' through the injected repository, with RetrieveDataSet for reads and ExecuteInsertGetIdentifier
' for every write.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Interfaces.Logging

Public Class ManagedSqlTicketPriorityRepository
    Implements IManagedTicketPriorityRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Function Create(ticketPriority As IManagedTicketPriority) As Integer Implements IManagedTicketPriorityRepository.Create
        'Create new sqlHelper and add quickDAta
        Dim helper = New SqlHelper("TicketPriority")
        AddQuickSetData(helper, ticketPriority)

        'Build our statement
        Dim statement = helper.BuildQuickInsertSqlStatment(False, False)

        'Execute and set priority id.
        ticketPriority.Id = _sqlRepository.ExecuteInsertGetIdentifier(statement)
        ' The identifier returned by the repository is stored in Id and also returned, so a result
        ' of 3 leaves ticketPriority.Id = 3 and Create returns 3.
        Return ticketPriority.Id
    End Function

    Public Function Delete(ticketPriority As IManagedTicketPriority) As Integer _
        Implements IManagedTicketPriorityRepository.Delete
        'Create new sqlHelper and add where data
        Dim helper = New SqlHelper("TicketPriority")
        ' The match column is Priority, the table's key, filled from the entity's Id.
        helper.AddQuickWhereData("Priority", ticketPriority.Id, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickDeleteSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Public Function GetAll() As IList(Of IManagedTicketPriority) _
        Implements IManagedTicketPriorityRepository.GetAll
        'Create new empty list to add to
        Dim priorities = New List(Of IManagedTicketPriority)

        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("TicketPriority", _
                                       "", New String() {"Priority", "Name"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            ' When the helper reports no data, an empty list is returned rather than Nothing.
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return priorities 'Empty List

            For Each row As DataRow In dSet.Tables(0).Rows
                Dim priority = New ManagedTicketPriority
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, priority)
                priorities.Add(priority)
            Next
        End Using

        Return priorities
    End Function

    Function Update(ticketPriority As IManagedTicketPriority) As Integer Implements IManagedTicketPriorityRepository.Update
        Dim helper = New SqlHelper("TicketPriority")
        AddQuickSetData(helper, ticketPriority)
        ' The where clause uses the current Id, which AddQuickSetData also writes to the Priority
        ' column, so the key value is written back unchanged.
        helper.AddQuickWhereData("Priority", ticketPriority.Id, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickUpdateSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Private Sub AddQuickSetData(helper As SqlHelper, ticketPriority As IManagedTicketPriority)
        helper.AddQuickSetData("Priority", ticketPriority.Id, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Name", ticketPriority.Name, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' The Priority column fills Id and Name fills Name, each only when that column exists in the
    ''' row's table; a DBNull value in a present column makes the cast throw.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, priority As IManagedTicketPriority)
        If row.Table.Columns.Contains("Priority") Then
            priority.Id = CInt(row("Priority"))
        End If
        If row.Table.Columns.Contains("Name") Then
            priority.Name = CStr(row("Name"))
        End If
    End Sub
End Class
