''' <summary>
''' Reads, inserts, updates and deletes rows of the "contacts" table through the injected SQL
''' repository, and one shared row mapper turns each result row into a ManagedContact.
''' AddQuickSetData sends the same twenty columns to SqlHelper for Create, Update and the
''' single-contact select. Other methods read the form-13 rows of ExtraField and ExtraFieldData to
''' give field-map pairs and per-contact extra field values. GetObjectModelLookupInformation builds
''' and caches one lookup that holds the contact fields, the extra fields, and renamed copies of the
''' client and location lookups it gets through the context. List reads return an empty list when no
''' rows come back, and the single read returns Nothing.
''' </summary>
Public Class ManagedSqlContactRepository
    Implements IManagedContactRepository

    Private _sqlRepository As IManagedSqlRepository
    ''' <summary>
    ''' Used only in GetObjectModelLookupInformation, to reach the client and location repositories
    ''' whose lookups are merged into the contact lookup.
    ''' </summary>
    Private _context As IContext
    ''' <summary>
    ''' Cache for GetObjectModelLookupInformation. It stays Nothing until the first call. It is
    ''' rebuilt when it is Nothing, when it is empty, or when a refresh is asked for.
    ''' </summary>
    Private _contactObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing

    Public Sub New(ByRef sqlRepository As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = sqlRepository
        _context = context
    End Sub

    Public Function GetAll() As IList(Of IManagedContact) Implements IManagedContactRepository.GetAll
        Dim retval As New List(Of IManagedContact)
        ' An empty where argument selects every contact. ContactFlags is selected here, but
        ' GetSetTableDataFromDataRow has no mapping for it, so it never reaches the contact
        ' objects.
        Dim sql = SqlHelper.BuildSelectStatement("contacts", "",
                                                         {"Address1", "Address2", "AIM", "Cell",
                                                          "City", "ClientID", "ContactID", "Email",
                                                          "Emailpassword", "ExternalID", "Fax", "Firstname",
                                                          "GUID", "ICQ", "Last_Date", "Last_User", "LastName",
                                                          "LocationID", "MSN", "NetBiosName", "Pager", "password",
                                                          "Phone", "PWSetFlag", "State", "WebSecurity", "Zip", "ContactFlags"})

        Using dataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim contact As New ManagedContact
                    ' ContactId is set first and then set again by the mapper from the same
                    ' column. Both reads use CInt, so a DBNull ContactID throws here.
                    contact.ContactId = CInt(row("ContactID"))
                    GetSetTableDataFromDataRow(row, contact)
                    retval.Add(contact)
                Next
            End If
        End Using

        Return retval
    End Function

    Public Function GetByClientId(clientId As Integer) As IList(Of IManagedContact) Implements IManagedContactRepository.GetByClientId
        Dim retval As New List(Of IManagedContact)
        ' The filter is built with String.Format from an Integer, so the text can hold only digits
        ' and a leading minus sign. With clientId 12 it is "ClientID = 12".
        Dim sql = SqlHelper.BuildSelectStatement("contacts", String.Format("{0} = {1}", "ClientID", clientId),
                                                         {"Address1", "Address2", "AIM", "Cell",
                                                          "City", "ClientID", "ContactID", "Email",
                                                          "Emailpassword", "ExternalID", "Fax", "Firstname",
                                                          "GUID", "ICQ", "Last_Date", "Last_User", "LastName",
                                                          "LocationID", "MSN", "NetBiosName", "Pager", "password",
                                                          "Phone", "PWSetFlag", "State", "WebSecurity", "Zip"})

        Using dataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim contact As New ManagedContact
                    contact.ContactId = CInt(row("ContactID"))
                    GetSetTableDataFromDataRow(row, contact)
                    retval.Add(contact)
                Next
            End If
        End Using

        Return retval
    End Function

    Public Function GetByContactId(contactId As Integer) As IManagedContact Implements IManagedContactRepository.GetByContactId
        ' The helper collects set and where entries and then builds the select text from them. It
        ' is not the static BuildSelectStatement used by the list methods.
        Dim sqlHelper As New SqlHelper("contacts")
        Dim contact As New ManagedContact
        contact.ContactId = contactId
        ' Sends the twenty contact columns to the helper. The contact has only ContactId filled in
        ' at this point, so every other value comes from the new ManagedContact's defaults.
        AddQuickSetData(sqlHelper, contact)
        sqlHelper.AddQuickWhereData("ContactID", contactId, SqlHelper.ColumnTypes.SqlInteger)
        Dim sql As String = sqlHelper.BuildQuickSelectStatmenet()

        Using dataSet = _sqlRepository.RetrieveDataSet(sql)
            ' No matching row gives Nothing, not an empty contact, so callers must check for
            ' Nothing.
            If Not SqlHelper.IsDataSetPopulated(dataSet) Then
                Return Nothing
            End If

            ' Only the first row is mapped. Any further rows with the same ContactID are ignored.
            Dim row As DataRow = dataSet.Tables(0).Rows(0)
            GetSetTableDataFromDataRow(row, contact)
        End Using
        Return contact
    End Function

    Public Function GetByLocationId(locationId As Integer) As IList(Of IManagedContact) Implements IManagedContactRepository.GetByLocationId
        Dim retval As New List(Of IManagedContact)
        ' Same column list and row handling as GetByClientId, filtered on LocationID instead. For
        ' example, locationId 5 gives "LocationID = 5".
        Dim sql = SqlHelper.BuildSelectStatement("contacts", String.Format("{0} = {1}", "LocationID", locationId),
                                                         {"Address1", "Address2", "AIM", "Cell",
                                                          "City", "ClientID", "ContactID", "Email",
                                                          "Emailpassword", "ExternalID", "Fax", "Firstname",
                                                          "GUID", "ICQ", "Last_Date", "Last_User", "LastName",
                                                          "LocationID", "MSN", "NetBiosName", "Pager", "password",
                                                          "Phone", "PWSetFlag", "State", "WebSecurity", "Zip"})

        Using dataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim contact As New ManagedContact
                    contact.ContactId = CInt(row("ContactID"))
                    GetSetTableDataFromDataRow(row, contact)
                    retval.Add(contact)
                Next
            End If
        End Using

        Return retval
    End Function

    ''' <summary>
    ''' Shared by GetByContactId, Create and Update, so a column added or removed here changes all
    ''' three statements. ContactID is part of the set, which means Create and Update both write the
    ''' contact's current ContactId value.
    ''' </summary>
    Private Sub AddQuickSetData(ByVal sqlHelper As SqlHelper, ByVal contact As IManagedContact)
        sqlHelper.AddQuickSetData("Address1", contact.Address1, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Address2", contact.Address2, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("AIM", contact.AIM, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Cell", contact.Cell, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("City", contact.City, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("ClientID", contact.ClientId, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("ContactID", contact.ContactId, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Email", contact.Email, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("ExternalID", contact.ExternalId, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Fax", contact.Fax, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Firstname", contact.FirstName, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("GUID", contact.Guid, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("ICQ", contact.ICQ, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("LastName", contact.LastName, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("LocationID", contact.LocationId, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("MSN", contact.MSN, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Pager", contact.Pager, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Phone", contact.Phone, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("State", contact.State, SqlHelper.ColumnTypes.SqlText)
        sqlHelper.AddQuickSetData("Zip", contact.Zipcode, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Fills the contact from whichever of its twenty known columns the row's table holds, so
    ''' callers may select any subset. Selected columns with no entry here, such as Emailpassword,
    ''' Last_Date or password, are skipped. A DBNull value in a mapped column makes CStr or CInt
    ''' throw an InvalidCastException.
    ''' </summary>
    Private Sub GetSetTableDataFromDataRow(row As DataRow, contact As IManagedContact)
        If (row.Table.Columns.Contains("Address1")) Then contact.Address1 = CStr(row("Address1"))
        If (row.Table.Columns.Contains("Address2")) Then contact.Address2 = CStr(row("Address2"))
        If (row.Table.Columns.Contains("AIM")) Then contact.AIM = CStr(row("AIM"))
        If (row.Table.Columns.Contains("Cell")) Then contact.Cell = CStr(row("Cell"))
        If (row.Table.Columns.Contains("City")) Then contact.City = CStr(row("City"))
        If (row.Table.Columns.Contains("ClientID")) Then contact.ClientId = CInt(row("ClientID"))
        If (row.Table.Columns.Contains("ContactID")) Then contact.ContactId = CInt(row("ContactID"))
        If (row.Table.Columns.Contains("Email")) Then contact.Email = CStr(row("Email"))
        ' ExternalID is read with CInt, unlike the text columns around it, so its stored value
        ' must convert to an integer.
        If (row.Table.Columns.Contains("ExternalID")) Then contact.ExternalId = CInt(row("ExternalID"))
        If (row.Table.Columns.Contains("Fax")) Then contact.Fax = CStr(row("Fax"))
        If (row.Table.Columns.Contains("Firstname")) Then contact.FirstName = CStr(row("Firstname"))
        If (row.Table.Columns.Contains("GUID")) Then contact.Guid = CStr(row("GUID"))
        If (row.Table.Columns.Contains("ICQ")) Then contact.ICQ = CStr(row("ICQ"))
        If (row.Table.Columns.Contains("LastName")) Then contact.LastName = CStr(row("LastName"))
        If (row.Table.Columns.Contains("LocationID")) Then contact.LocationId = CInt(row("LocationID"))
        If (row.Table.Columns.Contains("MSN")) Then contact.MSN = CStr(row("MSN"))
        If (row.Table.Columns.Contains("Pager")) Then contact.Pager = CStr(row("Pager"))
        If (row.Table.Columns.Contains("Phone")) Then contact.Phone = CStr(row("Phone"))
        If (row.Table.Columns.Contains("State")) Then contact.State = CStr(row("State"))
        If (row.Table.Columns.Contains("Zip")) Then contact.Zipcode = CStr(row("Zip"))
    End Sub

    Public Function Create(contact As IManagedContact) As Integer Implements IManagedContactRepository.Create
        Dim sqlHelper = New SqlHelper("contacts")
        AddQuickSetData(sqlHelper, contact)
        ' The identifier returned by the insert is written back onto the caller's contact object
        ' as well as returned. After Create, the passed-in instance holds its new ContactId.
        contact.ContactId = _sqlRepository.ExecuteInsertGetIdentifier(sqlHelper.BuildQuickInsertSqlStatment(False, False))
        Return contact.ContactId
    End Function

    Public Function Delete(contact As IManagedContact) As Integer Implements IManagedContactRepository.Delete
        Dim sqlHelper = New SqlHelper("contacts")
        ' Only the ContactID of the passed contact matters here. No other property is read.
        sqlHelper.AddQuickWhereData("ContactID", contact.ContactId, SqlHelper.ColumnTypes.SqlInteger)
        ' Whatever ExecuteInsertGetIdentifier returns for the delete statement is handed straight
        ' back to the caller.
        Return _sqlRepository.ExecuteInsertGetIdentifier(sqlHelper.BuildQuickDeleteSqlStatment(False))
    End Function

    Public Function Update(contact As IManagedContact) As Integer Implements IManagedContactRepository.Update
        Dim sqlHelper = New SqlHelper("contacts")
        ' Targets the single row with this ContactID and then overwrites all twenty columns from
        ' AddQuickSetData with the contact's current values, even ones the caller did not change.
        sqlHelper.AddQuickWhereData("ContactID", contact.ContactId, SqlHelper.ColumnTypes.SqlInteger)
        AddQuickSetData(sqlHelper, contact)
        Return _sqlRepository.ExecuteInsertGetIdentifier(sqlHelper.BuildQuickUpdateSqlStatment(False))
    End Function

    Public Function GetDynamicFieldMapNames() As IList(Of KeyValuePair(Of String, String)) Implements IManagedContactRepository.GetDynamicFieldMapNames
        Dim retval As New List(Of KeyValuePair(Of String, String))
        ' Column 0 is LTGuid and column 1 is Name, by the order of this select. The loop below
        ' relies on that order when it reads by index.
        Dim sql As String = "SELECT LTGuid,Name FROM ExtraField WHERE FORM= 13"
        Using dataset As DataSet = _sqlRepository.RetrieveDataSet(sql)
            If (SqlHelper.IsDataSetPopulated(dataset)) Then
                For Each dtrow As DataRow In dataset.Tables(0).Rows
                    ' The key uses the same "Contact.Edf." plus LTGuid form as the extra field
                    ' keys in GetObjectModelLookupInformation, so an entry here can be matched to
                    ' one in that lookup. The value is the readable name under the same prefix.
                    Dim fieldMapEntry As New KeyValuePair(Of String, String)("Contact.Edf." + dtrow(0).ToString(), "Contact.Edf." + dtrow(1).ToString())
                    retval.Add(fieldMapEntry)
                Next
            End If
        End Using
        Return retval
    End Function

    ''' <summary>
    ''' Returns one entry per extra field. Each entry holds the field id, name, value and
    ''' LTGuid.
    ''' </summary>
    Public Function GetExtraFieldData(contactId As Integer) As IList(Of IManagedExtraFieldData) Implements IManagedContactRepository.GetExtraFieldData
        Dim retval As New List(Of IManagedExtraFieldData)
        Dim extraFieldIdsSeen As New HashSet(Of Integer)
        ' Rows with efd.id 0 act as defaults shared by all contacts. Sorting efd.id in descending
        ' order puts a positive contactId's rows ahead of the id-0 rows, and the dedup below
        ' depends on that. For example, with contactId 42, ExtraFieldId 7 has rows for id 42 and
        ' id 0, and the id-42 row comes first and is kept. ExtraFieldId 9 has only an id-0 row, so
        ' its default is returned.
        Dim sql As String = String.Format("SELECT efd.id,efd.ExtraFieldId, efd.Value,ef.Name,ef.LTGuid FROM ExtraField ef JOIN ExtraFieldData efd ON (ef.ID = efd.ExtraFieldID) WHERE (efd.ID={0} OR efd.id=0) AND ef.form = 13 ORDER BY Efd.id DESC ", contactId)
        Dim extraFieldId As Integer

        Using dataSet = _sqlRepository.RetrieveDataSet(sql)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    ' A field's id is kept in extraFieldIdsSeen once added. Later rows for the
                    ' same id are skipped, so each extra field appears once at most.
                    extraFieldId = CInt(row("ExtraFieldId"))
                    ' Only the first row seen for each ExtraFieldId is kept, so the contact's own
                    ' value wins over the id-0 default.
                    If Not extraFieldIdsSeen.Contains(extraFieldId) Then
                        Dim extraFieldData As New ManagedExtraFieldData
                        extraFieldData.ExtraFieldId = CInt(row("ExtraFieldId"))
                        ' ToString on every column turns a DBNull Name, Value or LTGuid into an
                        ' empty string instead of throwing.
                        extraFieldData.ExtraFieldName = row("Name").ToString()
                        extraFieldData.ExtraFieldValue = row("Value").ToString()
                        extraFieldData.ExtraFieldGuid = row("LTGuid").ToString()
                        retval.Add(extraFieldData)
                        extraFieldIdsSeen.Add(extraFieldId)
                    End If
                Next
            End If
        End Using

        Return retval
    End Function

    ''' <summary>
    ''' Returns the cached dictionary itself, not a copy, so callers that change it change the
    ''' cache. doRefresh is passed on to the client and location repositories, so one refresh
    ''' rebuilds all three lookups.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation)
        Dim clientLookup As Dictionary(Of String, EvvaLinObjectModelInformation)
        Dim locationLookup As Dictionary(Of String, EvvaLinObjectModelInformation)
        Dim displayText As String
        ' An empty cached dictionary counts as unbuilt, so a lookup that once came back empty is
        ' retried on the next call.
        If (_contactObjectModelLookup Is Nothing OrElse _contactObjectModelLookup.Count = 0 OrElse doRefresh) Then
            _contactObjectModelLookup = Nothing
            _contactObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)

            With _contactObjectModelLookup
                '*************************************************************************************************************************
                '*** ADD ALL 'FIELD' METHODS
                '*************************************************************************************************************************
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Address.City", "Contact.Address.City", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.City",
                                                       "City of the Contact's address.", "")
                '//Returns the State this Contact's Address is located.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Address.State", "Contact.Address.State", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.State",
                                                       "State acronym for the Contact.", "")
                '//Returns the first street line for this Contact's Address.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Address.StreetLineOne", "Contact.Address.StreetLineOne", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Address1",
                                                       "First street line of address.", "")
                '//Returns the second street line for this Contact's Address.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Address.StreetLineTwo", "Contact.Address.StreetLineTwo", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Address2",
                                                       "Second street line of address.", "")
                '//Returns the Zip for this Contact's Address.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Address.Zip", "Contact.Address.Zip", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Zip",
                                                       "Zipcode for the Contact.", "")

                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.Cell", "Contact.General.Cell", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Cell",
                                                       "Cell number for the Contact.", "")
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.Fax", "Contact.General.Fax", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Fax",
                                                       "Fax number for the Contact.", "")
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.FirstName", "Contact.General.FirstName", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.FirstName",
                                                       "First name of the Contact.", "")
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.LastName", "Contact.General.LastName", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.LastName",
                                                       "Last name of the Contact.", "")
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.Phone", "Contact.General.Phone", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "", "", "Contacts.Phone",
                                                       "Phone number for the Contact.", "")

                ' The last argument is a SQL expression, not a column. It yields 1 when bit value
                ' 1 is set in ContactFlags. For example, flags 3 give 1 and flags 2 give 0.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.IsManaged", "Contact.General.IsManaged", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "", "", "IF((Contacts.ContactFlags & 1) <> 0, 1, 0)",
                                                       "Whether the Contact is Managed or not.", "")

                ' Unlike IsManaged, this yields 1 when bit value 2 is clear. Flags 1 give 1
                ' (activated), and flags 3 give 0.
                ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.General.IsActivated", "Contact.General.IsActivated", "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "", "", "IF((Contacts.ContactFlags & 2) <> 2, 1, 0)",
                                                       "Whether the Contact is Activated or not.", "")
                '*************************************************************************************************************************
                '*** END: ADD ALL 'FIELD' METHODS
                '*************************************************************************************************************************

                '*** ADD EXTRA FIELDS
                Dim sqlExtraField As String = "SELECT LTGuid,Name,Section,Fill,FType,UnEditable FROM ExtraField WHERE FORM= 13"
                ' Columns by index: 0 LTGuid, 1 Name, 2 Section, 3 Fill, 4 FType, 5 UnEditable.
                ' The code below reads them by position, so the select order must not change.
                Using dataset As DataSet = _sqlRepository.RetrieveDataSet(sqlExtraField)
                    If (SqlHelper.IsDataSetPopulated(dataset)) Then
                        For Each dtrow As DataRow In dataset.Tables(0).Rows
                            'Extra Data Field.Default.<Extra Field Name>
                            If (dtrow(2).ToString().Length > 0) Then
                                ' An extra field with Section "Billing" and Name "Code" is shown
                                ' as "Contact.Extra Data Field.Billing.Code". A field with an
                                ' empty section falls under "Default".
                                displayText = "Contact.Extra Data Field." + dtrow(2).ToString() + "." + dtrow(1).ToString()
                            Else
                                displayText = "Contact.Extra Data Field.Default." + dtrow(1).ToString()
                            End If
                            Dim defaultValue As String = ""
                            Dim helpText As String = ""
                            Dim relatedTable As String = ""
                            Dim fieldAccess As String = ""
                            ' Every branch of the Select below assigns fldType, so this starting
                            ' value is never what gets stored.
                            Dim fldType As EvvaLinObjectModelInformation.DataTypeEnum = Nothing
                            ' FType is compared as text. "1" maps to boolean, and "0", "2" and any
                            ' other value map to text. Only "2" also turns Fill into a default
                            ' value.
                            Select Case dtrow(4).ToString()
                                Case "0"
                                    fldType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                    Exit Select
                                Case "1"
                                    fldType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                                    Exit Select
                                Case "2"
                                    fldType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText

                                    Dim vals() As String
                                    If dtrow(3).ToString().Contains("|") Then
                                        ' The text after the first "|" in Fill is the tooltip,
                                        ' read further down, so only the part before it is split
                                        ' on "~" into choices.
                                        vals = dtrow(3).ToString().Split("|"c)(0).Split("~"c)
                                    Else
                                        vals = dtrow(3).ToString().Split("~"c)
                                    End If
                                    ' A Fill with no "~" gives a single element, so defaultValue
                                    ' stays empty for that field.
                                    If (vals.Length > 1) Then
                                        ' A non-empty first choice means a fixed list. Each choice
                                        ' is turned into "value|value". For example, Fill
                                        ' "a~b|Pick" gives "KVP:a|a||b|b", or "FKVP:a|a||b|b" when
                                        ' UnEditable is "1".
                                        If (vals(0).Length > 0) Then
                                            For idx = 0 To vals.Length - 1
                                                vals(idx) += String.Format("|{0}", vals(idx))
                                            Next
                                            defaultValue = String.Format("{0}KVP:{1}", If(dtrow(5).ToString() = "1", "F", ""), String.Join("||", vals))
                                        Else
                                            ' An empty first choice means Fill started with "~".
                                            ' The second element is then passed on under a
                                            ' "MYSQL:" tag, and any elements after it are dropped.
                                            ' For example, "~X" gives "MYSQL:X".
                                            defaultValue = String.Format("{0}MYSQL:{1}", If(dtrow(5).ToString() = "1", "F", ""), vals(1))
                                        End If
                                    End If

                                Case Else
                                    fldType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText

                            End Select

                            ' This runs for every field type, not only type "2". Only the segment
                            ' after the first "|" becomes the help text, so "a~b|Pick one" gives
                            ' "Pick one", and any further "|" segments are ignored.
                            Dim edfTooltip As String() = dtrow(3).ToString().Split("|"c)
                            If (edfTooltip.Count > 1) Then
                                helpText = edfTooltip(1)
                            End If

                            ' The key uses the extra field's LTGuid, so two extra fields with the
                            ' same name but different LTGuids stay separate entries.
                            ManagedSqlHelpers.AddModelInformation(_contactObjectModelLookup, "Contact.Edf." + dtrow(0).ToString(), displayText, "",
                                                                  fldType,
                                                                  defaultValue,
                                                                  relatedTable, fieldAccess, helpText, "")

                        Next
                    End If
                End Using

                ' --- update the client Key Name
                clientLookup = CType(_context.Clients(), ManagedSqlClientRepository).GetObjectModelLookupInformation(doRefresh)
                ' Each client entry is stored under "Contact." plus its original key. The indexer
                ' assignment replaces any entry already under that key instead of throwing.
                For Each itm As String In clientLookup.Keys
                    Dim client_lti As New EvvaLinObjectModelInformation
                    ' The renaming below is applied to the object returned by Clone, not to the
                    ' value held in clientLookup.
                    client_lti = CType(clientLookup(itm).Clone(), EvvaLinObjectModelInformation)
                    client_lti.ObjectModelKey = "Contact." + client_lti.ObjectModelKey
                    client_lti.ObjectModelText = "Contact." + client_lti.ObjectModelText
                    ' CollectionNodes gets the "Client." prefix only when it is non-empty, so
                    ' entries with no collection path keep an empty value.
                    If (client_lti.CollectionNodes.Length > 0) Then client_lti.CollectionNodes = "Client." + client_lti.CollectionNodes
                    _contactObjectModelLookup("Contact." + itm) = client_lti
                Next

                ' --- update the location Key Name
                locationLookup = CType(_context.Locations(), ManagedSqlLocationRepository).GetObjectModelLookupInformation(doRefresh)
                For Each itm As String In locationLookup.Keys
                    Dim location_lti As New EvvaLinObjectModelInformation
                    location_lti = CType(locationLookup(itm).Clone(), EvvaLinObjectModelInformation)
                    location_lti.ObjectModelKey = "Contact." + location_lti.ObjectModelKey
                    location_lti.ObjectModelText = "Contact." + location_lti.ObjectModelText
                    ' Mirrors the client merge, but marks collection paths with "Location."
                    ' instead.
                    If (location_lti.CollectionNodes.Length > 0) Then location_lti.CollectionNodes = "Location." + location_lti.CollectionNodes
                    _contactObjectModelLookup("Contact." + itm) = location_lti
                Next

            End With

        End If

        ' When the cache was already filled and no refresh was asked for, this returns the earlier
        ' dictionary without querying the database.
        Return _contactObjectModelLookup
    End Function

End Class
