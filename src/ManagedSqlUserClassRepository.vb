' Stores user classes in the UserClasses table through SqlHelper statements that the injected
' IManagedSqlRepository runs, and keeps the users table's comma-separated ClientID lists in step
' with them. Each public method builds a fresh SqlHelper for its statement. Both reads use
' GetUserClassFromRow, which joins the two 64-bit permission columns into one BigInteger. Delete
' removes the class row and then strips its ID from users' ClientID lists; Update writes the row
' and then stamps the member users.
Imports System.Numerics

Public Class ManagedSqlUserClassRepository
    Implements IManagedUserClassRepository

    Private _db As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _db = argDb
        _context = context
    End Sub

    ''' <summary>
    ''' ClassID is not written, and the method returns whatever ExecuteInsertGetIdentifier gives for
    ''' this insert.
    ''' </summary>
    Public Function Create(entity As IManagedUserClass) As Integer Implements IManagedRepository(Of IManagedUserClass).Create
        Dim helper = New SqlHelper("UserClasses")
        helper.AddQuickSetData("Name", entity.UserClassName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Permissions", entity.UserClassPermissionLow, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PermissionsHigh", entity.UserClassPermissionHigh, SqlHelper.ColumnTypes.SqlText)
        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
    End Function

    Public Function Delete(entity As IManagedUserClass) As Integer Implements IManagedRepository(Of IManagedUserClass).Delete
        ' A Nothing entity returns 0 and neither table is touched.
        If entity Is Nothing Then Return 0
        Dim helper = New SqlHelper("UserClasses")
        helper.AddQuickWhereData("ClassID", entity.UserClassID, SqlHelper.ColumnTypes.SqlText)

        Dim retval = _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))

        ' Prefixing a comma makes ',id,' match whole entries only, so removing 5 leaves 15 alone.
        ' With ClientID '3,5,7,' and ID 5: CONCAT gives ',3,5,7,', REPLACE gives ',3,7,', and TRIM
        ' gives '3,7,'. An ID is matched only when a comma follows it.
        Dim sqlCleanupUserTable = $"UPDATE users SET `ClientID` = TRIM(LEADING ',' FROM REPLACE(CONCAT(',', `ClientID`), ',{entity.UserClassID},', ',')) WHERE CONCAT(',', `ClientID`) LIKE '%,{entity.UserClassID},%';"

        _db.ExecuteStatement(sqlCleanupUserTable)
        ' Removing a user's only class ('5,' becomes ',5,', then ',', then '') leaves an empty
        ' list, which this resets to '0,'. It must therefore run after the cleanup above.
        _db.ExecuteStatement("Update users SET `ClientID` = '0,' WHERE `ClientID` = '';")

        Return retval

    End Function

    Public Function GetAll() As IList(Of IManagedUserClass) Implements IManagedRepository(Of IManagedUserClass).GetAll
        Dim retval As New List(Of IManagedUserClass)


        Dim helper = New SqlHelper("UserClasses")
        ' The values are Nothing because these entries only name the selected columns. They must
        ' include the four that GetUserClassFromRow reads.
        helper.AddQuickSetData("ClassID", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Permissions", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PermissionsHigh", Nothing, SqlHelper.ColumnTypes.SqlText)


        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet())
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables.Item(0).Rows
                    retval.Add(GetUserClassFromRow(row))
                Next
            End If

        End Using

        Return retval
    End Function

    Public Function Update(entity As IManagedUserClass) As Integer Implements IManagedRepository(Of IManagedUserClass).Update
        Dim helper = New SqlHelper("UserClasses")
        helper.AddQuickSetData("Name", entity.UserClassName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PermissionsHigh", entity.UserClassPermissionHigh, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Permissions", entity.UserClassPermissionLow, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickWhereData("ClassID", entity.UserClassID, SqlHelper.ColumnTypes.SqlText)

        Dim ret = _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))

        ' This runs after the class row is written. It stamps Last_date on users whose ClientID
        ' list holds the class ID.
        UpdateUserLastDateForUserClass(entity.UserClassID)
        Return ret
    End Function

    ''' <summary>
    ''' The argument is matched against ClassID. The method returns Nothing when no row comes back
    ''' and otherwise maps the first row.
    ''' </summary>
    Public Function GetUserClass(userID As Integer) As IManagedUserClass Implements IManagedUserClassRepository.GetUserClass
        Dim retval As IManagedUserClass = Nothing

        Dim helper = New SqlHelper("UserClasses")
        helper.AddQuickSetData("ClassID", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Permissions", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PermissionsHigh", Nothing, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickWhereData("ClassID", userID, SqlHelper.ColumnTypes.SqlText)


        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet())
            If SqlHelper.IsDataSetPopulated(ds) Then
                retval = GetUserClassFromRow(ds.Tables.Item(0).Rows(0))

            End If

        End Using

        Return retval


    End Function

    Private Function GetUserClassFromRow(dataRow As DataRow) As IManagedUserClass
        Dim tempUserClass = New ManagedUserClass

        Dim permissionHigh = Convert.ToUInt64(dataRow("PermissionsHigh"))
        Dim permissionLow = Convert.ToUInt64(dataRow("Permissions"))
        ' The 16 bytes are the low word followed by the high word, which BigInteger reads as
        ' little-endian two's complement on a little-endian machine. For example, low 1 and high 2
        ' give 2×2^64+1, and a high word with its top bit set gives a negative value.
        Dim tempBigIntegerParts As New List(Of Byte)(BitConverter.GetBytes(permissionLow))
        tempBigIntegerParts.AddRange(BitConverter.GetBytes(permissionHigh))
        tempUserClass.UserClassPermission = New BigInteger(tempBigIntegerParts.ToArray)


        tempUserClass.UserClassID = CInt(dataRow("ClassID"))
        tempUserClass.UserClassName = dataRow("Name").ToString()

        Return tempUserClass
    End Function

    Private Sub UpdateUserLastDateForUserClass(ClassID As Integer)
        ' The leading comma makes the LIKE match whole IDs only, so class 5 matches ',3,5,7,' but
        ' not ',15,'.
        Dim sql = $"UPDATE users SET Last_date=NOW() WHERE CONCAT(',', `ClientID`) LIKE '%,{ClassID},%';"
        _db.ExecuteStatement(sql)
    End Sub

End Class
