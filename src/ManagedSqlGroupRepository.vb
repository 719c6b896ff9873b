' Maps rows of the mastergroups table to ManagedGroup objects and back, running every statement
' through the injected IManagedSqlRepository. Reads build a SqlHelper, list the columns with
' AddGroupQuickSetSelectData, optionally add a GroupId filter, then copy each result row into a
' new group through PopulateGroupFromDataRow. Writes fill the helper from a group with
' PopulateHelperFromGroup, and updates and deletes add a filter on the group id. The column list,
' the row reader and the writer name the same nine columns, so a column added to one of them has
' to be added to the other two.
Imports Interfaces

Public Class ManagedSqlGroupRepository
    Implements IManagedGroupRepository
    ''' <summary>
    ''' Runs every statement built in this class; assigned once in the constructor and shared by all
    ''' methods.
    ''' </summary>
    Dim _db As IManagedSqlRepository
    Dim _context As IContext

    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _db = argDb
        _context = context
    End Sub


    ''' <summary>
    ''' Returns Nothing when the query yields no data set, no table or no row; if several rows
    ''' match, only the first is used.
    ''' </summary>
    Public Function GetGroupById(argId As Integer) As IManagedGroup Implements IManagedGroupRepository.GetGroupById
        Dim resultGroup As ManagedGroup = Nothing
        Dim helper As New SqlHelper("mastergroups")
        AddGroupQuickSetSelectData(helper)
        helper.AddQuickWhereData("GroupId", argId, SqlHelper.ColumnTypes.SqlText)

        ' The Using block disposes the data set once the row has been copied into the group, so
        ' nothing returned to the caller refers to it.
        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    resultGroup = New ManagedGroup
                    PopulateGroupFromDataRow(ds.Tables(0).Rows(0), resultGroup)
                End If

            End If
        End Using

        Return resultGroup
    End Function

    ''' <summary>
    ''' The identifier returned by the insert is written back onto the passed entity and then
    ''' returned, so the caller's own object carries its new GroupId afterwards.
    ''' </summary>
    Public Function Create(entity As IManagedGroup) As Integer Implements IManagedRepository(Of IManagedGroup).Create
        Dim helper As New SqlHelper("mastergroups")
        ' GroupID is among the inserted columns, so the entity's current GroupId value is sent
        ' with the insert as well.
        PopulateHelperFromGroup(helper, entity)
        entity.GroupId = _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        Return entity.GroupId
    End Function

    Public Function Delete(entity As IManagedGroup) As Integer Implements IManagedRepository(Of IManagedGroup).Delete
        Dim helper As New SqlHelper("mastergroups")
        ' Deletes by GroupId alone; every other field of the entity is ignored.
        helper.AddQuickWhereData("GroupId", entity.GroupId, SqlHelper.ColumnTypes.SqlText)
        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query yields no data set or no table; each
    ''' row becomes its own ManagedGroup in the order the table returns them.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedGroup) Implements IManagedGroupRepository.GetAll
        Dim result As New List(Of IManagedGroup)
        Dim helper As New SqlHelper("mastergroups")
        AddGroupQuickSetSelectData(helper)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then

                For Each row As DataRow In ds.Tables(0).Rows
                    Dim newgroup As New ManagedGroup
                    PopulateGroupFromDataRow(row, newgroup)
                    result.Add(newgroup)
                Next
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Every column, GroupID included, is written, so any field not set on the entity still
    ''' overwrites the stored value.
    ''' </summary>
    Public Function Update(entity As IManagedGroup) As Integer Implements IManagedRepository(Of IManagedGroup).Update
        Dim helper As New SqlHelper("mastergroups")
        PopulateHelperFromGroup(helper, entity)
        helper.AddQuickWhereData("GroupID", entity.GroupId, SqlHelper.ColumnTypes.SqlText)
        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function


    ''' <summary>
    ''' Registers the nine column names the reads select, each with a Nothing value;
    ''' PopulateGroupFromDataRow reads these same names, and DataRow.Item throws for a name the
    ''' result does not contain.
    ''' </summary>
    Private Sub AddGroupQuickSetSelectData(argHelper As SqlHelper)
        argHelper.AddQuickSetData("AutoJoinScript", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupID", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ParentID", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("FullName", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Master", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupType", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Template", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Priority", Nothing, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' CInt throws InvalidCastException on a NULL (DBNull) column, so the seven integer columns
    ''' must be filled; Name and FullName become an empty string for NULL because DBNull.ToString
    ''' returns one.
    ''' </summary>
    Private Sub PopulateGroupFromDataRow(argRow As DataRow, argGroup As IManagedGroup)
        argGroup.AutoJoinScriptId = CInt(argRow.Item("AutoJoinScript"))
        argGroup.GroupId = CInt(argRow.Item("GroupID"))
        argGroup.ParentId = CInt(argRow.Item("ParentID"))
        argGroup.Priority = CInt(argRow.Item("Priority"))
        argGroup.Master = CInt(argRow.Item("Master"))
        argGroup.GroupType = CInt(argRow.Item("GroupType"))
        argGroup.TemplateId = CInt(argRow.Item("Template"))
        argGroup.Name = argRow.Item("Name").ToString
        argGroup.FullName = argRow.Item("FullName").ToString
    End Sub

    ''' <summary>
    ''' A Nothing group adds no columns and the method returns quietly.
    ''' </summary>
    Private Sub PopulateHelperFromGroup(argHelper As SqlHelper, argGroup As IManagedGroup)
        If argGroup Is Nothing Then Exit Sub
        argHelper.AddQuickSetData("AutoJoinScript", argGroup.AutoJoinScriptId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupID", argGroup.GroupId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ParentID", argGroup.ParentId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", argGroup.Name, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("FullName", argGroup.FullName, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Master", argGroup.Master, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupType", argGroup.GroupType, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Template", argGroup.TemplateId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Priority", argGroup.Priority, SqlHelper.ColumnTypes.SqlText)
    End Sub

End Class
