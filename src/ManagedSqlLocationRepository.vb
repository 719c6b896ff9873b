' Reads and writes the locations table through the injected IManagedSqlRepository and builds a
' cached catalogue of location fields. Reads list the columns with AddLocationSelectColumns,
' optionally filter by ClientId or LocationId, and turn rows into ManagedLocation objects with
' GetLocationFromRow, while writes fill a SqlHelper via AddLocationToHelper.
' GetObjectModelLookupInformation assembles a dictionary keyed by dotted names such as
' "Location.General.Name", made of fixed entries plus one entry per extra field row read from the
' database. The dictionary is kept in a field until a refresh is requested.
Imports Interfaces

Public Class ManagedSqlLocationRepository
    Implements IManagedLocationRepository


    ''' <summary>
    ''' Runs every statement built here, including the extra field query in
    ''' GetObjectModelLookupInformation.
    ''' </summary>
    Dim _db As IManagedSqlRepository
    Dim _context As IContext

    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _db = argDb
        _context = context
    End Sub

    ''' <summary>
    ''' Returns an empty list when nothing matches or the query yields no table, so a client without
    ''' locations is not an error.
    ''' </summary>
    Public Function GetAllClientLocations(argClientId As Integer) As List(Of IManagedLocation) Implements IManagedLocationRepository.GetAllClientLocations
        Dim result As New List(Of IManagedLocation)
        Dim helper As New SqlHelper("locations")
        AddLocationSelectColumns(helper)
        helper.AddQuickWhereData("ClientId", argClientId, SqlHelper.ColumnTypes.SqlText)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    result.Add(GetLocationFromRow(row))
                Next
            End If

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches; if several rows share the id, only the first is used.
    ''' </summary>
    Function GetLocationById(argId As Integer) As IManagedLocation Implements IManagedLocationRepository.GetLocationById
        Dim result As IManagedLocation = Nothing
        Dim helper As New SqlHelper("locations")
        AddLocationSelectColumns(helper)
        helper.AddQuickWhereData("LocationId", argId, SqlHelper.ColumnTypes.SqlText)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    result = GetLocationFromRow(ds.Tables(0).Rows(0))
                End If
            End If
        End Using

        Return result
    End Function


    ''' <summary>
    ''' The identifier returned by the insert is written into entity.LocationId and returned, so the
    ''' caller's object holds the new id.
    ''' </summary>
    Public Function Create(entity As IManagedLocation) As Integer Implements IManagedRepository(Of IManagedLocation).Create
        Dim helper As New SqlHelper("locations")
        AddLocationToHelper(entity, helper)

        entity.LocationId = _db.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))
        Return entity.LocationId
    End Function

    Public Function Delete(entity As IManagedLocation) As Integer Implements IManagedRepository(Of IManagedLocation).Delete
        ' A Nothing entity returns -9999 at once, and no statement runs.
        If entity Is Nothing Then Return -9999
        Dim helper As New SqlHelper("Locations")
        helper.AddQuickWhereData("LocationId", entity.LocationId, SqlHelper.ColumnTypes.SqlText)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickDeleteSqlStatment(False))
    End Function


    ''' <summary>
    ''' Uses the same row mapping as GetAllClientLocations but without the ClientId filter, so every
    ''' location row is returned.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedLocation) Implements IManagedLocationRepository.GetAll
        Dim result As New List(Of IManagedLocation)
        Dim helper As New SqlHelper("locations")
        AddLocationSelectColumns(helper)

        Using ds = _db.RetrieveDataSet(helper.BuildQuickSelectStatmenet)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    result.Add(GetLocationFromRow(row))
                Next
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Writes all twelve columns, LocationId included, filtered on the entity's LocationId.
    ''' </summary>
    Public Function Update(entity As IManagedLocation) As Integer Implements IManagedRepository(Of IManagedLocation).Update
        Dim helper As New SqlHelper("locations")
        AddLocationToHelper(entity, helper)
        helper.AddQuickWhereData("LocationId", entity.LocationId, SqlHelper.ColumnTypes.SqlText)

        Return _db.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' Twelve columns are written; a column added here needs a matching name in
    ''' AddLocationSelectColumns and GetLocationFromRow, and a Nothing location throws on the first
    ''' property read.
    ''' </summary>
    Private Sub AddLocationToHelper(argLocation As IManagedLocation, argHelper As SqlHelper)
        argHelper.AddQuickSetData("LocationId", argLocation.LocationId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ClientId", argLocation.ClientId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ContactId", argLocation.ContactId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Address", argLocation.Address, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("City", argLocation.City, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Zip", argLocation.Zip, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Comments", argLocation.Comments, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Fax", argLocation.Fax, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", argLocation.Name, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("State", argLocation.State, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Phone", argLocation.Phone, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Country", argLocation.Country, SqlHelper.ColumnTypes.SqlText)

    End Sub

    ''' <summary>
    ''' A Nothing helper is skipped quietly; the names must match those GetLocationFromRow reads,
    ''' because DataRow.Item throws for a column the result lacks.
    ''' </summary>
    Private Sub AddLocationSelectColumns(argHelper As SqlHelper)
        If argHelper Is Nothing Then Exit Sub
        argHelper.AddQuickSetData("LocationId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ContactId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("City", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ClientId", Nothing, SqlHelper.ColumnTypes.SqlText)

        argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Phone", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("State", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Zip", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Comments", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Address", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Fax", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Country", Nothing, SqlHelper.ColumnTypes.SqlText)


    End Sub

    ''' <summary>
    ''' CInt throws InvalidCastException on NULL, so LocationId, ClientId and ContactId must be
    ''' filled; the text columns turn NULL into an empty string through DBNull.ToString.
    ''' </summary>
    Private Function GetLocationFromRow(argRow As DataRow) As IManagedLocation
        Dim result As IManagedLocation

        result = New ManagedLocation
        result.LocationId = CInt(argRow.Item("LocationId"))
        result.ClientId = CInt(argRow.Item("ClientId"))
        result.Name = argRow.Item("Name").ToString
        result.ContactId = CInt(argRow.Item("ContactId"))
        result.Address = argRow.Item("Address").ToString
        result.City = argRow.Item("City").ToString
        result.Comments = argRow.Item("Comments").ToString
        result.Fax = argRow.Item("Fax").ToString
        result.Zip = argRow.Item("Zip").ToString
        result.Phone = argRow.Item("Phone").ToString
        result.State = argRow.Item("State").ToString
        result.Country = argRow.Item("Country").ToString


        Return result
    End Function


    ''' <summary>
    ''' Cache for GetObjectModelLookupInformation; it stays Nothing until the first call and is then
    ''' shared by every later call until a refresh.
    ''' </summary>
    Private _locationObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing

    ''' <summary>
    ''' Builds the catalogue only on the first call or when doRefresh is True; otherwise it returns
    ''' the cached dictionary itself, so a caller who changes it also changes what later callers
    ''' receive.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As System.Collections.Generic.Dictionary(Of String, EvvaLinObjectModelInformation) Implements IManagedLocationRepository.GetObjectModelLookupInformation
        If _locationObjectModelLookup Is Nothing OrElse doRefresh Then
            _locationObjectModelLookup = Nothing

            ' A refresh assigns a new dictionary instead of clearing the old one, so a dictionary
            ' handed out earlier keeps its contents.
            _locationObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)

            'Custom Properties Derived Properties
            With _locationObjectModelLookup
                ' Fixed entries map a dotted model name to a Locations column, for example
                ' "Location.Address.City" to Locations.City, each with a description text.
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Address.City", "Location.Address.City", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.City", "City of the Locations's address.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Address.State", "Location.Address.State", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.State", "State acronym for the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Address.StreetLineOne", "Location.Address.StreetLineOne", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Address", "Street line of address.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Address.Zip", "Location.Address.Zip", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Zip", "Zipcode for the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Comments", "Location.General.Comments", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Comments", "Comments about the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Fax", "Location.General.Fax", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Fax", "Fax number for the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Name", "Location.General.Name", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Name", "Name of the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Phone", "Location.General.Phone", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Phone", "Primary phone number for the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Comments", "Location.General.Comments", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Comments", "Comments about the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Fax", "Location.General.Fax", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Fax", "Fax number for the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Name", "Location.General.Name", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Name", "Name of the Location.", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Phone", "Location.General.Phone", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Phone", "Primary phone number for the Location.", "")
                ' StreetLineTwo points at Locations.Address2, a column that none of the read or
                ' write methods in this class touch.
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Address.StreetLineTwo", "Location.Address.StreetLineTwo", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Address2", "2nd street line of address.", "")


                ' Password entries name the Passwords table and a join text pairing
                ' Passwords.LocationId with Locations.LocationId, so these fields come from rows
                ' linked to the location rather than from Locations itself.
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Passwords.Title", "Location.Passwords.Title", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.LocationId=Locations.LocationId", "Passwords.Title", "Title given to the location's password", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Passwords.UserName", "Location.Passwords.UserName", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.LocationId=Locations.LocationId", "Passwords.UserName", "The location's password's user name", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Passwords.URLPath", "Location.Passwords.URLPath", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.LocationId=Locations.LocationId", "Passwords.Url", "The URL for the location's password", "")
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Passwords.Notes", "Location.Passwords.Notes", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "Passwords|Passwords.LocationId=Locations.LocationId", "Passwords.Notes", "Any notes for the location's password", "")
                ' The only fixed entry typed as a date; all the other fixed entries are text.
                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Passwords.ExpirationDate", "Location.Passwords.ExpirationDate", "Passwords", EvvaLinObjectModelInformation.DataTypeEnum.TypeDate, "", "Passwords|Passwords.LocationId=Locations.LocationId", "Passwords.ExpireDate", "Date the location's password expires", "")


                ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.General.Country", "Location.General.Country", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "Locations.Country", "Country for the Location.", "")

            End With

            'Add user extra data fields
            If _db IsNot Nothing Then
                ' Reached only when _db is set; without it, the catalogue holds only the fixed
                ' entries.
                Dim sql_query As String

                Dim field_name, edf_comment, model_default_value, model_selections, lookup_table As String
                Dim model_data_type As New EvvaLinObjectModelInformation.DataTypeEnum

                ' The columns are read by position below: 0 LTGuid, 1 Name, 2 Section, 3 Fill, 4
                ' FType, 5 UnEditable. Reordering this select breaks every field built from it.
                sql_query = "SELECT LTGuid,Name,Section,Fill,FType,UnEditable FROM ExtraField WHERE FORM= 2"

                Using ds = _db.RetrieveDataSet(sql_query)

                    ' Rows are processed only when SqlHelper.IsDataSetPopulated accepts the
                    ' result; otherwise no extra fields are added.
                    If SqlHelper.IsDataSetPopulated(ds) Then
                        For Each row As DataRow In ds.Tables(0).Rows

                            ' Display name: with Section "Billing" and Name "Account" it becomes
                            ' "Location.Extra Data Field.Billing.Account", and with an empty
                            ' Section it becomes "Location.Extra Data Field.Default.Account".
                            If row.Item(2).ToString.Length > 0 Then
                                field_name = "Location.Extra Data Field." & row.Item(2).ToString & "." & row.Item(1).ToString
                            Else
                                field_name = "Location.Extra Data Field.Default." & row.Item(1).ToString
                            End If

                            ' Reset for every row so values from the previous field never carry
                            ' over; model_selections and lookup_table stay empty for every extra
                            ' field.
                            model_default_value = ""
                            edf_comment = ""
                            model_selections = ""
                            lookup_table = ""

                            ' An FType of "1" gives a boolean field and "2" a text field with a
                            ' pick list; "0" or any other value gives plain text.
                            Select Case row.Item(4).ToString
                                Case "0"
                                    model_data_type = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                Case "1"
                                    model_data_type = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                                Case "2"
                                    'Text with pick list
                                    model_data_type = EvvaLinObjectModelInformation.DataTypeEnum.TypeText

                                    ' The pick list is the part of Fill before the first "|",
                                    ' split on "~"; any text after that "|" becomes the comment
                                    ' handled further down.
                                    Dim labelList() As String
                                    If row.Item(3).ToString.Contains("|") Then
                                        labelList = row.Item(3).ToString.Split("|"c)(0).Split("~"c)
                                    Else
                                        labelList = row.Item(3).ToString.Split("~"c)
                                    End If

                                    ' With fewer than two labels no default value is set, so a
                                    ' single label produces no pick list.
                                    If labelList.Length > 1 Then
                                        ' A filled first label makes a key/value list in which
                                        ' each label serves as both key and value: Fill "Red~Blue"
                                        ' gives "KVP:Red|Red||Blue|Blue".
                                        If labelList(0).Length > 0 Then
                                            For pickListIndex = 0 To labelList.Length - 1
                                                labelList(pickListIndex) &= String.Format("|{0}", labelList(pickListIndex))
                                            Next

                                            ' UnEditable "1" adds an "F" in front, so the example
                                            ' above becomes "FKVP:Red|Red||Blue|Blue".
                                            model_default_value = String.Format("{0}KVP:{1}", If(row.Item(5).ToString = "1", "F", ""), String.Join("||", labelList))
                                        Else
                                            ' An empty first label means only the second segment
                                            ' is passed on after "MYSQL:": Fill "~abc~def" gives
                                            ' "MYSQL:abc", and later segments are dropped.
                                            model_default_value = String.Format("{0}MYSQL:{1}", If(row.Item(5).ToString = "1", "F", ""), labelList(1))
                                        End If
                                    End If
                                Case Else
                                    model_data_type = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                            End Select

                            ' The comment is the part of Fill after the first "|": Fill
                            ' "Red~Blue|Pick a colour" gives "Pick a colour", and text after a
                            ' second "|" is dropped.
                            Dim fillParts() = row.Item(3).ToString.Split("|"c)
                            If fillParts.Count > 1 Then
                                edf_comment = fillParts(1)
                            End If

                            ' The key is "Location.Edf." followed by the row's LTGuid, while
                            ' field_name serves as the display name; two rows with the same LTGuid
                            ' produce the same key.
                            ManagedSqlHelpers.AddModelInformation(_locationObjectModelLookup, "Location.Edf." &
                                                                    row.Item(0).ToString, field_name, "",
                                                                    model_data_type, model_default_value,
                                                                    model_selections, lookup_table,
                                                                    edf_comment, "")
                        Next
                    End If
                End Using
            End If
        End If

        ' Always a dictionary at this point, holding at least the fixed entries.
        Return _locationObjectModelLookup
    End Function
End Class
