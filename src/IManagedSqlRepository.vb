''' <summary>
''' Runs raw SQL to fill a DataSet, to insert and return an identifier, or to execute a statement.
''' </summary>
Public Interface IManagedSqlRepository
    Function RetrieveDataSet(argSql As String) As DataSet
    Function ExecuteInsertGetIdentifier(argSql As String) As Integer
    Sub ExecuteStatement(argSql As String)
End Interface
