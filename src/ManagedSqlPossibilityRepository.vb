''' <summary>
''' Maps rows of the Possibilities table to IManagedPossibility objects and back, running all SQL
''' through the injected IManagedSqlRepository. Writes (Create, Update, Delete) fill a SqlHelper
''' with the twelve non-key columns via AddQuickSetData and key on PossibilityId. List queries
''' differ only in their WHERE clause and share FillListFromDataSet, which builds each object
''' through GetSettableDataFromDataRow. The single-row lookups build a select from SqlHelper set and
''' where entries, return Nothing when no row matches, and otherwise read only the first row
''' returned.
''' </summary>
Public Class ManagedSqlPossibilityRepository
    Implements IManagedPossibilityRepository

#Region "Privates"
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

#End Region

#Region "Constructors"
    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argSqlRepository
        _context = context
    End Sub
#End Region

#Region "Privates"
    ''' <summary>
    ''' Registers every column except PossibilityId with its SQL type, so the same list serves
    ''' inserts and updates. The key is added separately as a where entry where one is needed.
    ''' </summary>
    Private Sub AddQuickSetData(argHelper As SqlHelper, argPossibility As IManagedPossibility)
        argHelper.AddQuickSetData("TargetType", argPossibility.TargetType, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("TargetId", argPossibility.TargetId, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("LastUpdate", argPossibility.LastUpdate, SqlHelper.ColumnTypes.SqlDateTime)
        argHelper.AddQuickSetData("ProductId", argPossibility.ProductId, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("Importance", argPossibility.Importance, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("Quantity", argPossibility.Quantity, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("PossibilityName", argPossibility.PossibilityName, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("PossibilityText", argPossibility.PossibilityText, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LastQuoteId", argPossibility.LastQuoteId, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("LastQuoteDate", argPossibility.LastQuoteDate, SqlHelper.ColumnTypes.SqlDateTime)
        argHelper.AddQuickSetData("LastQuotePrice", argPossibility.LastQuotePrice, SqlHelper.ColumnTypes.SqlDouble)
        argHelper.AddQuickSetData("LastQuoteQuantity", argPossibility.LastQuoteQuantity, SqlHelper.ColumnTypes.SqlInteger)
    End Sub

    ''' <summary>
    ''' Copies the twelve non-key columns from a row onto the object. LastUpdate, LastQuoteDate and
    ''' the two text columns go through ToString, so a DBNull there becomes an empty string. The
    ''' numeric columns are converted implicitly and must hold values.
    ''' </summary>
    Private Sub GetSettableDataFromDataRow(argRow As DataRow, argPossibility As IManagedPossibility)
        argPossibility.TargetType = argRow("TargetType")
        argPossibility.TargetId = argRow("TargetId")
        argPossibility.LastUpdate = argRow("LastUpdate").ToString
        argPossibility.ProductId = argRow("ProductId")
        argPossibility.Importance = argRow("Importance")
        argPossibility.Quantity = argRow("Quantity")
        argPossibility.PossibilityName = argRow("PossibilityName").ToString
        argPossibility.PossibilityText = argRow("PossibilityText").ToString
        argPossibility.LastQuoteId = argRow("LastQuoteId")
        argPossibility.LastQuoteDate = argRow("LastQuoteDate").ToString
        argPossibility.LastQuotePrice = argRow("LastQuotePrice")
        argPossibility.LastQuoteQuantity = argRow("LastQuoteQuantity")
    End Sub

    ''' <summary>
    ''' Appends one object per row of the first table to argList. PossibilityId is set here because
    ''' GetSettableDataFromDataRow does not read it. When the result is empty or missing, the list
    ''' is left unchanged.
    ''' </summary>
    Private Sub FillListFromDataSet(argList As List(Of IManagedPossibility), argSql As String)
        Using resultData = _sqlRepository.RetrieveDataSet(argSql)
            If SqlHelper.IsDataSetPopulated(resultData) Then
                For Each row As DataRow In resultData.Tables(0).Rows
                    Dim ManagedPossibility As New ManagedPossibility
                    ManagedPossibility.PossibilityId = row("PossibilityId")
                    GetSettableDataFromDataRow(row, ManagedPossibility)
                    argList.Add(ManagedPossibility)
                Next
            End If
        End Using
    End Sub
#End Region

#Region "Repository implementation"

    ''' <summary>
    ''' Returns every possibility with no filter. The result is an empty list, not Nothing, when the
    ''' table has no rows.
    ''' </summary>
    Public Function GetAll() As System.Collections.Generic.IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetAll
        Dim ListToReturn As New List(Of IManagedPossibility)
        Dim sql As String

        sql = SqlHelper.BuildSelectStatement("Possibilities", "", {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn

    End Function

    Public Function GetAllForClient(argClientId As Integer) As System.Collections.Generic.IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetAllForClient
        Dim sql As String
        Dim ListToReturn As New List(Of IManagedPossibility)
        ' Restricts to TargetType 1 rows whose TargetId is a computer of the client. For client 12
        ' this yields "TargetType=1 AND TargetId IN (Select ComputerId from computers where
        ' ClientId=12)".
        Dim clientsWhereClause = [String].Format("TargetType=1 AND TargetId IN (Select ComputerId from computers where ClientId={0})", argClientId)

        sql = SqlHelper.BuildSelectStatement("Possibilities", clientsWhereClause, {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn
    End Function

    Public Function GetAllForSystem() As System.Collections.Generic.IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetAllForSystem
        Dim sql As String
        ' Produces "TargetType in (1,5)". Unlike the client and location queries, no TargetId
        ' restriction applies.
        Dim systemWhereClause = [String].Format("TargetType in ({0},{1})", 1, 5)
        Dim ListToReturn As New List(Of IManagedPossibility)

        sql = SqlHelper.BuildSelectStatement("Possibilities", systemWhereClause, {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn
    End Function

    Public Function GetAllForLocation(argLocationId As Integer) As System.Collections.Generic.IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetAllForLocation
        Dim sql As String
        ' Same shape as the client filter, but the computers are selected by LocationID instead of
        ' ClientId.
        Dim locationsWhereClause = [String].Format("TargetType=1 AND TargetId IN (Select ComputerId from computers where LocationID={0})", argLocationId)
        Dim ListToReturn As New List(Of IManagedPossibility)

        sql = SqlHelper.BuildSelectStatement("Possibilities", locationsWhereClause, {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn
    End Function

    Public Function GetAllForTarget(argTargetType As Integer, argTargetId As Integer) As System.Collections.Generic.IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetAllForTarget
        Dim sql As String

        Dim ListToReturn As New List(Of IManagedPossibility)
        ' An exact match on the pair. TargetType 1 and TargetId 42 give "TargetType=1 AND
        ' TargetId=42".
        Dim whereClause = [String].Format("{0}={1} AND {2}={3}",
                                          "TargetType", argTargetType,
                                          "TargetId", argTargetId)

        sql = SqlHelper.BuildSelectStatement("Possibilities", whereClause, {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn

    End Function

    ''' <summary>
    ''' Inserts the twelve non-key columns. The identifier returned by the repository is written
    ''' back onto argPossibility before it is returned, so the caller's object then carries its new
    ''' key.
    ''' </summary>
    Public Function Create(argPossibility As IManagedPossibility) As Integer Implements IManagedPossibilityRepository.Create
        Dim helper As New SqlHelper("Possibilities")

        AddQuickSetData(helper, argPossibility)
        argPossibility.PossibilityId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment())
        Return argPossibility.PossibilityId
    End Function

    Public Function Update(argPossibility As IManagedPossibility) As Integer Implements IManagedPossibilityRepository.Update
        Dim helper As New SqlHelper("Possibilities")

        ' The row is chosen by PossibilityId alone, and all twelve non-key columns are overwritten
        ' with the object's current values.
        helper.AddQuickWhereData("PossibilityId", argPossibility.PossibilityId, SqlHelper.ColumnTypes.SqlInteger)
        AddQuickSetData(helper, argPossibility)
        ' The update text runs through ExecuteInsertGetIdentifier, and whatever that call returns
        ' is passed straight back to the caller.
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment)
    End Function

    Public Function Delete(argPossibility As IManagedPossibility) As Integer Implements IManagedPossibilityRepository.Delete
        Dim helper As New SqlHelper("Possibilities")

        helper.AddQuickWhereData("PossibilityId", argPossibility.PossibilityId, SqlHelper.ColumnTypes.SqlInteger)
        ' Deletes by PossibilityId only and returns the value ExecuteInsertGetIdentifier gives
        ' back.
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment)
    End Function

    ''' <summary>
    ''' Builds the select from SqlHelper set entries taken from a new object plus a where entry on
    ''' argId. Returns Nothing when no row matches. Otherwise it fills the object from the first row
    ''' and keeps argId as its PossibilityId, since the key is not read from the row.
    ''' </summary>
    Public Function GetByPossibilityId(argId As Integer) As IManagedPossibility Implements IManagedPossibilityRepository.GetByPossibilityId
        Dim sql As String
        Dim helper As New SqlHelper("Possibilities")
        Dim ManagedPossibility As New ManagedPossibility

        ManagedPossibility.PossibilityId = argId

        ' The set entries carry the new object's default values. What the select reads back comes
        ' from the row through GetSettableDataFromDataRow.
        AddQuickSetData(helper, ManagedPossibility)
        helper.AddQuickWhereData("PossibilityId", argId, SqlHelper.ColumnTypes.SqlInteger)

        sql = helper.BuildQuickSelectStatmenet
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(ds) = False Then Return Nothing
            Dim row As DataRow = ds.Tables(0).Rows(0)

            GetSettableDataFromDataRow(row, ManagedPossibility)
        End Using

        Return ManagedPossibility
    End Function

    ''' <summary>
    ''' Looks up by the four-column match of product, target type, target id and name. The three id
    ''' arguments are copied onto the result instead of being read back, and the remaining columns
    ''' come from the first matching row.
    ''' </summary>
    Public Function GetByProductIdTargetAndName(ByVal argProductId As Integer, ByVal argTargetType As Integer, argTargetId As Integer, argPossibilityName As String) As IManagedPossibility Implements IManagedPossibilityRepository.GetByProductIdTargetAndName
        Dim sql As String
        Dim helper As New SqlHelper("Possibilities")
        Dim ManagedPossibility As New ManagedPossibility

        ' ProductId, TargetType and TargetId are left out of the set entries. Those three are
        ' filled from the arguments below, while PossibilityId is included here so it can be read
        ' from the row.
        helper.AddQuickSetData("PossibilityId", ManagedPossibility.PossibilityId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("LastUpdate", ManagedPossibility.LastUpdate, SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("Importance", ManagedPossibility.Importance, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("Quantity", ManagedPossibility.Quantity, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("PossibilityName", ManagedPossibility.PossibilityName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PossibilityText", ManagedPossibility.PossibilityText, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("LastQuoteId", ManagedPossibility.LastQuoteId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("LastQuoteDate", ManagedPossibility.LastQuoteDate, SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("LastQuotePrice", ManagedPossibility.LastQuotePrice, SqlHelper.ColumnTypes.SqlDouble)
        helper.AddQuickSetData("LastQuoteQuantity", ManagedPossibility.LastQuoteQuantity, SqlHelper.ColumnTypes.SqlInteger)

        helper.AddQuickWhereData("ProductId", argProductId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("TargetType", argTargetType, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("TargetId", argTargetId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("PossibilityName", argPossibilityName, SqlHelper.ColumnTypes.SqlText)

        sql = helper.BuildQuickSelectStatmenet
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(ds) = False Then Return Nothing
            Dim row As DataRow = ds.Tables(0).Rows(0)
            ' Set only after a match is confirmed, so a miss returns Nothing instead of a partly
            ' filled object.
            ManagedPossibility.ProductId = argProductId
            ManagedPossibility.TargetType = argTargetType
            ManagedPossibility.TargetId = argTargetId

            ManagedPossibility.PossibilityId = row("PossibilityId")
            ManagedPossibility.LastUpdate = row("LastUpdate").ToString
            ManagedPossibility.Importance = row("Importance")
            ManagedPossibility.Quantity = row("Quantity")
            ManagedPossibility.PossibilityName = row("PossibilityName").ToString
            ManagedPossibility.PossibilityText = row("PossibilityText").ToString
            ManagedPossibility.LastQuoteId = row("LastQuoteId")
            ManagedPossibility.LastQuoteDate = row("LastQuoteDate").ToString
            ManagedPossibility.LastQuotePrice = row("LastQuotePrice")
            ManagedPossibility.LastQuoteQuantity = row("LastQuoteQuantity")
        End Using
        Return ManagedPossibility
    End Function

    ''' <summary>
    ''' Same as GetByProductIdTargetAndName without the name filter. If several possibilities share
    ''' the product and target, the first row the query returns is used, and the query itself
    ''' imposes no order.
    ''' </summary>
    Public Function GetByProductIdAndTarget(ByVal argProductId As Integer, ByVal argTargetType As Integer, argTargetId As Integer) As IManagedPossibility Implements IManagedPossibilityRepository.GetByProductIdAndTarget
        Dim sql As String
        Dim helper As New SqlHelper("Possibilities")
        Dim ManagedPossibility As New ManagedPossibility

        helper.AddQuickSetData("PossibilityId", ManagedPossibility.PossibilityId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("LastUpdate", ManagedPossibility.LastUpdate, SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("Importance", ManagedPossibility.Importance, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("Quantity", ManagedPossibility.Quantity, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("PossibilityName", ManagedPossibility.PossibilityName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("PossibilityText", ManagedPossibility.PossibilityText, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("LastQuoteId", ManagedPossibility.LastQuoteId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("LastQuoteDate", ManagedPossibility.LastQuoteDate, SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("LastQuotePrice", ManagedPossibility.LastQuotePrice, SqlHelper.ColumnTypes.SqlDouble)
        helper.AddQuickSetData("LastQuoteQuantity", ManagedPossibility.LastQuoteQuantity, SqlHelper.ColumnTypes.SqlInteger)

        helper.AddQuickWhereData("ProductId", argProductId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("TargetType", argTargetType, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("TargetId", argTargetId, SqlHelper.ColumnTypes.SqlInteger)

        sql = helper.BuildQuickSelectStatmenet
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(ds) = False Then Return Nothing
            Dim row As DataRow = ds.Tables(0).Rows(0)
            ' The three filter values are copied from the arguments. The rest, including
            ' PossibilityId, is read from the first row.
            ManagedPossibility.ProductId = argProductId
            ManagedPossibility.TargetType = argTargetType
            ManagedPossibility.TargetId = argTargetId


            ManagedPossibility.PossibilityId = row("PossibilityId")
            ManagedPossibility.LastUpdate = row("LastUpdate").ToString
            ManagedPossibility.Importance = row("Importance")
            ManagedPossibility.Quantity = row("Quantity")
            ManagedPossibility.PossibilityName = row("PossibilityName").ToString
            ManagedPossibility.PossibilityText = row("PossibilityText").ToString
            ManagedPossibility.LastQuoteId = row("LastQuoteId")
            ManagedPossibility.LastQuoteDate = row("LastQuoteDate").ToString
            ManagedPossibility.LastQuotePrice = row("LastQuotePrice")
            ManagedPossibility.LastQuoteQuantity = row("LastQuoteQuantity")
        End Using
        Return ManagedPossibility
    End Function

    Public Function GetByProductId(argProductId As Integer) As IList(Of IManagedPossibility) Implements IManagedPossibilityRepository.GetByProductId
        Dim sql As String
        Dim ListToReturn As New List(Of IManagedPossibility)
        ' Produces a single equality filter. ProductId 5 gives "ProductId=5", and every matching
        ' row is returned through FillListFromDataSet.
        Dim whereClause = [String].Format("{0}={1}",
                                          "ProductId", argProductId)

        sql = SqlHelper.BuildSelectStatement("Possibilities", whereClause, {"PossibilityId", "TargetType", "TargetId", "LastUpdate", "ProductId", "Importance", "Quantity", "PossibilityName", "PossibilityText", "LastQuoteId", "LastQuoteDate", "LastQuotePrice", "LastQuoteQuantity"})
        FillListFromDataSet(ListToReturn, sql)

        Return ListToReturn
    End Function

#End Region

End Class
