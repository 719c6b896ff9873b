''' <summary>
''' Extends the SQL contract with committing a DataTable against its source SQL and key column
''' names, optionally with an original table and an integer defaulting to 0. A separate interface
''' offers Task-returning SQL calls.
''' </summary>
Public Interface IManagedSqlRepository2
    Inherits IManagedSqlRepository

    Sub CommitDataTable(argDataTable As DataTable, argOrignialSql As String, keys As List(Of String), Optional argOriginalDataTable As DataTable = Nothing, Optional argOnlyDoThisCommand As Integer = 0)

End Interface

Public Interface IManagedSqlRepositoryAsync
    Function RetrieveDataSetAsync(argSql As String) As Task(Of DataSet)
    Function ExecuteInsertGetIdentifierAsync(argSql As String) As Task(Of Integer)
    Function ExecuteStatementAsync(argSql As String) As Task

End Interface
