' Stores and reads ticket data rows in the TicketData table, each tied to a ticket through
' TicketId, using SqlHelper to build statements and the injected IManagedSqlRepository to run
' them. Create and Update share AddQuickSetData, so both send the same seven columns, and in
' writes TicketDataId serves only as the returned key or the where match. GetAll and GetByTicketId
' select the same eight columns and pass each row to GetSetTableDataFromDataRow. Adding a column
' therefore means editing both select lists, the writer and the mapper together.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text
Imports Interfaces.Logging

Public Class ManagedSqlTicketDataRepository
    Implements IManagedTicketDataRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Function Create(entity As IManagedTicketData) As Integer Implements IManagedTicketDataRepository.Create
        Dim helper = New SqlHelper("TicketData")
        AddQuickSetData(helper, entity)

        ' The identifier returned by the insert becomes the entity's TicketDataId, so the caller's
        ' object carries its new key once Create returns.
        entity.TicketDataId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        Return entity.TicketDataId
    End Function

    Function Delete(entity As IManagedTicketData) As Integer Implements IManagedTicketDataRepository.Delete
        Dim helper = New SqlHelper("TicketData")
        ' Rows are matched on TicketDataId alone; the other fields of the entity are ignored here.
        helper.AddQuickWhereData("TicketDataId", entity.TicketDataId, SqlHelper.ColumnTypes.SqlInteger)

        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    Function GetAll() As IList(Of IManagedTicketData) Implements IManagedTicketDataRepository.GetAll
        'Create new empty list to add to
        Dim ticketData = New List(Of IManagedTicketData)

        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("TicketData", "", _
                                        New String() {"Address", "Attachment", "Data", _
                                                      "DataType", "TicketDataDate", "TicketDataId", "TicketId", "UserId"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            ' An unpopulated result yields an empty list rather than Nothing.
            If Not SqlHelper.IsDataSetPopulated(dSet) Then Return ticketData 'Empty List

            For Each row As DataRow In dSet.Tables(0).Rows
                Dim newEntity = New ManagedTicketData
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, newEntity)
                ticketData.Add(newEntity)
            Next
        End Using

        Return ticketData
    End Function

    Function Update(entity As IManagedTicketData) As Integer Implements IManagedTicketDataRepository.Update
        Dim helper = New SqlHelper("TicketData")
        AddQuickSetData(helper, entity)
        ' TicketDataId is not in the set data and appears only in the where clause, so Update
        ' changes the other seven columns but never the key.
        helper.AddQuickWhereData("TicketDataId", entity.TicketDataId, SqlHelper.ColumnTypes.SqlInteger)

        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' The columns the readers select, less the key TicketDataId.
    ''' </summary>
    Private Sub AddQuickSetData(helper As SqlHelper, ticketData As IManagedTicketData)
        helper.AddQuickSetData("Address", ticketData.Address, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Attachment", ticketData.Attachment, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Data", ticketData.Data, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("DataType", ticketData.DataType, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("TicketDataDate", ticketData.TicketDataDate, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("TicketId", ticketData.TicketId, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("UserId", ticketData.UserId, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' The filter is formatted from an Integer, so a ticketId of 42 gives the text "TicketId = 42"
    ''' and only rows belonging to that ticket are selected; no match gives an empty list.
    ''' </summary>
    Public Function GetByTicketId(ticketId As Integer) As IList(Of IManagedTicketData) _
        Implements IManagedTicketDataRepository.GetByTicketId
        'Create new empty list to add to
        Dim ticketData = New List(Of IManagedTicketData)

        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("TicketData", String.Format("{0} = {1}", "TicketId", ticketId), _
                                        New String() {"Address", "Attachment", "Data", _
                                                      "DataType", "TicketDataDate", "TicketDataId", "TicketId", "UserId"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            If _
                Not SqlHelper.IsDataSetPopulated(dSet) _
                _
                Then _
                Return ticketData 'Empty List

            ' Only the first table is read, and rows become entities in the order the result
            ' returns them.
            For Each row As DataRow In dSet.Tables(0).Rows
                Dim newEntity = New ManagedTicketData
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, newEntity)
                ticketData.Add(newEntity)
            Next
        End Using

        Return ticketData

    End Function

    ''' <summary>
    ''' Each property is filled only when its column exists in the row's table, so properties for
    ''' missing columns keep the defaults of a new ManagedTicketData; a DBNull value in a present
    ''' column makes its conversion throw.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, ticketData As IManagedTicketData)
        If row.Table.Columns.Contains("Address") Then
            ticketData.Address = CStr(row("Address"))
        End If
        If row.Table.Columns.Contains("Attachment") Then
            ' The column is read as a byte array and turned into text with ASCII encoding, one
            ' character per byte.
            ticketData.Attachment = Encoding.ASCII.GetString(CType(row("Attachment"), Byte()))
        End If
        If row.Table.Columns.Contains("Data") Then
            ticketData.Data = CStr(row("Data"))
        End If
        If row.Table.Columns.Contains("DataType") Then
            ticketData.DataType = CInt(row("DataType"))
        End If
        If row.Table.Columns.Contains("TicketDataDate") Then
            ' The value goes through its string form before CDate, so the parse follows the
            ' current culture's date format.
            ticketData.TicketDataDate = CDate(row("TicketDataDate").ToString)
        End If
        If row.Table.Columns.Contains("TicketDataId") Then
            ticketData.TicketDataId = CInt(row("TicketDataId"))
        End If
        If row.Table.Columns.Contains("TicketId") Then
            ticketData.TicketId = CInt(row("TicketId"))
        End If
        If row.Table.Columns.Contains("UserId") Then
            ticketData.UserId = CInt(row("UserId"))
        End If
    End Sub
End Class
