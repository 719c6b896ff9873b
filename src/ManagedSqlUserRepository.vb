''' <summary>
''' Reads and writes rows of the users table through SqlHelper statements that the injected
''' IManagedSqlRepository runs, mapping each row to a ManagedUser. Writes go through
''' AddUserToHelper, and reads go through AddUserSelectColumns plus GetUserFromRow, so the three
''' must list the same columns under the same names. Three list properties are stored as
''' comma-separated text: UserClasses in ClientID, PreferredClients in Permissions, and Groups in
''' Secondary. ManagedSqlUserClassRepository also rewrites ClientID when a class is deleted and
''' stamps Last_date when a class is updated.
''' </summary>
Public Class ManagedSqlUserRepository
    Implements IManagedUserRepository

    Private _db As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _db = argDb
        _context = context
    End Sub

    ''' <summary>
    ''' Looks a user up by UserID and returns Nothing if no row comes back.
    ''' </summary>
    Public Function GetUser(argUserID As Integer) As IManagedUser Implements IManagedUserRepository.GetUser
        Dim retVal As IManagedUser = Nothing
        Dim helper = New SqlHelper("users")
        AddUserSelectColumns(helper)
        helper.AddQuickWhereData("UserID", argUserID, SqlHelper.ColumnTypes.SqlText)
        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If SqlHelper.IsDataSetPopulated(ds) Then
                retVal = GetUserFromRow(ds.Tables(0).Rows(0))
            End If
        End Using

        Return retVal
    End Function

    Public Function GetUser(argUserName As String) As IManagedUser Implements IManagedUserRepository.GetUser
        Dim retVal As IManagedUser = Nothing
        Dim helper = New SqlHelper("users")
        AddUserSelectColumns(helper)
        helper.AddQuickWhereData("Name", argUserName, SqlHelper.ColumnTypes.SqlText)
        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' If several users share the name, only the first row returned is used.
                retVal = GetUserFromRow(ds.Tables(0).Rows(0))
            End If
        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' AddUserToHelper includes UserID, so the insert writes the entity's own UserID value instead
    ''' of leaving that column out.
    ''' </summary>
    Public Function Create(entity As IManagedUser) As Integer Implements IManagedRepository(Of IManagedUser).Create
        Dim helper As New SqlHelper("users")

        AddUserToHelper(entity, helper)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
    End Function

    Public Function Delete(entity As IManagedUser) As Integer Implements IManagedRepository(Of IManagedUser).Delete
        ' A Nothing entity returns -9999 and nothing is executed.
        If entity Is Nothing Then Return -9999

        Dim helper As New SqlHelper("users")
        helper.AddQuickWhereData("UserID", entity.UserID, SqlHelper.ColumnTypes.SqlText)
        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))

    End Function

    ''' <summary>
    ''' A missing or empty result gives an empty list. Every row goes through GetUserFromRow, so a
    ''' single row with a NULL numeric or date column makes the whole call throw.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedUser) Implements IManagedRepository(Of IManagedUser).GetAll
        Dim retVal As New List(Of IManagedUser)

        Dim helper As New SqlHelper("users")
        AddUserSelectColumns(helper)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then

                For Each row As DataRow In ds.Tables(0).Rows
                    retVal.Add(GetUserFromRow(row))
                Next
            End If

        End Using

        Return retVal

    End Function

    ''' <summary>
    ''' Every column, UserID included, is rewritten from the entity and matched on that same UserID.
    ''' Values other code wrote after the entity was read, such as a Last_date stamp or a ClientID
    ''' cleanup, are replaced.
    ''' </summary>
    Public Function Update(entity As IManagedUser) As Integer Implements IManagedRepository(Of IManagedUser).Update
        Dim helper As New SqlHelper("users")

        AddUserToHelper(entity, helper)
        helper.AddQuickWhereData("UserID", entity.UserID, SqlHelper.ColumnTypes.SqlText)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' Both Create and Update use this method, and its column names must match AddUserSelectColumns
    ''' and GetUserFromRow. Boolean properties are passed as they are, while GetUserFromRow reads
    ''' them back as integers compared with zero.
    ''' </summary>
    Private Sub AddUserToHelper(argUser As IManagedUser, argHelper As SqlHelper)
        argHelper.AddQuickSetData("UserID", argUser.UserID, SqlHelper.ColumnTypes.SqlText)
        ' ManagedSqlUserClassRepository finds a user's classes by matching ',id,' against a comma
        ' plus this text, so it sees an ID only when a comma follows it.
        argHelper.AddQuickSetData("ClientID", SqlHelper.IntegerListToCSV(argUser.UserClasses), SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", argUser.Name, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Email", argUser.Email, SqlHelper.ColumnTypes.SqlText)
        ' The Permissions column holds PreferredClients rather than permission bits, and
        ' GetUserFromRow reads it back into that same property.
        argHelper.AddQuickSetData("Permissions", SqlHelper.IntegerListToCSV(argUser.PreferredClients), SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Flags", argUser.Flags, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("TicketLevel", argUser.TicketLevel, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("OpenTickets", argUser.OpenTickets, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("NewTickets", argUser.NewTickets, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Secondary", SqlHelper.IntegerListToCSV(argUser.Groups), SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("MapiProfile", argUser.MapiProfile, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("CommandLevel", argUser.CommandLevel, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Manager", argUser.Manager, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LoginReport", argUser.LoginReport, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LogoutReport", argUser.LogoutReport, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AuditLevel", argUser.AuditLevel, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("TicketRouter", argUser.TicketRouter, SqlHelper.ColumnTypes.SqlText)
        ' Last_date is written from the entity and read back with Convert.ToDateTime, which throws
        ' on DBNull, so it must not be left NULL.
        argHelper.AddQuickSetData("Last_date", argUser.LastDate, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Last_User", argUser.LastUser, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("RegionID", argUser.RegionID, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("GroupSecurity", argUser.GroupSecurity, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LimitAddress", argUser.LimitAddress, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' The values are Nothing because these entries only name the columns to select. A Nothing
    ''' helper is left untouched.
    ''' </summary>
    Private Sub AddUserSelectColumns(argHelper As SqlHelper)

        If argHelper IsNot Nothing Then
            argHelper.AddQuickSetData("UserID", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("ClientID", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Email", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Permissions", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Flags", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("TicketLevel", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("OpenTickets", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("NewTickets", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Secondary", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("MapiProfile", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("CommandLevel", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Manager", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("LoginReport", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("LogoutReport", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("AuditLevel", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("TicketRouter", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Last_date", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("Last_User", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("RegionID", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("GroupSecurity", Nothing, SqlHelper.ColumnTypes.SqlText)
            argHelper.AddQuickSetData("LimitAddress", Nothing, SqlHelper.ColumnTypes.SqlText)
        End If
    End Sub

    ''' <summary>
    ''' Numeric and date columns go through Convert.ToInt32 or Convert.ToDateTime, which throw on
    ''' DBNull, so those columns must hold values. String columns read through Convert.ToString come
    ''' back as an empty string when NULL.
    ''' </summary>
    Private Function GetUserFromRow(argRow As DataRow) As IManagedUser
        Dim retval As IManagedUser = New ManagedUser

        retval.UserID = Convert.ToInt32(argRow("UserID"))
        ' After a class delete that emptied a user's list, this text can be '0,' in place of an
        ' empty list.
        retval.UserClasses = SqlHelper.CSVToIntegerList(Convert.ToString(argRow("ClientID")))
        retval.Name = Convert.ToString(argRow("Name"))
        retval.Email = Convert.ToString(argRow("Email"))
        retval.PreferredClients = SqlHelper.CSVToIntegerList(Convert.ToString(argRow("Permissions")))
        retval.Flags = Convert.ToInt32(argRow("Flags"))
        retval.TicketLevel = Convert.ToInt32(argRow("TicketLevel"))
        retval.OpenTickets = Convert.ToInt32(argRow("OpenTickets"))
        retval.NewTickets = Convert.ToInt32(argRow("NewTickets"))
        retval.Groups = SqlHelper.CSVToIntegerList(Convert.ToString(argRow("Secondary")))
        retval.MapiProfile = Convert.ToString(argRow("MapiProfile"))
        retval.CommandLevel = Convert.ToInt32(argRow("CommandLevel"))
        ' Any nonzero value reads as True, and the property goes back out through AddUserToHelper
        ' on the next write.
        retval.Manager = Convert.ToInt32(argRow("Manager")) <> 0
        retval.LoginReport = Convert.ToInt32(argRow("LoginReport")) <> 0
        retval.LogoutReport = Convert.ToInt32(argRow("LogoutReport")) <> 0
        retval.AuditLevel = Convert.ToInt32(argRow("AuditLevel"))
        retval.TicketRouter = Convert.ToInt32(argRow("TicketRouter")) <> 0
        retval.LastDate = Convert.ToDateTime(argRow("Last_date"))
        retval.LastUser = Convert.ToString(argRow("Last_User"))
        retval.RegionID = Convert.ToInt32(argRow("RegionID"))
        retval.GroupSecurity = Convert.ToInt32(argRow("GroupSecurity"))
        retval.LimitAddress = Convert.ToString(argRow("LimitAddress"))

        Return retval
    End Function
End Class
