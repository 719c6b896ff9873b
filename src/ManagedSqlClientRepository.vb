' Reads and writes rows of the Clients table as IManagedClient objects through an
' IManagedSqlRepository, and builds a cached catalogue of client field maps. Each CRUD method
' builds its SQL with a SqlHelper for "Clients". AddQuickSetData supplies the column values, a
' ClientID where clause picks the row for update and delete, and reads go back through
' GetSetTableDataFromDataRow, so those two mapping methods must name the same columns. The
' IContext given to the constructor is used only by Create. The field-map catalogue joins fixed
' entries with extra data fields loaded from the ExtraField table, and is rebuilt only on first
' use or on request.
Imports Interfaces

Friend Class ManagedSqlClientRepository
    
    Implements IManagedClientRepository

    ''' <summary>
    ''' GetObjectModelLookupInformation checks this for Nothing before querying; the CRUD methods
    ''' call it directly.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext
    Public Sub New(sqlRepository As IManagedSqlRepository, context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub
    ''' <summary>
    ''' A new ManagedClient gets the requested ClientId, and its default values go to
    ''' AddQuickSetData before the ClientID where clause is added and the select is built from the
    ''' helper. An empty dataset returns Nothing. Otherwise only the first row is copied onto the
    ''' client, and any column missing from that row leaves the default in place.
    ''' </summary>
    Public Function GetByClientId(argClientID As Integer) As IManagedClient Implements IManagedClientRepository.GetByClientId
        Dim tabletohelp As New SqlHelper("Clients")
        Dim client = New ManagedClient
        client.ClientId = argClientID
        AddQuickSetData(tabletohelp, client)
        tabletohelp.AddQuickWhereData("ClientID", argClientID, SqlHelper.ColumnTypes.SqlInteger)
        Dim sql As String = tabletohelp.BuildQuickSelectStatmenet()
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If (Not SqlHelper.IsDataSetPopulated(ds)) Then Return Nothing
            Dim row As DataRow = ds.Tables(0).Rows(0)
            GetSetTableDataFromDataRow(row, client)
        End Using
        Return client
    End Function
    ''' <summary>
    ''' Permissions are set from the context before the column values are collected, so the inserted
    ''' row carries them. ClientID is not among the columns AddQuickSetData writes, so the key is
    ''' the identifier returned by the insert. It is stored on argClient as well as returned, which
    ''' changes the caller's object.
    ''' </summary>
    Public Function Create(argClient As IManagedClient) As Integer Implements IManagedClientRepository.Create
        Dim tabletohelp As New SqlHelper("Clients")
        argClient.Permissions = _context.Permissions.Create()
        AddQuickSetData(tabletohelp, argClient)

        argClient.ClientId = _sqlRepository.ExecuteInsertGetIdentifier(tabletohelp.BuildQuickInsertSqlStatment(False, False))
        Return argClient.ClientId
    End Function

    ''' <summary>
    ''' The delete is restricted by ClientID alone, so no other field of entity affects which row is
    ''' removed.
    ''' </summary>
    Public Function Delete(entity As IManagedClient) As Integer Implements IManagedRepository(Of IManagedClient).Delete
        Dim tabletohelp As New SqlHelper("Clients")
        tabletohelp.AddQuickWhereData("ClientID", entity.ClientId, SqlHelper.ColumnTypes.SqlInteger)
        Return _sqlRepository.ExecuteInsertGetIdentifier(tabletohelp.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Returns an empty list when no rows come back.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedClient) Implements IManagedClientRepository.GetAll
        Dim retList As List(Of IManagedClient) = New List(Of IManagedClient)
        ' The column list matches the columns GetSetTableDataFromDataRow reads; dropping a name
        ' here leaves that property at its ManagedClient default.
        Dim sql As String = SqlHelper.BuildSelectStatement("Clients", "", New String() {"ClientID", "ExternalID", "GUID",
                                                         "Name", "FirstName", "LastName", "Company", "Address1", "Address2", "City",
                                            "State", "Zip", "Country", "Phone", "Fax", "Comment", "Permissions", "Last_Date", "Last_User",
                                            "SupportMins", "Flags", "Score"})
        Using ds As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If (SqlHelper.IsDataSetPopulated(ds)) Then
                ' One new ManagedClient is created per row and added in the order the dataset
                ' returns them.
                For Each row As DataRow In ds.Tables(0).Rows()
                    Dim ManClient = New ManagedClient
                    GetSetTableDataFromDataRow(row, ManClient)
                    retList.Add(ManClient)
                Next
            End If
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' The where clause is added before the set values, and every column from AddQuickSetData is
    ''' passed to the helper whatever its value.
    ''' </summary>
    Public Function Update(entity As IManagedClient) As Integer Implements IManagedClientRepository.Update
        Dim tabletohelp As New SqlHelper("Clients")
        tabletohelp.AddQuickWhereData("ClientID", entity.ClientId, SqlHelper.ColumnTypes.SqlInteger)
        AddQuickSetData(tabletohelp, entity)

        Return _sqlRepository.ExecuteInsertGetIdentifier(tabletohelp.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' Collects the 21 writable client columns used by insert, update and GetByClientId. ClientID
    ''' is left out, so updates never change the key and inserts take it from the returned
    ''' identifier. Three property names differ from their columns: Zipcode is Zip, LastDate is
    ''' Last_Date, and LastUser is Last_User. Keep this list paired with GetSetTableDataFromDataRow.
    ''' </summary>
    Private Sub AddQuickSetData(helper As SqlHelper, client As IManagedClient)
        helper.AddQuickSetData("Name", client.Name, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Address1", client.Address1, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Address2", client.Address2, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("City", client.City, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("ExternalID", client.ExternalId, SqlHelper.ColumnTypes.SqlInteger)
        helper.AddQuickSetData("Fax", client.Fax, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("FirstName", client.FirstName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("LastName", client.LastName, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("GUID", client.Guid, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Phone", client.Phone, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("State", client.State, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Zip", client.Zipcode, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Comment", client.Comment, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Company", client.Company, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Country", client.Country, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Permissions", client.Permissions, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Last_Date", client.LastDate, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Last_User", client.LastUser, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("SupportMins", client.SupportMins, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Flags", client.Flags, SqlHelper.ColumnTypes.SqlText)
        helper.AddQuickSetData("Score", client.Score, SqlHelper.ColumnTypes.SqlText)
    End Sub


    ''' <summary>
    ''' Copies only columns present in the row, so partial selects work. NULL text columns become
    ''' empty strings. A NULL in ClientID, ExternalID, SupportMins, Flags or Score makes CInt throw.
    ''' Last_Date is parsed from its text form under the current culture, so NULL or an unparseable
    ''' date throws as well.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, client As IManagedClient)
        If row.Table.Columns.Contains("ClientID") Then client.ClientId = CInt(row("ClientID"))
        If row.Table.Columns.Contains("ExternalID") Then client.ExternalId = CInt(row("ExternalID"))
        If row.Table.Columns.Contains("GUID") Then client.Guid = row("GUID").ToString
        If row.Table.Columns.Contains("Name") Then client.Name = row("Name").ToString
        If row.Table.Columns.Contains("FirstName") Then client.FirstName = row("FirstName").ToString
        If row.Table.Columns.Contains("LastName") Then client.LastName = row("LastName").ToString
        If row.Table.Columns.Contains("Company") Then client.Company = row("Company").ToString
        If row.Table.Columns.Contains("Address1") Then client.Address1 = row("Address1").ToString
        If row.Table.Columns.Contains("Address2") Then client.Address2 = row("Address2").ToString
        If row.Table.Columns.Contains("City") Then client.City = row("City").ToString
        If row.Table.Columns.Contains("State") Then client.State = row("State").ToString
        If row.Table.Columns.Contains("Zip") Then client.Zipcode = row("Zip").ToString
        If row.Table.Columns.Contains("Country") Then client.Country = row("Country").ToString
        If row.Table.Columns.Contains("Phone") Then client.Phone = row("Phone").ToString
        If row.Table.Columns.Contains("Fax") Then client.Fax = row("Fax").ToString
        If row.Table.Columns.Contains("Comment") Then client.Comment = row("Comment").ToString
        If row.Table.Columns.Contains("Permissions") Then client.Permissions = CInt(row("Permissions"))
        If row.Table.Columns.Contains("Last_Date") Then client.LastDate = CDate(row("Last_Date").ToString)
        If row.Table.Columns.Contains("Last_User") Then client.LastUser = row("Last_User").ToString
        If row.Table.Columns.Contains("SupportMins") Then client.SupportMins = CInt(row("SupportMins"))
        If row.Table.Columns.Contains("Flags") Then client.Flags = CInt(row("Flags"))
        If row.Table.Columns.Contains("Score") Then client.Score = CInt(row("Score"))
    End Sub

    ''' <summary>
    ''' Per-instance cache filled by GetObjectModelLookupInformation; Nothing means it has not been
    ''' built yet.
    ''' </summary>
    Dim _clientObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing

    ''' <summary>
    ''' Builds the map from field-map key to model information when the cache is empty or doRefresh
    ''' is True. A refresh replaces the whole dictionary, so callers still holding the previous
    ''' instance keep the old entries. AddModelInformation ignores keys already present, so the
    ''' first entry added for a key wins.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)

        If _clientObjectModelLookup Is Nothing OrElse doRefresh Then
            _clientObjectModelLookup = Nothing
            _clientObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)

            With _clientObjectModelLookup

                ' Each fixed entry maps a name to a single Clients column in the field-access
                ' position, and its display text repeats the name.
                AddModelInformation(_clientObjectModelLookup, "Client.Address.City",
                       "Client.Address.City", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.City", "City of the Client's address.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.Address.State",
                       "Client.Address.State", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.State", "State acronym for the Client.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.Address.StreetLineOne",
                       "Client.Address.StreetLineOne", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Address1", "First street line of address.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.Address.StreetLineTwo",
                       "Client.Address.StreetLineTwo", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Address2", "Second street line of address.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.Address.Zip",
                       "Client.Address.Zip", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Zip", "Zipcode for the Client.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.General.Comments",
                       "Client.General.Comments", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Comment", "Comments about the Client.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.General.Fax",
                       "Client.General.Fax", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Fax", "Fax number for the Client.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.General.Name",
                       "Client.General.Name", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Name", "Name of the Client.", "")
                AddModelInformation(_clientObjectModelLookup, "Client.General.Phone",
                       "Client.General.Phone", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Clients.Phone", "Primary phone number for the Client.", "")

                ' Password entries name the Passwords collection and pass
                ' "Passwords|Passwords.ClientId=Clients.ClientId" as the related table: the table,
                ' then the join back to the client row. Their field access is qualified by
                ' Passwords.
                AddModelInformation(_clientObjectModelLookup, "Client.Passwords.Title",
                      "Client.Passwords.Title", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.ClientId=Clients.ClientId", "Passwords.Title", "The title given to the client's password", "")

                AddModelInformation(_clientObjectModelLookup, "Client.Passwords.UserName",
                      "Client.Passwords.UserName", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.ClientId=Clients.ClientId", "Passwords.UserName", "the username for the client's password", "")

                AddModelInformation(_clientObjectModelLookup, "Client.Passwords.URLPath",
                      "Client.Passwords.URLPath", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.ClientId=Clients.ClientId", "Passwords.Url", "The URL for the client's password", "")

                AddModelInformation(_clientObjectModelLookup, "Client.Passwords.Notes",
                     "Client.Passwords.Notes", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.ClientId=Clients.ClientId", "Passwords.Notes", "Any notes about the client's password", "")

                AddModelInformation(_clientObjectModelLookup, "Client.Passwords.ExpirationDate",
                     "Client.Passwords.ExpirationDate", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeDate, "", "Passwords|Passwords.ClientId=Clients.ClientId", "Passwords.ExpireDate", "Date the client's password expires", "")

                ' The lookup string pairs codes with labels: 1 None, 2 Limited, 3 Unlimited. The
                ' SQL expression derives the code from SupportMins, so 0 gives 1, 120 gives 2, and
                ' a negative value such as -1 gives 3.
                AddModelInformation(_clientObjectModelLookup, "Client.General.SupportContractType", "Client.General.SupportContractType", "",
                    EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, "FKVP:1|None||2|Limited||3|Unlimited", "",
                                                                                     "IF(Clients.SupportMins = 0, 1, IF(Clients.SupportMins > 0, 2, 3))",
                                                                                     "The type of support minutes assigned to this client. Options are 'None', 'Limited', and 'Unlimited'.", "")

                AddModelInformation(_clientObjectModelLookup, "Client.General.SupportContractAmount.Minutes",
                       "Client.General.SupportContractAmount.Minutes", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, "", "",
                       "Clients.SupportMins",
                       "The number of support minutes assigned to this client in minutes. -1 is 'Unlimited'.", "")

                ' Hours are computed in SQL from the same column: 150 minutes is 150/60 = 2.5
                ' before ROUND to zero decimals.
                AddModelInformation(_clientObjectModelLookup, "Client.General.SupportContractAmount.Hours",
                       "Client.General.SupportContractAmount.Hours", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, "", "",
                       "ROUND(Clients.SupportMins/60, 0)",
                       "The number of support minutes assigned to this client in hours.", "")

                ' Without a repository only the fixed entries are returned; with one, each
                ' ExtraField row matched by the FORM filter adds one more entry.
                If _sqlRepository IsNot Nothing Then
                    ' retrieve the extra data fields from the db
                    Dim edfCmd As String = "SELECT LTGuid,Name,Section,Fill,FType,UnEditable FROM ExtraField WHERE FORM= 3"
                    Using edfDs As DataSet = _sqlRepository.RetrieveDataSet(edfCmd)
                        If SqlHelper.IsDataSetPopulated(edfDs) Then
                            For Each edfrow As DataRow In edfDs.Tables(0).Rows
                                ' Row columns are read by position in SELECT order: 0 LTGuid, 1
                                ' Name, 2 Section, 3 Fill, 4 FType, 5 UnEditable. A field named
                                ' Tier in section Billing maps to "Client.Extra Data
                                ' Field.Billing.Tier"; with an empty section it becomes
                                ' "Client.Extra Data Field.Default.Tier".
                                Dim fieldmap As String

                                If edfrow(2).ToString.Length > 0 Then
                                    fieldmap = "Client.Extra Data Field." & edfrow(2).ToString & "." & edfrow(1).ToString
                                Else
                                    fieldmap = "Client.Extra Data Field.Default." & edfrow(1).ToString
                                End If
                                Dim collectionNode As String = ""
                                Dim desc As String = ""
                                Dim relatedTable As String = ""
                                Dim fieldAccess As String = ""
                                ' Every branch of the Select below assigns dataType, so this
                                ' initial value is never used.
                                Dim dataType As EvvaLinObjectModelInformation.DataTypeEnum = Nothing

                                ' FType "1" is stored as Boolean; every other value, including
                                ' list type "2", is stored as text.
                                Select Case edfrow(4).ToString
                                    Case "0"
                                        dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                    Case "1"
                                        dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                                    Case "2"
                                        dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                        Dim listitems As String()
                                        ' Only the part of Fill before the first pipe holds list
                                        ' items, which are separated by tildes; the text after the
                                        ' pipe is the description read below.
                                        If edfrow(3).ToString.Contains("|") Then
                                            listitems = edfrow(3).ToString.Split("|"c)(0).Split("~"c)
                                        Else
                                            listitems = edfrow(3).ToString.Split("~"c)
                                        End If
                                        ' A single item yields no collection node. When the first
                                        ' item is non-empty, each item is doubled into a
                                        ' value|label pair and the pairs are joined by "||". For
                                        ' example, Fill "Red~Blue|Pick a colour" gives
                                        ' "KVP:Red|Red||Blue|Blue". When the first item is empty,
                                        ' as in "~query", only the second item is kept after a
                                        ' MYSQL: prefix. An UnEditable value of "1" adds an F
                                        ' prefix to either form.
                                        If listitems.Length > 1 Then
                                            If listitems(0).Length > 0 Then
                                                For x = 0 To listitems.Length - 1
                                                    listitems(x) &= String.Format("|{0}", listitems(x))
                                                Next
                                                collectionNode = String.Format("{0}KVP:{1}", If(edfrow(5).ToString = "1", "F", ""), String.Join("||", listitems))

                                            Else
                                                collectionNode = String.Format("{0}MYSQL:{1}", If(edfrow(5).ToString = "1", "F", ""), listitems(1))
                                            End If
                                        End If

                                    Case Else
                                        dataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                End Select
                                ' For every field type, the description is the text between the
                                ' first and second pipe of Fill; a Fill with no pipe leaves it
                                ' empty.
                                Dim fillParts = edfrow(3).ToString.Split("|"c)
                                If fillParts.Count > 1 Then
                                    desc = fillParts(1)
                                End If
                                ' Extra fields are keyed by "Client.Edf." plus LTGuid, with the
                                ' section-based fieldmap as display text. The collection node goes
                                ' into the lookup argument, the slot that holds the FKVP string
                                ' for SupportContractType, while related table and field access
                                ' stay empty.
                                AddModelInformation(_clientObjectModelLookup, "Client.Edf." & edfrow(0).ToString,
                       fieldmap, "", dataType, collectionNode, relatedTable, fieldAccess, desc, "")
                            Next
                        End If
                    End Using
                End If
            End With
        End If

        ' Returns the cached dictionary itself, so changes a caller makes are seen by later calls
        ' until a refresh.
        Return _clientObjectModelLookup
    End Function

End Class
