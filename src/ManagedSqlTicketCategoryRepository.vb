' Maps ticket categories between IManagedTicketCategory objects and the infocategory table. Each
' statement is built with SqlHelper and run through the injected IManagedSqlRepository. Create and
' Update share AddQuickSetData, so both send the same three columns, and GetAll hands each result
' row to GetSetTableDataFromDataRow, which fills an entity only from columns the result actually
' holds. Every write, deletes and updates included, runs through ExecuteInsertGetIdentifier and
' returns its integer result.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Interfaces.Logging

Public Class ManagedSqlTicketCategoryRepository
    Implements IManagedTicketCategoryRepository
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    ''' <summary>
    ''' ByRef only reaches the caller's variables, so the fields keep the object references passed
    ''' in at construction; if the caller later assigns a new object to its variable, this instance
    ''' does not see it.
    ''' </summary>
    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Function Create(ticketCategory As IManagedTicketCategory) As Integer Implements IManagedTicketCategoryRepository.Create
        'Create new sqlHelper and add quickDAta
        Dim helper = New SqlHelper("infocategory")
        AddQuickSetData(helper, ticketCategory)

        'Build our statement
        Dim statement = helper.BuildQuickInsertSqlStatment(False, False)

        'Execute and set category id.
        ticketCategory.Id = _sqlRepository.ExecuteInsertGetIdentifier(statement)
        ' The identifier from the repository is written back onto the passed entity before it is
        ' returned, so a result of 7 leaves ticketCategory.Id = 7 and Create returns 7.
        Return ticketCategory.Id
    End Function

    Public Function Delete(ticketCategory As IManagedTicketCategory) As Integer _
        Implements IManagedTicketCategoryRepository.Delete
        'Create new sqlHelper and add where data
        Dim helper = New SqlHelper("infocategory")
        ' Only the Id picks the row; the other fields of the passed category play no part in the
        ' delete.
        helper.AddQuickWhereData("ID", ticketCategory.Id, SqlHelper.ColumnTypes.SqlInteger)

        'Build our statement
        Dim statement = helper.BuildQuickDeleteSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Public Function GetAll() As IList(Of IManagedTicketCategory) _
        Implements IManagedTicketCategoryRepository.GetAll
        'Create new empty list to add to
        Dim categories = New List(Of IManagedTicketCategory)

        'Get sqlStatment and data
        Dim statement = SqlHelper.BuildSelectStatement("infocategory", "",
                                                       New String() {"ID", "CategoryName", "Description"})
        Using dSet = _sqlRepository.RetrieveDataSet(statement)
            ' When the helper reports no usable data, the caller gets an empty list, never
            ' Nothing.
            If _
                Not SqlHelper.IsDataSetPopulated(dSet) _
                _
                Then _
                Return categories 'Empty List

            ' Only the first table of the set is read, and each row becomes one new
            ' ManagedTicketCategory in result order.
            For Each row As DataRow In dSet.Tables(0).Rows
                Dim category = New ManagedTicketCategory
                'Get data from the row (checks for column before adding)
                GetSetTableDataFromDataRow(row, category)
                categories.Add(category)
            Next
        End Using

        Return categories
    End Function

    Function Update(ticketCategory As IManagedTicketCategory) As Integer Implements IManagedTicketCategoryRepository.Update
        Dim helper = New SqlHelper("infocategory")
        AddQuickSetData(helper, ticketCategory)
        ' The match uses the category's current Id, and AddQuickSetData above also writes ID from
        ' that same value, so the row's key is written back unchanged.
        helper.AddQuickWhereData("ID", ticketCategory.Id, SqlHelper.ColumnTypes.SqlText)

        'Build our statement
        Dim statement = helper.BuildQuickUpdateSqlStatment(False)

        'Execute
        Return _sqlRepository.ExecuteInsertGetIdentifier(statement)
    End Function

    Private Sub AddQuickSetData(helper As SqlHelper, ticketCategory As IManagedTicketCategory)
        helper.AddQuickSetData("ID", ticketCategory.Id, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("CategoryName", ticketCategory.CategoryName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Description", ticketCategory.Description, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Each property is assigned only when its column is present, so an absent column leaves the
    ''' default of a new ManagedTicketCategory; a DBNull value in a present column makes CInt or
    ''' CStr throw.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, ticketCategory As IManagedTicketCategory)
        If row.Table.Columns.Contains("ID") Then
            ticketCategory.Id = CInt(row("ID"))
        End If
        If row.Table.Columns.Contains("CategoryName") Then
            ticketCategory.CategoryName = CStr(row("CategoryName"))
        End If
        If row.Table.Columns.Contains("Description") Then
            ticketCategory.Description = CStr(row("Description"))
        End If
    End Sub

End Class
