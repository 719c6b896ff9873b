Imports EvvaLin.Interfaces

Namespace Data

    Public Class ConnectionTests

        <Fact>
        Public Sub Connection_RunsParameterizedBatchesAndWrapsErrors()
            Using c = TestDatabase.Factory.CreateConnection(TestDatabase.Settings)
                Dim q As New ParameterizedQuery With {.Query = "SELECT @a; SELECT CONCAT(@a, @a) WHERE 1=0"}
                q.Parameters.Add(New QueryParameter("@a", "x'y"))
                Dim ds = c.ExecuteQuery(q)
                Assert.Equal(2, ds.Tables.Count)
                Assert.Equal("x'y", ds.Tables(0).Rows(0)(0))
                Assert.Equal(0, ds.Tables(1).Rows.Count)
                Assert.Null(c.ExecuteScalarQuery("SELECT NULL"))
                Assert.Equal("2", c.ExecuteScalarQuery("SELECT 1+1"))
                Assert.Throws(Of DatabaseAccessException)(Function() c.ExecuteQuery("SELECT * FROM no_such_table"))
            End Using
        End Sub

        <Fact>
        Public Sub Repository_InsertGivesNewIdAndUpdateGivesRowsAffected()
            Dim sql = TestDatabase.Sql
            Dim id = sql.ExecuteInsertGetIdentifier("INSERT INTO Properties (Name, Value) VALUES (UUID(), 'a')")
            Assert.Equal(1, id)
            Dim first = sql.ExecuteInsertGetIdentifier("INSERT INTO AlertTemplate (Name) VALUES ('t')")
            Assert.Equal(first + 1, sql.ExecuteInsertGetIdentifier("INSERT INTO AlertTemplate (Name) VALUES ('t')"))
            Assert.Equal(2, sql.ExecuteInsertGetIdentifier($"UPDATE AlertTemplate SET Comment='c' WHERE AlertActionID IN ({first},{first + 1})"))
        End Sub

    End Class

End Namespace
