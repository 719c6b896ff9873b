Imports EvvaLin.Interfaces
Imports VelbeNor.Tests.Data

Namespace Search

    ''' <summary>Rows for the search tests, and a search run against them.</summary>
    Friend Module SearchDb

        ''' <summary>Inserts one row from name/value pairs (values as parameters); gives the new id.</summary>
        Function Insert(table As String, ParamArray pairs() As Object) As Integer
            Dim q As New ParameterizedQuery
            Dim names As New List(Of String)
            For i = 0 To pairs.Length - 1 Step 2
                names.Add(CStr(pairs(i)))
                q.Parameters.Add(New QueryParameter("@p" & i, CStr(pairs(i + 1))))
            Next
            q.Query = $"INSERT INTO {table} ({String.Join(",", names)}) VALUES ({String.Join(",", q.Parameters.Select(Function(p) p.Name))}); SELECT LAST_INSERT_ID()"
            Using c = TestDatabase.Factory.CreateConnection(TestDatabase.Settings)
                Return CInt(c.ExecuteScalarQuery(q))
            End Using
        End Function

        ''' <summary>A search with an And root whose first child matches the test's marker.</summary>
        Function NewSearch(markerKey As String, marker As String) As AbstractSearch
            Dim s As New AbstractSearch
            s.SetAsAndSearch()
            s.RootNode.AddEvvaLinObjectComparisonNode(markerKey, EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals, marker)
            Return s
        End Function

        ''' <summary>The ids (first column) of the rows the search's SELECT returns, sorted.</summary>
        Function Run(target As Enums.AbstractSearchTargets, search As AbstractSearch) As Integer()
            Dim sql = TestDatabase.NewContext().ConvertAbstractSearchToSql(target, search, True)
            Return TestDatabase.Sql.RetrieveDataSet(sql).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).OrderBy(Function(i) i).ToArray()
        End Function

    End Module

End Namespace
