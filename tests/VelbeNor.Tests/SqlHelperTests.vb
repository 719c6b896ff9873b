Imports System.Globalization

Public Class SqlHelperTests

    Private Enum Sample
        First = 1
        Second = 7
    End Enum

    <Fact>
    Public Sub InsertWritesValuesByRuntimeType()
        Dim helper As New SqlHelper("Possibilities")
        ' A quote and a backslash are each escaped with a backslash: O'Brien\x becomes
        ' O\'Brien\\x.
        helper.AddQuickSetData("Name", "O'Brien\x", SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Price", 12.5, SqlHelper.ColumnTypes.SqlDouble)
        ' Values given without a column type are written by their runtime type: True as 1, the
        ' enum as its number 7.
        helper.AddQuickSetData("Active", True)
        helper.AddQuickSetData("LastUpdate", New Date(2020, 12, 31, 13, 2, 3), SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("Kind", Sample.Second)
        ' A Nothing without a column type is written as an empty string, while the one typed as a
        ' date below becomes NULL.
        helper.AddQuickSetData("Note", Nothing)
        helper.AddQuickSetData("Due", Nothing, SqlHelper.ColumnTypes.SqlDateTime)
        ' A name that already has backquotes does not get a second pair; DBNull is written as
        ' NULL.
        helper.AddQuickSetData("`Interval`", DBNull.Value)

        Dim previous = CultureInfo.CurrentCulture
        ' German culture uses a decimal comma, so the expected 12.5 shows that numbers and dates
        ' are written without regard to the current culture.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("INSERT INTO `Possibilities` (`Name`,`Price`,`Active`,`LastUpdate`,`Kind`,`Note`,`Due`,`Interval`) " &
                         "VALUES ('O\'Brien\\x',12.5,1,'2020-12-31 13:02:03',7,'',NULL,NULL);",
                         helper.BuildQuickInsertSqlStatment(False, False))
        Finally
            ' The culture is put back in Finally so later tests on this thread are not affected,
            ' even when the assertion fails.
            CultureInfo.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub UpdateDeleteAndSelectUseTheWhereData()
        Dim helper As New SqlHelper("groupagents")
        helper.AddQuickSetData("Name", "x")
        helper.AddQuickSetData("Master", False)
        ' The expected statement writes 4 unquoted even though SqlText is given.
        helper.AddQuickWhereData("GroupId", 4, SqlHelper.ColumnTypes.SqlText)
        ' A Nothing where value turns into IS NULL, not an equality test.
        helper.AddQuickWhereData("SearchId", Nothing)

        Assert.Equal("UPDATE `groupagents` SET `Name` = 'x',`Master` = 0 WHERE `GroupId` = 4 AND `SearchId` IS NULL;",
                     helper.BuildQuickUpdateSqlStatment())
        Assert.Equal("DELETE FROM `groupagents` WHERE `GroupId` = 4 AND `SearchId` IS NULL;",
                     helper.BuildQuickDeleteSqlStatment(False))
        ' The select lists the set columns, with the same where data as the update and the delete.
        Assert.Equal("SELECT `Name`,`Master` FROM `groupagents` WHERE `GroupId` = 4 AND `SearchId` IS NULL;",
                     helper.BuildQuickSelectStatmenet())
    End Sub

    <Fact>
    Public Sub BuildSelectStatementTakesArrayOrSeparateColumns()
        ' Column names are backquoted (needed for 64bit, which starts with a digit), and the where
        ' text is added as given, without backquotes.
        Assert.Equal("SELECT `64bit`,`Name` FROM `Inv_processor` WHERE ComputerID=42",
                     SqlHelper.BuildSelectStatement("Inv_processor", "ComputerID=42", {"64bit", "Name"}))
        ' An empty where string leaves out WHERE, and the columns can also be passed one by one.
        Assert.Equal("SELECT `DeviceId`,`Name` FROM `NetworkDevices`",
                     SqlHelper.BuildSelectStatement("NetworkDevices", "", "DeviceId", "Name"))
    End Sub

    <Fact>
    Public Sub IntegerListsRoundTripThroughCsv()
        ' Each number is followed by a comma, the last one too; Nothing gives an empty string.
        Assert.Equal("3,7,12,", SqlHelper.IntegerListToCSV(New List(Of Integer) From {3, 7, 12}))
        Assert.Equal("", SqlHelper.IntegerListToCSV(Nothing))
        ' Parsing skips the trailing comma, so the list round-trips.
        Assert.Equal(New List(Of Integer) From {3, 7, 12}, SqlHelper.CSVToIntegerList("3,7,12,"))
        Assert.Empty(SqlHelper.CSVToIntegerList(Nothing))
    End Sub

    <Fact>
    Public Sub IsDataSetPopulatedNeedsARow()
        ' A data set counts as populated only when its first table holds a row; having no tables
        ' or an empty table gives False.
        Dim ds As New DataSet()
        Assert.False(SqlHelper.IsDataSetPopulated(Nothing))
        Assert.False(SqlHelper.IsDataSetPopulated(ds))
        ds.Tables.Add().Columns.Add("A")
        Assert.False(SqlHelper.IsDataSetPopulated(ds))
        ds.Tables(0).Rows.Add(1)
        Assert.True(SqlHelper.IsDataSetPopulated(ds))
    End Sub
End Class
