Imports EvvaLin.Interfaces

Namespace Data

    ''' <summary>
    ''' Runs both a raw connection from TestDatabase.Factory and the TestDatabase.Sql repository
    ''' against the live test database.
    ''' </summary>
    Public Class ConnectionTests

        <Fact>
        Public Sub Connection_RunsParameterizedBatchesAndWrapsErrors()
            Using c = TestDatabase.Factory.CreateConnection(TestDatabase.Settings)
                ' The second statement returns no rows because of WHERE 1=0, yet it still yields a
                ' table; @a is used three times in one parameter.
                Dim q As New ParameterizedQuery With {.Query = "SELECT @a; SELECT CONCAT(@a, @a) WHERE 1=0"}
                ' The value contains a single quote and is bound as a parameter, so it must come
                ' back unchanged.
                q.Parameters.Add(New QueryParameter("@a", "x'y"))
                Dim ds = c.ExecuteQuery(q)
                Assert.Equal(2, ds.Tables.Count)
                Assert.Equal("x'y", ds.Tables(0).Rows(0)(0))
                Assert.Equal(0, ds.Tables(1).Rows.Count)
                ' An SQL NULL comes back as Nothing.
                Assert.Null(c.ExecuteScalarQuery("SELECT NULL"))
                ' The scalar result must equal the string "2", not a number.
                Assert.Equal("2", c.ExecuteScalarQuery("SELECT 1+1"))
                ' A server error on a missing table surfaces as DatabaseAccessException.
                Assert.Throws(Of DatabaseAccessException)(Function() c.ExecuteQuery("SELECT * FROM no_such_table"))
            End Using
        End Sub

        <Fact>
        Public Sub Repository_InsertGivesNewIdAndUpdateGivesRowsAffected()
            Dim sql = TestDatabase.Sql
            ' UUID() gives the row a new Name on every run.
            Dim id = sql.ExecuteInsertGetIdentifier("INSERT INTO Properties (Name, Value) VALUES (UUID(), 'a')")
            Assert.Equal(1, id)
            Dim first = sql.ExecuteInsertGetIdentifier("INSERT INTO AlertTemplate (Name) VALUES ('t')")
            ' Two inserts in a row must return ids one apart.
            Assert.Equal(first + 1, sql.ExecuteInsertGetIdentifier("INSERT INTO AlertTemplate (Name) VALUES ('t')"))
            ' The same method, given an UPDATE over both rows, returns the affected row count of 2
            ' instead of an id.
            Assert.Equal(2, sql.ExecuteInsertGetIdentifier($"UPDATE AlertTemplate SET Comment='c' WHERE AlertActionID IN ({first},{first + 1})"))
        End Sub

        <Fact>
        Public Sub Connection_RefusedLoginComesOutAsDatabaseAccessException()
            Dim settings As New EvvaLinConnectionSettings With {.ServerName = TestDatabase.Settings.ServerName, .Port = TestDatabase.Settings.Port,
                .Database = TestDatabase.Settings.Database, .Username = "no_such_user", .Password = "wrong"}
            ' Creating the connection with bad credentials does not throw; the refusal only shows
            ' up at the first query.
            Using c = TestDatabase.Factory.CreateConnection(settings)
                Dim ex = Assert.Throws(Of DatabaseAccessException)(Function() c.ExecuteScalarQuery("SELECT 1"))
                ' The server's access-denied text is carried in the wrapped message.
                Assert.Contains("Access denied for user 'no_such_user'", ex.Message)
            End Using
        End Sub

        <Fact>
        Public Sub Repository_AsyncCallsRunAndTheirFailuresComeOutOfTheTask()
            Dim sql = TestDatabase.Sql
            ' A per-run GUID name ensures the row read back was written by this test.
            Dim name = Guid.NewGuid().ToString()
            sql.ExecuteStatementAsync($"INSERT INTO Properties (Name, Value) VALUES ('{name}', 'a')").Wait()
            Assert.Equal("a", sql.RetrieveDataSetAsync($"SELECT Value FROM Properties WHERE Name='{name}'").Result.Tables(0).Rows(0)(0))
            ' The async failure comes out of Wait as an AggregateException, and the inner
            ' exception must be the same DatabaseAccessException the sync path throws.
            Dim failed = Assert.Throws(Of AggregateException)(Sub() sql.ExecuteInsertGetIdentifierAsync("INSERT INTO no_such_table VALUES (1)").Wait())
            Assert.IsType(Of DatabaseAccessException)(failed.InnerException)
        End Sub

    End Class

End Namespace
