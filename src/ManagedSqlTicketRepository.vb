' Reads and writes tickets in the Tickets table through statements built with SqlHelper and run by
' the injected IManagedSqlRepository. The three list readers select the same 22 columns, differ
' only in their filter and map each row with GetSetTableDataFromDataRow; GetByTicketId builds its
' select from a helper instead and maps only the first row. Create and Update share
' AddQuickSetData, which writes all 22 columns, TicketId included. The column names in the select
' lists, the writer and the mapper must stay in step, including the spelling UserID.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Interfaces.Logging
Public Class ManagedSqlTicketRepository
    Implements IManagedTicketRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    ''' <summary>
    ''' Returns every ticket row the query yields, or an empty list when the helper reports no data.
    ''' </summary>
    Function GetAll() As IList(Of IManagedTicket) Implements IManagedTicketRepository.GetAll
        'Create new empty list to add to
        Dim tickets = New List(Of IManagedTicket)
        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("Tickets", "", _
                                        New String() {"Category", "CCEmail", "ClientId", "ComputerId", "ContactDate", _
                                                       "DueDate", "ExternalId", "GroupId", "GUID", "Level", "LocationId", "MonitorId", "Priority", "ProjectId", "RequestorEmail", "StartedDate", _
                                                       "Status", "Subject", "TicketId", "Time", "UpdateDate", "UserID"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return tickets 'Empty List

            For Each row As DataRow In dSet.Tables(0).Rows
                Dim ticket = New ManagedTicket
                ' TicketId is read without a Contains check, so a result lacking that column
                ' throws here; the mapper then sets TicketId again from the same column.
                ticket.TicketId = CInt(row("TicketId"))
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, ticket)
                tickets.Add(ticket)
            Next
        End Using

        Return tickets
    End Function

    ''' <summary>
    ''' The filter is formatted from an Integer, so a clientId of 15 gives "ClientId = 15" and only
    ''' that client's tickets are selected.
    ''' </summary>
    Function GetByClientId(clientId As Integer) As IList(Of IManagedTicket) Implements IManagedTicketRepository.GetByClientId
        'Create new empty list to add to
        Dim tickets = New List(Of IManagedTicket)
        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("Tickets", String.Format("{0} = {1}", "ClientId", clientId),
                                                       New String() {"Category", "CCEmail", "ClientId",
                                                                     "ComputerId", "ContactDate",
                                                                     "DueDate", "ExternalId", "GroupId", "GUID",
                                                                     "Level", "LocationId", "MonitorId",
                                                                     "Priority", "ProjectId",
                                                                     "RequestorEmail", "StartedDate",
                                                                     "Status", "Subject", "TicketId", "Time",
                                                                     "UpdateDate", "UserID"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return tickets 'Empty List

            For Each row As DataRow In dSet.Tables(0).Rows
                Dim ticket = New ManagedTicket
                ticket.TicketId = CInt(row("TicketId"))
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, ticket)
                tickets.Add(ticket)
            Next
        End Using

        Return tickets
    End Function

    ''' <summary>
    ''' The filter is formatted the same way, so a locationId of 3 gives "LocationId = 3".
    ''' </summary>
    Function GetByLocationId(locationId As Integer) As IList(Of IManagedTicket) Implements IManagedTicketRepository.GetByLocationId
        'Create new empty list to add to
        Dim tickets = New List(Of IManagedTicket)
        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("Tickets", String.Format("{0} = {1}", "LocationId", locationId),
                                                       New String() {"Category", "CCEmail", "ClientId",
                                                                     "ComputerId", "ContactDate",
                                                                     "DueDate", "ExternalId", "GroupId", "GUID",
                                                                     "Level", "LocationId", "MonitorId",
                                                                     "Priority", "ProjectId",
                                                                     "RequestorEmail", "StartedDate",
                                                                     "Status", "Subject", "TicketId", "Time",
                                                                     "UpdateDate", "UserID"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return tickets 'Empty List

            For Each row As DataRow In dSet.Tables(0).Rows
                Dim ticket = New ManagedTicket
                ' This first puts the row's TicketId value into LocationId. The mapper below then
                ' overwrites LocationId from the LocationId column, which this select includes, so
                ' the entity ends with the row's actual location.
                ticket.LocationId = CInt(row("TicketId"))
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, ticket)
                tickets.Add(ticket)
            Next
        End Using

        Return tickets
    End Function


    ''' <summary>
    ''' Returns one mapped ticket, or Nothing when the helper reports no data for the requested id.
    ''' </summary>
    Function GetByTicketId(ticketId As Integer) As IManagedTicket Implements IManagedTicketRepository.GetByTicketId

        Dim helper = New SqlHelper("Tickets")
        ' The ticket is created and given the requested id before the query runs. If the result
        ' lacks a TicketId column, the returned object still carries the id asked for.
        Dim ticket = New ManagedTicket()
        ticket.TicketId = ticketId
        ' Set data from this otherwise blank ticket goes into the helper before the select
        ' statement is built from it, and the where condition limits the match to the requested
        ' id.
        AddQuickSetData(helper, ticket)
        helper.AddQuickWhereData("TicketId", ticketId, SqlHelper.ColumnTypes.SqlInteger)

        'Get sqlStatment and data
        Dim statement = helper.BuildQuickSelectStatmenet()
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return Nothing

            ' Only the first row is mapped; any further rows with the same TicketId are ignored.
            Dim row = dSet.Tables(0).Rows(0)
            'Get data from the row (checks for column before adding)
            GetSetTableDataFromDataRow(row, ticket)

        End Using

        Return ticket
    End Function

    Public Function Create(ticket As IManagedTicket) As Integer Implements IManagedTicketRepository.Create
        'Create new sqlHelper and add quickDAta
        Dim helper = New SqlHelper("Tickets")
        AddQuickSetData(helper, ticket)

        'Build our statement
        Dim statement = helper.BuildQuickInsertSqlStatment(False, False)

        'Execute and set ticket id.
        ticket.TicketId = _sqlRepository.ExecuteInsertGetIdentifier(statement)
        ' The returned identifier overwrites TicketId on the passed ticket, so a result of 120
        ' leaves ticket.TicketId = 120 and Create returns 120. The insert itself already carried
        ' the ticket's earlier TicketId, because AddQuickSetData writes that column.
        Return ticket.TicketId
    End Function

    Public Function Delete(ticket As IManagedTicket) As Integer Implements IManagedTicketRepository.Delete
        'Create new sqlHelper and add where data
        Dim helper = New SqlHelper("Tickets")
        ' Only TicketId decides which row is deleted.
        helper.AddQuickWhereData("TicketId", ticket.TicketId, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickDeleteSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Function Update(ticket As IManagedTicket) As Integer Implements IManagedTicketRepository.Update
        Dim helper = New SqlHelper("Tickets")
        AddQuickSetData(helper, ticket)
        ' AddQuickSetData also writes TicketId, and the where clause matches the same value, so
        ' the row's key is written back with itself.
        helper.AddQuickWhereData("TicketId", ticket.TicketId, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickUpdateSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    ''' <summary>
    ''' Every column value is passed with the SqlText column type, the integer and date properties
    ''' included.
    ''' </summary>
    Private Sub AddQuickSetData(helper As SqlHelper, ticket As IManagedTicket)
        helper.AddQuickSetData("Category", ticket.Category, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("CCEmail", ticket.CCEmail, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ClientId", ticket.ClientId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ComputerId", ticket.ComputerId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ContactDate", ticket.ContactDate, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("DueDate", ticket.DueDate, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ExternalId", ticket.ExternalId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("GroupId", ticket.GroupId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("GUID", ticket.GUID, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Level", ticket.Level, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("LocationId", ticket.LocationId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("MonitorId", ticket.MonitorId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Priority", ticket.Priority, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ProjectId", ticket.ProjectId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("RequestorEmail", ticket.RequestorEmail, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("StartedDate", ticket.StartedDate, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Status", ticket.Status, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Subject", ticket.Subject, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("TicketId", ticket.TicketId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Time", ticket.Time, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("UpdateDate", ticket.UpdateDate, SqlHelper.ColumnTypes.SqlText)
        ' The column is spelled UserID while the property is UserId, and the mapper reads the same
        ' UserID spelling.
        helper.AddQuickSetData("UserID", ticket.UserId, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Every assignment is guarded by a Contains check on the row's table, so a query that returns
    ''' fewer columns leaves the missing properties at their existing values, such as the pre-set
    ''' TicketId in GetByTicketId. A DBNull value in a present column makes CInt, CStr or CDate
    ''' throw.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, Ticket As IManagedTicket)
        If row.Table.Columns.Contains("Category") Then
            Ticket.Category = CInt(row("Category"))
        End If
        If row.Table.Columns.Contains("CCEmail") Then
            Ticket.CCEmail = CStr(row("CCEmail"))
        End If
        If row.Table.Columns.Contains("ClientId") Then
            Ticket.ClientId = CInt(row("ClientId"))
        End If
        If row.Table.Columns.Contains("ComputerId") Then
            Ticket.ComputerId = CInt(row("ComputerId"))
        End If
        If row.Table.Columns.Contains("ContactDate") Then
            ' Dates are converted from their string form, so CDate parses them with the current
            ' culture; the same holds for DueDate, StartedDate and UpdateDate below.
            Ticket.ContactDate = CDate(row("ContactDate").ToString)
        End If
        If row.Table.Columns.Contains("DueDate") Then
            Ticket.DueDate = CDate(row("DueDate").ToString)
        End If
        If row.Table.Columns.Contains("ExternalId") Then
            Ticket.ExternalId = CInt(row("ExternalId"))
        End If
        If row.Table.Columns.Contains("GroupId") Then
            Ticket.GroupId = CInt(row("GroupId"))
        End If
        If row.Table.Columns.Contains("GUID") Then
            Ticket.GUID = CStr(row("GUID"))
        End If
        If row.Table.Columns.Contains("Level") Then
            Ticket.Level = CInt(row("Level"))
        End If
        If row.Table.Columns.Contains("LocationId") Then
            Ticket.LocationId = CInt(row("LocationId"))
        End If
        If row.Table.Columns.Contains("MonitorId") Then
            Ticket.MonitorId = CInt(row("MonitorId"))
        End If
        If row.Table.Columns.Contains("Priority") Then
            Ticket.Priority = CInt(row("Priority"))
        End If
        If row.Table.Columns.Contains("ProjectId") Then
            Ticket.ProjectId = CInt(row("ProjectId"))
        End If
        If row.Table.Columns.Contains("RequestorEmail") Then
            Ticket.RequestorEmail = CStr(row("RequestorEmail"))
        End If
        If row.Table.Columns.Contains("StartedDate") Then
            Ticket.StartedDate = CDate(row("StartedDate").ToString)
        End If
        If row.Table.Columns.Contains("Status") Then
            Ticket.Status = CInt(row("Status"))
        End If
        If row.Table.Columns.Contains("Subject") Then
            Ticket.Subject = CStr(row("Subject"))
        End If
        If row.Table.Columns.Contains("TicketId") Then
            Ticket.TicketId = CInt(row("TicketId"))
        End If
        If row.Table.Columns.Contains("Time") Then
            Ticket.Time = CInt(row("Time"))
        End If
        If row.Table.Columns.Contains("UpdateDate") Then
            Ticket.UpdateDate = CDate(row("UpdateDate").ToString)
        End If
        If row.Table.Columns.Contains("UserID") Then
            Ticket.UserId = CInt(row("UserID"))
        End If
    End Sub
End Class
