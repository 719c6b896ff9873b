''' <summary>
''' Maps IManagedProduct objects to rows of the VendorProducts table through an
''' IManagedSqlRepository, with SqlHelper building the SQL text. Create and Update both name the
''' same seven non-key columns through AddQuickSetData, and Update and Delete add a ProductId where
''' clause. Reads run a select and copy each returned row into a new ManagedProduct, with
''' GetSettableDataFromDataRow filling every field but ProductId, which the caller sets. Single
''' lookups that find no row return Nothing, while list queries return an empty list.
''' </summary>
Public Class ManagedSqlProductRepository
    Implements IManagedProductRepository

    ''' <summary>
    ''' Runs every SQL string this class builds and returns either a DataSet or an identifier.
    ''' </summary>
    Dim _sqlRepository As IManagedSqlRepository
    Dim _context As IContext

    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argSqlRepository
        _context = context
    End Sub

#Region "IManagedProduct Repo"

    ''' <summary>
    ''' Registers the seven non-key columns with their column types, leaving ProductId out. Create
    ''' gets the key back from ExecuteInsertGetIdentifier, and Update uses it only in the where
    ''' clause. GetByProductId also calls this, but only to name the columns it selects.
    ''' </summary>
    Private Sub AddQuickSetData(ByVal argHelper As SqlHelper, ByVal argProduct As IManagedProduct)
        argHelper.AddQuickSetData("VendorId", argProduct.VendorId, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("LastUpdate", argProduct.LastUpdate, SqlHelper.ColumnTypes.SqlDateTime)
        argHelper.AddQuickSetData("ProductName", argProduct.ProductName, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ProductDescription", argProduct.ProductDescription, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Price", argProduct.Price, SqlHelper.ColumnTypes.SqlDouble)
        argHelper.AddQuickSetData("ProductSku", argProduct.ProductSku, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ProductType", argProduct.ProductType, SqlHelper.ColumnTypes.SqlInteger)
    End Sub

    ''' <summary>
    ''' Copies the same seven columns back and leaves ProductId to the caller. LastUpdate and the
    ''' text columns go through ToString. VendorId, Price and ProductType are assigned from the raw
    ''' cell and rely on the property types to convert it, so a DBNull in those cells raises a cast
    ''' error instead of giving a default.
    ''' </summary>
    Private Sub GetSettableDataFromDataRow(ByVal argRow As DataRow, ByVal argProduct As IManagedProduct)
        argProduct.VendorId = argRow.Item("VendorId")
        argProduct.LastUpdate = argRow.Item("LastUpdate").ToString()
        argProduct.ProductName = argRow.Item("ProductName").ToString()
        argProduct.ProductDescription = argRow.Item("ProductDescription").ToString()
        argProduct.Price = argRow.Item("Price")
        argProduct.ProductSku = argRow.Item("ProductSku").ToString()
        argProduct.ProductType = argRow.Item("ProductType")
    End Sub

    Public Function GetAll() As System.Collections.Generic.IList(Of IManagedProduct) Implements IManagedRepository(Of IManagedProduct).GetAll
        Dim products As New List(Of IManagedProduct)
        ' Selects every row of VendorProducts with eight columns. ProductId is listed here because
        ' GetSettableDataFromDataRow does not copy it and the loop below reads it directly.
        Dim CMD As String = SqlHelper.BuildSelectStatement("VendorProducts", "", {"ProductId", "VendorId", "LastUpdate", "ProductName", "ProductDescription", "Price", "ProductSku", "ProductType"})

        Using dsResults As DataSet = _sqlRepository.RetrieveDataSet(CMD)
            ' An unpopulated data set leaves the list empty rather than making the method return
            ' Nothing, and only the first table is read.
            If SqlHelper.IsDataSetPopulated(dsResults) Then
                For Each row As DataRow In dsResults.Tables(0).Rows
                    Dim prod As New ManagedProduct
                    prod.ProductId = row.Item("ProductId")
                    GetSettableDataFromDataRow(row, prod)
                    products.Add(prod)
                Next
            End If
        End Using
        Return products
    End Function

    Public Function Create(argProduct As IManagedProduct) As Integer Implements IManagedRepository(Of IManagedProduct).Create
        Dim helper As New SqlHelper("VendorProducts")

        AddQuickSetData(helper, argProduct)

        ' The identifier from the insert is written back onto the caller's object, so the argument
        ' changes as well as the id being returned.
        argProduct.ProductId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))

        Return argProduct.ProductId
    End Function

    Public Function Update(argProduct As IManagedProduct) As Integer Implements IManagedRepository(Of IManagedProduct).Update
        Dim helper As New SqlHelper("VendorProducts")
        ' The row is matched on the object's current ProductId, and AddQuickSetData then supplies
        ' the seven columns to overwrite.
        helper.AddQuickWhereData("ProductId", argProduct.ProductId, SqlHelper.ColumnTypes.SqlInteger)
        AddQuickSetData(helper, argProduct)

        ' The result is whatever ExecuteInsertGetIdentifier returns for this statement.
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    Public Function Delete(argProduct As IManagedProduct) As Integer Implements IManagedRepository(Of IManagedProduct).Delete
        Dim helper As New SqlHelper("VendorProducts")
        helper.AddQuickWhereData("ProductId", argProduct.ProductId, SqlHelper.ColumnTypes.SqlInteger)

        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    Public Function GetProductsInListOfIds(ids As IEnumerable(Of Integer)) As IEnumerable(Of IManagedProduct) Implements IManagedProductRepository.GetProductsInListOfIds
        Dim products As New List(Of IManagedProduct)
        ' Empty input returns an empty list at once, so the IN clause below is never built with
        ' nothing between its parentheses.
        If Not ids.Any() Then Return products
        Dim CMD As String = SqlHelper.BuildSelectStatement("VendorProducts", "", {"ProductId", "VendorId", "LastUpdate", "ProductName", "ProductDescription", "Price", "ProductSku", "ProductType"})

        ' Appends the filter as text, so ids 3, 7 and 12 become WHERE `VendorProducts`.`ProductId`
        ' IN (3,7,12). Duplicate ids are joined as given, and the database still returns each
        ' matching row once.
        CMD = String.Format("{0} WHERE `{1}`.`{2}` IN ({3})", CMD, "VendorProducts", "ProductId", String.Join(",", ids.Select(Function(i) i.ToString()).ToArray))

        Using dsResults As DataSet = _sqlRepository.RetrieveDataSet(CMD)
            If SqlHelper.IsDataSetPopulated(dsResults) Then
                For Each row As DataRow In dsResults.Tables(0).Rows
                    Dim prod As New ManagedProduct
                    prod.ProductId = row.Item("ProductId")
                    GetSettableDataFromDataRow(row, prod)
                    products.Add(prod)
                Next
            End If
        End Using
        Return products
    End Function

    Public Function GetByProductId(argId As Integer) As IManagedProduct Implements IManagedProductRepository.GetByProductId
        Dim helper As New SqlHelper("VendorProducts")
        Dim prod As New ManagedProduct
        ' ProductId is not among the columns AddQuickSetData names, so it is taken from the
        ' argument rather than from the result row.
        prod.ProductId = argId
        ' The blank product's values only give BuildQuickSelectStatmenet its column list, and
        ' GetSettableDataFromDataRow replaces them from the row.
        AddQuickSetData(helper, prod)

        helper.AddQuickWhereData("ProductId", argId, SqlHelper.ColumnTypes.SqlInteger)
        Dim cmd As String = helper.BuildQuickSelectStatmenet()

        Using ds As DataSet = _sqlRepository.RetrieveDataSet(cmd)
            If Not SqlHelper.IsDataSetPopulated(ds) Then
                Return Nothing
            Else
                ' Only the first row is used, so any further rows with the same id are ignored.
                Dim row As DataRow = ds.Tables(0).Rows(0)
                GetSettableDataFromDataRow(row, prod)
                Return prod
            End If
        End Using
    End Function

    Public Function GetBySkuAndVendorId(argSku As String, argVendorId As Integer) As IManagedProduct Implements IManagedProductRepository.GetBySkuAndVendorId

        ' A Nothing or empty sku is rejected with ArgumentNullException before any query runs.
        If String.IsNullOrEmpty(argSku) Then
            Throw New ArgumentNullException(paramName:="argSku")
        End If

        ' An Integer compared with Nothing is compared with 0, so both tests reject only a zero
        ' vendor id.
        If argVendorId = Nothing OrElse argVendorId = 0 Then
            Throw New ArgumentNullException(paramName:="argVendorId")
        End If

        Dim helper As New SqlHelper("VendorProducts")

        Dim prod As New ManagedProduct
        ' Column list for the select, which includes ProductId but leaves out VendorId and
        ' ProductSku because those are the where keys filled from the arguments.
        helper.AddQuickSetData("ProductId", prod.ProductId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("LastUpdate", prod.LastUpdate, SqlHelper.ColumnTypes.SqlDateTime)
        helper.AddQuickSetData("ProductName", prod.ProductName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ProductDescription", prod.ProductDescription, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Price", prod.Price, SqlHelper.ColumnTypes.SqlDouble)
        helper.AddQuickSetData("ProductType", prod.ProductType, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("VendorId", argVendorId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickWhereData("ProductSku", argSku, SqlHelper.ColumnTypes.SqlText)

        Dim cmd As String = helper.BuildQuickSelectStatmenet()

        Using ds As DataSet = _sqlRepository.RetrieveDataSet(cmd)
            If Not SqlHelper.IsDataSetPopulated(ds) Then
                Return Nothing
            Else
                Dim row As DataRow = ds.Tables(0).Rows(0)
                ' Vendor id and sku come from the arguments rather than the row, and the other
                ' fields are converted the same way as in GetSettableDataFromDataRow.
                prod.VendorId = argVendorId
                prod.ProductSku = argSku
                prod.ProductId = row.Item("ProductId")
                prod.LastUpdate = row.Item("LastUpdate").ToString()
                prod.ProductName = row.Item("ProductName").ToString()
                prod.ProductDescription = row.Item("ProductDescription").ToString()
                prod.Price = row.Item("Price")
                prod.ProductType = row.Item("ProductType")
                Return prod
            End If
        End Using
    End Function

#End Region

End Class
