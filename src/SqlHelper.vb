Imports System.Globalization

''' <summary>
''' Builds simple MySQL statements for one table from column/value pairs. Set data gives the
''' values of an INSERT or UPDATE and the column list of a select; where data is ANDed. Values are
''' written by their runtime type, whatever ColumnTypes says: Nothing or DBNull as NULL (but a
''' Nothing set as SqlText as '', as the text columns are NOT NULL), Boolean as 1/0, Date as
''' 'yyyy-MM-dd HH:mm:ss', numbers bare and invariant, enums as their number, and anything else
''' as an escaped quoted string. Names are backticked unless they already are.
''' </summary>
Public Class SqlHelper

    Public Enum ColumnTypes
        SqlText
        SqlInteger
        SqlDateTime
        SqlDouble
    End Enum

    Public NotInheritable Class Tables
        Public Const RetiredAssets As String = ManagedConstants.TableRetiredAssets
    End Class

    Public NotInheritable Class Columns
        Public NotInheritable Class Computers
            Public Const ComputerID As String = ManagedConstants.TableComputers_ComputerId
        End Class

        Public NotInheritable Class RetiredAssets
            Public Const ID As String = ManagedConstants.TableRetiredAssets_ID
            Public Const ClientID As String = ManagedConstants.TableRetiredAssets_ClientID
            Public Const LocationID As String = ManagedConstants.TableRetiredAssets_LocationID
            Public Const Name As String = ManagedConstants.TableRetiredAssets_Name
            Public Const OS As String = ManagedConstants.TableRetiredAssets_OS
            Public Const WinDir As String = ManagedConstants.TableRetiredAssets_WinDir
            Public Const Version As String = ManagedConstants.TableRetiredAssets_Version
            Public Const BiosName As String = ManagedConstants.TableRetiredAssets_BiosName
            Public Const BiosVer As String = ManagedConstants.TableRetiredAssets_BiosVer
            Public Const BiosMFG As String = ManagedConstants.TableRetiredAssets_BiosMFG
            Public Const BiosFlash As String = ManagedConstants.TableRetiredAssets_BiosFlash
            Public Const USB As String = ManagedConstants.TableRetiredAssets_USB
            Public Const Tape As String = ManagedConstants.TableRetiredAssets_Tape
            Public Const Sound As String = ManagedConstants.TableRetiredAssets_Sound
            Public Const SCSI As String = ManagedConstants.TableRetiredAssets_SCSI
            Public Const Serial As String = ManagedConstants.TableRetiredAssets_Serial
            Public Const Parallel As String = ManagedConstants.TableRetiredAssets_Parallel
            Public Const Comment As String = ManagedConstants.TableRetiredAssets_Comment
            Public Const Memory As String = ManagedConstants.TableRetiredAssets_Memory
            Public Const Video As String = ManagedConstants.TableRetiredAssets_Video
            Public Const Processors As String = ManagedConstants.TableRetiredAssets_Processors
            Public Const Nic As String = ManagedConstants.TableRetiredAssets_Nic
            Public Const DNSInfo As String = ManagedConstants.TableRetiredAssets_DNSInfo
            Public Const LocalAddress As String = ManagedConstants.TableRetiredAssets_LocalAddress
            Public Const RouterAddress As String = ManagedConstants.TableRetiredAssets_RouterAddress
            Public Const Modems As String = ManagedConstants.TableRetiredAssets_Modems
            Public Const AssetTag As String = ManagedConstants.TableRetiredAssets_AssetTag
            Public Const Assetdate As String = ManagedConstants.TableRetiredAssets_Assetdate
            Public Const RetiredDate As String = ManagedConstants.TableRetiredAssets_RetiredDate
            Public Const RetireComments As String = ManagedConstants.TableRetiredAssets_RetireComments
            Public Const ComputerID As String = ManagedConstants.TableRetiredAssets_ComputerID
            Public Const Password As String = ManagedConstants.TableRetiredAssets_Password
        End Class
    End Class

    Private _table As String = ""
    Private ReadOnly _setData As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly _whereData As New List(Of KeyValuePair(Of String, Object))

    Public Sub New()
    End Sub

    Public Sub New(ByVal argTable As String)
        _table = argTable
    End Sub

    Public Sub AddQuickSetData(ByVal argColumn As String, ByVal argValue As Object, Optional ByVal argType As ColumnTypes = ColumnTypes.SqlText)
        If argValue Is Nothing AndAlso argType = ColumnTypes.SqlText Then argValue = ""
        _setData.Add(New KeyValuePair(Of String, Object)(argColumn, argValue))
    End Sub

    Public Sub AddQuickWhereData(ByVal argColumn As String, ByVal argValue As Object, Optional ByVal argType As ColumnTypes = ColumnTypes.SqlText)
        _whereData.Add(New KeyValuePair(Of String, Object)(argColumn, argValue))
    End Sub

    ''' <summary>
    ''' INSERT of the set data. No caller passes either flag as True; they are taken and not used.
    ''' </summary>
    Public Function BuildQuickInsertSqlStatment(Optional ByVal argFlag1 As Boolean = False, Optional ByVal argFlag2 As Boolean = False) As String
        Return String.Format("INSERT INTO {0} ({1}) VALUES ({2});", QuoteName(_table),
                             String.Join(",", _setData.Select(Function(d) QuoteName(d.Key))),
                             String.Join(",", _setData.Select(Function(d) FormatValue(d.Value))))
    End Function

    ''' <summary>
    ''' UPDATE of the set data; without where data every row is changed. The flag is not used.
    ''' </summary>
    Public Function BuildQuickUpdateSqlStatment(Optional ByVal argFlag As Boolean = False) As String
        Return String.Format("UPDATE {0} SET {1}{2};", QuoteName(_table),
                             String.Join(",", _setData.Select(Function(d) QuoteName(d.Key) & " = " & FormatValue(d.Value))),
                             BuildWhereClause())
    End Function

    ''' <summary>
    ''' DELETE; without where data every row is removed. The flag is not used.
    ''' </summary>
    Public Function BuildQuickDeleteSqlStatment(Optional ByVal argFlag As Boolean = False) As String
        Return String.Format("DELETE FROM {0}{1};", QuoteName(_table), BuildWhereClause())
    End Function

    ''' <summary>
    ''' Selects the set data columns (values ignored), or * when there are none.
    ''' </summary>
    Public Function BuildQuickSelectStatmenet() As String
        Dim columnList As String = "*"
        If _setData.Count > 0 Then columnList = String.Join(",", _setData.Select(Function(d) QuoteName(d.Key)))
        Return String.Format("SELECT {0} FROM {1}{2};", columnList, QuoteName(_table), BuildWhereClause())
    End Function

    ''' <summary>
    ''' argWhere is used as given, after " WHERE " when it is not empty. No ";" is added, so callers
    ''' may append to the result.
    ''' </summary>
    Public Shared Function BuildSelectStatement(ByVal argTable As String, ByVal argWhere As String, ByVal ParamArray argColumns() As String) As String
        Dim columnList As String = "*"
        If argColumns IsNot Nothing AndAlso argColumns.Length > 0 Then columnList = String.Join(",", argColumns.Select(Function(c) QuoteName(c)))
        Dim sql As String = String.Format("SELECT {0} FROM {1}", columnList, QuoteName(argTable))
        If Not String.IsNullOrEmpty(argWhere) Then sql &= " WHERE " & argWhere
        Return sql
    End Function

    ''' <summary>
    ''' True when the data set has a first table with at least one row.
    ''' </summary>
    Public Shared Function IsDataSetPopulated(ByVal argDataSet As DataSet) As Boolean
        Return argDataSet IsNot Nothing AndAlso argDataSet.Tables.Count > 0 AndAlso argDataSet.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Each number followed by a comma, e.g. "3,7,12,". Nothing gives "".
    ''' </summary>
    Public Shared Function IntegerListToCSV(ByVal argList As IEnumerable(Of Integer)) As String
        If argList Is Nothing Then Return ""
        Return String.Concat(argList.Select(Function(i) i.ToString(CultureInfo.InvariantCulture) & ","))
    End Function

    ''' <summary>
    ''' Reads comma-separated integers, skipping empty items. Nothing gives an empty list.
    ''' </summary>
    Public Shared Function CSVToIntegerList(ByVal argText As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        If argText Is Nothing Then Return result
        For Each item As String In argText.Split(","c)
            If item.Trim() <> "" Then result.Add(Integer.Parse(item.Trim(), CultureInfo.InvariantCulture))
        Next
        Return result
    End Function

    Private Function BuildWhereClause() As String
        If _whereData.Count = 0 Then Return ""
        Return " WHERE " & String.Join(" AND ", _whereData.Select(Function(d) QuoteName(d.Key) & If(IsNullValue(d.Value), " IS NULL", " = " & FormatValue(d.Value))))
    End Function

    Private Shared Function QuoteName(ByVal argName As String) As String
        If argName.StartsWith("`") Then Return argName
        Return "`" & argName & "`"
    End Function

    Private Shared Function IsNullValue(ByVal argValue As Object) As Boolean
        Return argValue Is Nothing OrElse TypeOf argValue Is DBNull
    End Function

    Private Shared Function FormatValue(ByVal argValue As Object) As String
        If IsNullValue(argValue) Then Return "NULL"
        If TypeOf argValue Is Boolean Then Return If(CBool(argValue), "1", "0")
        If TypeOf argValue Is Date Then Return "'" & CDate(argValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        If TypeOf argValue Is [Enum] Then argValue = Convert.ChangeType(argValue, [Enum].GetUnderlyingType(argValue.GetType()))
        Select Case Type.GetTypeCode(argValue.GetType())
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return Convert.ToString(argValue, CultureInfo.InvariantCulture)
        End Select
        Return "'" & StringUtilities.EscapeStringForSql(argValue.ToString()) & "'"
    End Function
End Class
