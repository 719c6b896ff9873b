Imports Interfaces
''' <summary>
''' Reads alert templates from the AlertTemplate table.
''' </summary>
Public Class ManagedSqlAlertTemplateRepository
    Implements IManagedAlertTemplateRepository
    ''' <summary>
    ''' Every method in this class sends its SQL through this object, one statement per call.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    ''' <summary>
    ''' The SQL repository passed here runs every statement this class builds, so it must be set
    ''' before any method is called.
    ''' </summary>
    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub
    ''' <summary>
    ''' Returns Nothing when no row matches; otherwise the first row is used. The ID comes from the
    ''' argument, so it is set before loading.
    ''' </summary>
    Public Function GetByAlertActionId(alertActionId As Integer) As IManagedAlertTemplate Implements IManagedAlertTemplateRepository.GetByAlertActionId
        ' Each method builds its own SqlHelper for the AlertTemplate table, so no query state
        ' carries over from one call to the next.
        Dim sqlHelp As New SqlHelper("AlertTemplate")
        Dim alertTemplate As New ManagedAlertTemplate
        alertTemplate.AlertActionID = alertActionId

        ' These register the columns that are read back below. Name and Comment still hold the new
        ' object's defaults at this point.
        sqlHelp.AddQuickSetData("AlertActionId", alertTemplate.AlertActionID, SqlHelper.ColumnTypes.SqlText)
        sqlHelp.AddQuickSetData("Name", alertTemplate.Name, SqlHelper.ColumnTypes.SqlText)
        sqlHelp.AddQuickSetData("Comment", alertTemplate.Comment, SqlHelper.ColumnTypes.SqlText)
        ' The filter binds the argument as an integer. For example, passing 42 selects rows whose
        ' AlertActionId is 42.
        sqlHelp.AddQuickWhereData("AlertActionId", alertActionId, SqlHelper.ColumnTypes.SqlInteger)
        Dim sql As String = sqlHelp.BuildQuickSelectStatmenet()
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If (Not SqlHelper.IsDataSetPopulated(ds)) Then Return Nothing
            ' Only Name and Comment are copied back from the row, so AlertActionID keeps the value
            ' taken from the argument.
            Dim row As DataRow = ds.Tables(0).Rows(0)
            alertTemplate.Name = row("Name")
            alertTemplate.Comment = row("Comment")
        End Using
        Return alertTemplate
    End Function
    Public Function Create(entity As IManagedAlertTemplate) As Integer Implements IManagedAlertTemplateRepository.Create
        Dim sqlHelp As New SqlHelper("AlertTemplate")
        ' The ID column is left out of the insert, and its value comes back from
        ' ExecuteInsertGetIdentifier instead.
        sqlHelp.AddQuickSetData("Name", entity.Name, SqlHelper.ColumnTypes.SqlText)
        sqlHelp.AddQuickSetData("Comment", entity.Comment, SqlHelper.ColumnTypes.SqlText)
        ' The returned identifier is written into the caller's entity, so the passed object
        ' changes as well as the return value.
        entity.AlertActionID = _sqlRepository.ExecuteInsertGetIdentifier(sqlHelp.BuildQuickInsertSqlStatment(False, False))
        Return entity.AlertActionID
    End Function

    ''' <summary>
    ''' Only the entity's AlertActionID is used to choose the row. The result is whatever
    ''' ExecuteInsertGetIdentifier returns for the delete statement.
    ''' </summary>
    Public Function Delete(entity As IManagedAlertTemplate) As Integer Implements IManagedRepository(Of IManagedAlertTemplate).Delete
        Dim sqlHelp As New SqlHelper("AlertTemplate")
        sqlHelp.AddQuickWhereData("AlertActionId", entity.AlertActionID, SqlHelper.ColumnTypes.SqlInteger)
        Return _sqlRepository.ExecuteInsertGetIdentifier(sqlHelp.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Returns an empty list when the table has no rows. AlertActionId, Name and Comment are
    ''' assigned straight from each row.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedAlertTemplate) Implements IManagedAlertTemplateRepository.GetAll
        Dim alertTemplateList As New List(Of IManagedAlertTemplate)
        ' All three columns are named here so that the lookups by name below find them in each
        ' row.
        Dim sql As String = SqlHelper.BuildSelectStatement("AlertTemplate", "", New String() {"AlertActionId", "Name", "Comment"})

        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' A new ManagedAlertTemplate is created for each row and added in the order the
                ' DataSet returns the rows.
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim alertTemplate As New ManagedAlertTemplate
                    alertTemplate.AlertActionID = row("AlertActionId")
                    alertTemplate.Name = row("Name")
                    alertTemplate.Comment = row("Comment")
                    alertTemplateList.Add(alertTemplate)
                Next
            End If
        End Using

        Return alertTemplateList
    End Function

    Public Function Update(entity As IManagedAlertTemplate) As Integer Implements IManagedAlertTemplateRepository.Update
        Dim sqlHelp As New SqlHelper("AlertTemplate")
        ' Name and Comment are both overwritten, while AlertActionId is used only to pick the row
        ' and is left unchanged.
        sqlHelp.AddQuickSetData("Name", entity.Name, SqlHelper.ColumnTypes.SqlText)
        sqlHelp.AddQuickSetData("Comment", entity.Comment, SqlHelper.ColumnTypes.SqlText)
        sqlHelp.AddQuickWhereData("AlertActionId", entity.AlertActionID, SqlHelper.ColumnTypes.SqlInteger)
        ' The result is whatever ExecuteInsertGetIdentifier yields for the update statement.
        Return _sqlRepository.ExecuteInsertGetIdentifier(sqlHelp.BuildQuickUpdateSqlStatment(False))
    End Function

End Class
