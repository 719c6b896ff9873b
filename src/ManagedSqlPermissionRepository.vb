''' <summary>
''' Reads, creates and deletes permission rows in the Permissions table by building SQL text and
''' handing it to the injected IManagedSqlRepository. Create runs four statements in a fixed order.
''' It reserves the next PermID, looks up a client id in Properties, inserts copied
''' ClassID/Permission rows under the new id, and then reads back to confirm those rows exist.
''' GetAll maps each returned row to a ManagedPermission. Delete removes the rows that match both
''' PermID and ClassID, so one permission id can span several ClassID rows.
''' </summary>
Public Class ManagedSqlPermissionRepository
    Implements IManagedPermissionRepository

#Region "Locals"
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext
#End Region

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Public Function Create() As Integer Implements IManagedPermissionRepository.Create
        Dim PermId As Integer = 0
        Dim sql As String

        ' The new id is one past the current maximum. IFNULL turns an empty table into 0+1 = 1,
        ' and a maximum of 7 gives 8.
        sql = String.Format("SELECT IFNULL(MAX({0}),0)+1 FROM {1}", "PermID", "Permissions")
        Using ds = _sqlRepository.RetrieveDataSet(sql)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first cell is converted implicitly to Integer. If nothing comes
                        ' back, PermId stays 0.
                        PermId = ds.Tables(0).Rows(0).Item(0)
                    End If
                End If
            End If
        End Using

        Dim helper As New SqlHelper("Properties")

        sql = SqlHelper.BuildSelectStatement("Properties", String.Format("{0} = 'ImportedClientPermissionID'", "Name"), {"Value"})
        ' Defaults to 1 when Properties has no ImportedClientPermissionID row. If several rows
        ' match, the loop leaves the Value of the last one.
        Dim clientId As Integer = 1
        Using ds = _sqlRepository.RetrieveDataSet(sql)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            clientId = row("Value")
                        Next
                    End If
                End If
            End If
        End Using

        ' Copies ClassID and Permission pairs selected through the Clients join for clientId, and
        ' gives every copied row the new PermId. A permission set is therefore a group of rows
        ' that share one PermID.
        sql = String.Format("INSERT INTO {0} ({1},{2},{3}) (SELECT {4}, {0}.{2},{0}.{3} FROM {5} JOIN {0} ON {0}={1} WHERE {5}.{6} = {7});",
                               "Permissions",
                               "PermID",
                               "ClassID",
                               "Permission",
                               PermId,
                               "Clients",
                               "ClientID",
                               clientId)

        _sqlRepository.ExecuteStatement(sql)

        helper = New SqlHelper()
        sql = SqlHelper.BuildSelectStatement("Permissions", String.Format("PermId = {0}", PermId), {"PermID"})
        Using ds = _sqlRepository.RetrieveDataSet(sql)
            ' If the insert produced no rows under PermId, 0 is returned instead, which tells the
            ' caller that nothing was created.
            If ds Is Nothing OrElse ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                PermId = 0
            End If
        End Using

        Return PermId

    End Function

    Public Function GetAll() As System.Collections.Generic.List(Of IManagedPermission) Implements IManagedPermissionRepository.GetAll
        Dim ListToReturn As New List(Of IManagedPermission)
        Dim sql As String

        Dim helper As New SqlHelper()

        sql = SqlHelper.BuildSelectStatement("Permissions", "", {"PermID", "ClassID", "Permission"})
        Using ds = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim permission As New ManagedPermission
                    ' Each column is converted implicitly, so these columns must hold non-null
                    ' values of a compatible type.
                    permission.PermID = row("PermID")
                    permission.ClassID = row("ClassID")
                    permission.Permission = row("Permission")
                    ListToReturn.Add(permission)
                Next

            End If
        End Using
        Return ListToReturn
    End Function

    Public Sub Delete(ManagedPermission As IManagedPermission) Implements IManagedPermissionRepository.Delete
        Dim helper As New SqlHelper("Permissions")

        ' Both keys are matched, so only one class's entry within a permission set is removed.
        helper.AddQuickWhereData("PermID", ManagedPermission.PermID)
        helper.AddQuickWhereData("ClassID", ManagedPermission.ClassID)

        Dim sql As String = helper.BuildQuickDeleteSqlStatment
        ' The delete text runs through ExecuteInsertGetIdentifier, and its return value is
        ' ignored.
        _sqlRepository.ExecuteInsertGetIdentifier(sql)

    End Sub
End Class
