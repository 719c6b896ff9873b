''' <summary>
''' Repository that performs crud operations against sql database
''' </summary>
Public Class ManagedSqlVendorRepository
    Implements IManagedVendorRepository

    Private Shared _managedVendorSelectAllString As String = ""
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext

    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argSqlRepository
        _context = context
    End Sub

    ''' <summary>
    ''' VendorId is left out, so Create lets SQL assign it and Update does not set it.
    ''' </summary>
    Private Sub AddQuickSetData(argHelper As SqlHelper, argVendor As IManagedVendor)
        argHelper.AddQuickSetData("VendorName", argVendor.VendorName, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("VendorUrl", argVendor.VendorUrl, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("VendorWeight", argVendor.VendorWeight, SqlHelper.ColumnTypes.SqlInteger)
        argHelper.AddQuickSetData("VendorGuid", argVendor.VendorGuid, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Fills everything but VendorId, which callers set themselves.
    ''' </summary>
    Private Sub GetSettableDataFromDataRow(argRow As DataRow, argVendor As IManagedVendor)

        argVendor.VendorName = argRow.Item("VendorName").ToString
        argVendor.VendorUrl = argRow.Item("VendorUrl").ToString
        ' A NULL weight reads back as Nothing.
        argVendor.VendorWeight = If(IsDBNull(argRow.Item("VendorWeight")), New Integer?, CInt(argRow.Item("VendorWeight")))
        argVendor.VendorGuid = argRow.Item("VendorGuid").ToString
    End Sub

    Public Function GetAll() As IList(Of IManagedVendor) Implements IManagedRepository(Of IManagedVendor).GetAll
        Dim retval As New List(Of IManagedVendor)
        ' VendorId is selected explicitly because GetSettableDataFromDataRow does not read it. The
        ' loop below fills it.
        Dim sqlStatement As String = SqlHelper.BuildSelectStatement("Vendors", "", {"VendorId", "VendorName", "VendorUrl", "VendorWeight", "VendorGuid"})

        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(ds) Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim tempItem As New ManagedVendor
                    tempItem.VendorId = CInt(row.Item("VendorId"))
                    GetSettableDataFromDataRow(row, tempItem)
                    retval.Add(tempItem)
                Next
            End If
        End Using

        Return retval
    End Function

    Public Function Create(argVendor As IManagedVendor) As Integer Implements IManagedRepository(Of IManagedVendor).Create
        Dim helper As SqlHelper = New SqlHelper("Vendors")

        'VendorID is auto increment and Controlled by Sql
        'VendorName, VendorUrl, VendorWeight, VendorGuid,
        AddQuickSetData(helper, argVendor)

        'create the vendor and store it's id
        argVendor.VendorId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        ' The new ID is also written into the passed vendor, so the caller's object changes.
        Return argVendor.VendorId
    End Function

    Public Function Update(argVendor As IManagedVendor) As Integer Implements IManagedRepository(Of IManagedVendor).Update
        Dim helper As New SqlHelper("Vendors")

        'Where clause VendorId = Vendor's VendorId
        helper.AddQuickWhereData("VendorId", argVendor.VendorId, SqlHelper.ColumnTypes.SqlInteger)

        'VendorName, VendorUrl, VendorWeight, VendorGuid,
        AddQuickSetData(helper, argVendor)

        'update the Vendor
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' There is no Nothing check here. A Nothing vendor throws NullReferenceException, unlike in
    ''' the user repositories.
    ''' </summary>
    Public Function Delete(argVendor As IManagedVendor) As Integer Implements IManagedRepository(Of IManagedVendor).Delete
        Dim helper As SqlHelper = New SqlHelper("Vendors")

        'Where clause VendorId = Vendor's VendorId
        helper.AddQuickWhereData("VendorId", argVendor.VendorId, SqlHelper.ColumnTypes.SqlInteger)

        'Delete this vendor from the database
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function

    Public Function GetByVendorId(argId As Integer) As IManagedVendor Implements IManagedVendorRepository.GetByVendorId
        Dim helper As SqlHelper = New SqlHelper("Vendors")
        'create a temp vendor to store the data into
        Dim tempItem As New ManagedVendor
        ' GetSettableDataFromDataRow never reads VendorId, so the returned vendor keeps argId.
        tempItem.VendorId = argId
        ' Lists the four data columns for the select. VendorId is not among them.
        AddQuickSetData(helper, tempItem)

        'Where clause VendorId = argId
        helper.AddQuickWhereData("VendorId", argId, SqlHelper.ColumnTypes.SqlInteger)
        Dim sqlStatement As String = helper.BuildQuickSelectStatmenet

        'fill the temp item from the database
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' Only the first matching row is used.
                Dim row As DataRow = ds.Tables.Item(0).Rows.Item(0)
                GetSettableDataFromDataRow(row, tempItem)
            Else
                'didn't find the vendor with the given id
                Return Nothing
            End If
        End Using

        'Return completed vendor
        Return tempItem
    End Function

    Public Function GetByVendorGuid(argGuid As String) As IManagedVendor Implements IManagedVendorRepository.GetByVendorGuid
        Dim helper As SqlHelper = New SqlHelper("Vendors")
        'create a temp vendor to store the data into
        Dim tempItem As New ManagedVendor
        'need to set this because it will be set by the sql load
        'If we are not setting it to zero the addquickset data changes to text
        '  and sql updates the VendorId to 0 instead of leaving it as it is
        helper.AddQuickSetData("VendorId", tempItem.VendorId, SqlHelper.ColumnTypes.SqlText)
        AddQuickSetData(helper, tempItem)

        'Where clause VendorGuid = argGuid
        helper.AddQuickWhereData("VendorGuid", argGuid, SqlHelper.ColumnTypes.SqlText)
        Dim sqlStatement As String = helper.BuildQuickSelectStatmenet

        'fill the temp item from the database
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(ds) Then
                ' If several vendors share the GUID, the first row returned wins.
                Dim row As DataRow = ds.Tables.Item(0).Rows.Item(0)
                ' Unlike GetByVendorId, the ID comes from the row, since the caller gave only the
                ' GUID.
                tempItem.VendorId = CInt(row.Item("VendorId"))
                GetSettableDataFromDataRow(row, tempItem)
            Else
                'didn't find the vendor with the given guid
                Return Nothing
            End If
        End Using

        'Return completed vendor
        Return tempItem
    End Function
End Class
