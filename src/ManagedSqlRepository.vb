''' <summary>
''' The raw-SQL repository that ManagedSqlContext reads and writes through (MySQL/MariaDB):
''' New ManagedSqlContext(New ManagedSqlRepository(cs), New ManagedSqlRepository(cs)).
''' Each call opens a pooled connection and closes it again.
''' </summary>
Public Class ManagedSqlRepository
    Implements IManagedSqlRepository, IManagedSqlRepositoryAsync

    ''' <summary>
    ''' The connection string is fixed at construction, and every call opens a fresh
    ''' EvvaLinConnection with it.
    ''' </summary>
    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Sub New(settings As IEvvaLinConnectionSettings)
        ' The settings are turned into a string once. Later changes to the settings object do not
        ' reach this repository.
        Me.New(EvvaLinConnectionSettings.ToConnectionString(settings))
    End Sub

    ''' <summary>A DataTable per result set.</summary>
    Public Function RetrieveDataSet(argSql As String) As DataSet Implements IManagedSqlRepository.RetrieveDataSet
        ' The connection is disposed when the method returns, after the DataSet has been filled
        ' completely.
        Using c As New EvvaLinConnection(_connectionString)
            Return c.ExecuteQuery(argSql)
        End Using
    End Function

    ''' <summary>The new AUTO_INCREMENT id after an INSERT, else the number of rows affected.</summary>
    Public Function ExecuteInsertGetIdentifier(argSql As String) As Integer Implements IManagedSqlRepository.ExecuteInsertGetIdentifier
        Using c As New EvvaLinConnection(_connectionString)
            ' An INSERT that produces id 42 returns 42. An UPDATE touching 3 rows leaves
            ' LastInsertedId at 0 or less, so it returns 3. An id above Int32.MaxValue makes CInt
            ' throw OverflowException, which Run does not wrap.
            Return c.Run(argSql, Nothing, Function(cmd)
                                              Dim affected = cmd.ExecuteNonQuery()
                                              Return If(cmd.LastInsertedId > 0, CInt(cmd.LastInsertedId), affected)
                                          End Function)
        End Using
    End Function

    Public Sub ExecuteStatement(argSql As String) Implements IManagedSqlRepository.ExecuteStatement
        Using c As New EvvaLinConnection(_connectionString)
            c.ExecuteNonQuery(argSql)
        End Using
    End Sub

    Public Function RetrieveDataSetAsync(argSql As String) As Task(Of DataSet) Implements IManagedSqlRepositoryAsync.RetrieveDataSetAsync
        ' Each async method runs its synchronous twin on a thread-pool thread and so uses its own
        ' connection.
        Return Task.Run(Function() RetrieveDataSet(argSql))
    End Function

    Public Function ExecuteInsertGetIdentifierAsync(argSql As String) As Task(Of Integer) Implements IManagedSqlRepositoryAsync.ExecuteInsertGetIdentifierAsync
        Return Task.Run(Function() ExecuteInsertGetIdentifier(argSql))
    End Function

    Public Function ExecuteStatementAsync(argSql As String) As Task Implements IManagedSqlRepositoryAsync.ExecuteStatementAsync
        Return Task.Run(Sub() ExecuteStatement(argSql))
    End Function
End Class
