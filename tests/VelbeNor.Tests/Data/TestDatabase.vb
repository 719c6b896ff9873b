' The test database: a MariaDB loaded with src/Schema.sql, found through the environment
' (VELBENOR_DB_HOST, _PORT, _NAME, _USER, _PASSWORD; defaults 127.0.0.1, 3306, velbenor_test,
' root, empty). Tests make their own rows. Tests that empty a table go in the "Database"
' collection, which runs alone.
Namespace Data

    Public NotInheritable Class TestDatabase
        Private Sub New()
        End Sub

        Private Shared Function Env(name As String, fallback As String) As String
            Dim value = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrEmpty(value), fallback, value)
        End Function

        Public Shared ReadOnly Settings As New EvvaLinConnectionSettings With {
            .ServerName = Env("VELBENOR_DB_HOST", "127.0.0.1"),
            .Port = CInt(Env("VELBENOR_DB_PORT", "3306")),
            .Database = Env("VELBENOR_DB_NAME", "velbenor_test"),
            .Username = Env("VELBENOR_DB_USER", "root"),
            .Password = Env("VELBENOR_DB_PASSWORD", "")}

        Public Shared ReadOnly Factory As New EvvaLinConnectionFactory

        ''' <summary>Raw SQL for a test's own rows.</summary>
        Public Shared ReadOnly Sql As New ManagedSqlRepository(Settings)

        Public Shared Function NewContext() As ManagedSqlContext
            Return New ManagedSqlContext(Sql, Sql)
        End Function
    End Class

    <CollectionDefinition("Database", DisableParallelization:=True)>
    Public Class DatabaseCollection
    End Class

End Namespace
