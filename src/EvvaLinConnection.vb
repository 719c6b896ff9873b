Imports EvvaLin.Interfaces
Imports MySqlConnector

' The connection layer over MySqlConnector: connection settings, the factory, and the connection
' that runs raw or parameterized SQL (multi-statement; a DataTable per result set).

''' <summary>
''' Database settings; the factory turns them into a MySqlConnector connection string.
''' </summary>
Public Class EvvaLinConnectionSettings
    Implements IEvvaLinConnectionSettings

    ''' <summary>
    ''' WebPassword, WebUsername and UserID are part of the settings interface, but
    ''' ToConnectionString does not read them, so they have no effect on a direct connection string.
    ''' </summary>
    Public Property WebPassword As String Implements IEvvaLinConnectionSettings.WebPassword
    Public Property WebUsername As String Implements IEvvaLinConnectionSettings.WebUsername
    Public Property UserID As Integer Implements IEvvaLinConnectionSettings.UserID
    Public Property Username As String Implements IEvvaLinConnectionSettings.Username
    Public Property Password As String Implements IEvvaLinConnectionSettings.Password
    ''' <summary>
    ''' ToConnectionString maps Encrypt to SslMode: True gives Required and False gives None.
    ''' </summary>
    Public Property Encrypt As Boolean Implements IEvvaLinConnectionSettings.Encrypt
    ''' <summary>
    ''' ToConnectionString turns on UseCompression when either SlowLink or Compression is True.
    ''' </summary>
    Public Property SlowLink As Boolean Implements IEvvaLinConnectionSettings.SlowLink
    Public Property Compression As Boolean Implements IEvvaLinConnectionSettings.Compression
    Public Property ServerName As String = "localhost" Implements IEvvaLinConnectionSettings.ServerName
    Public Property Port As Integer = 3306 Implements IEvvaLinConnectionSettings.Port
    Public Property Database As String Implements IEvvaLinConnectionSettings.Database
    ''' <summary>
    ''' Pooling defaults to on and MaxPool to 100. A MaxPool of zero or below is skipped, so the
    ''' builder's own pool-size default stays in place.
    ''' </summary>
    Public Property Pooling As Boolean = True Implements IEvvaLinConnectionSettings.Pooling
    Public Property MaxPool As Integer = 100 Implements IEvvaLinConnectionSettings.MaxPool

    Public Shared Function ToConnectionString(settings As IEvvaLinConnectionSettings) As String
        Dim b As New MySqlConnectionStringBuilder With {
            .Server = settings.ServerName, .Port = CUInt(settings.Port), .Database = settings.Database,
            .UserID = settings.Username, .Password = settings.Password,
            .SslMode = If(settings.Encrypt, MySqlSslMode.Required, MySqlSslMode.None),
            .Pooling = settings.Pooling, .UseCompression = settings.Compression OrElse settings.SlowLink,
            .ConvertZeroDateTime = True, .GuidFormat = MySqlGuidFormat.None, .AllowUserVariables = True}
        ' With MaxPool 0, for example, MaximumPoolSize is never assigned.
        If settings.MaxPool > 0 Then b.MaximumPoolSize = CUInt(settings.MaxPool)
        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' The string is rebuilt on every read, so it follows any later change to the properties.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return ToConnectionString(Me)
        End Get
    End Property
End Class

Public Class EvvaLinConnectionFactory
    Implements IEvvaLinConnectionFactory

    Public Function CreateDirectConnection(connectionString As String) As IEvvaLinConnection Implements IEvvaLinConnectionFactory.CreateDirectConnection
        Return New EvvaLinConnection(connectionString)
    End Function

    Public Function CreateWebConnection(server As String, webUsername As String, webPassword As String) As IEvvaLinConnection Implements IEvvaLinConnectionFactory.CreateWebConnection
        ' This method throws on every call, whatever the arguments.
        Throw New NotSupportedException("A web connection goes through the product's web service, which is not part of this library; use CreateConnection or CreateDirectConnection.")
    End Function

    Public Function CreateConnection(connectionInformation As IEvvaLinConnectionSettings) As IEvvaLinConnection Implements IEvvaLinConnectionFactory.CreateConnection
        ' This is the same as
        ' CreateDirectConnection(EvvaLinConnectionSettings.ToConnectionString(connectionInformation)).
        Return New EvvaLinConnection(EvvaLinConnectionSettings.ToConnectionString(connectionInformation))
    End Function
End Class

''' <summary>
''' One MySQL connection, opened on first use and closed on Dispose. Driver errors come out as
''' DatabaseAccessException.
''' </summary>
Public Class EvvaLinConnection
    Implements IEvvaLinConnection

    ''' <summary>
    ''' Each instance owns one driver connection. The constructor does not open it; Run opens it on
    ''' first use.
    ''' </summary>
    Private ReadOnly _connection As MySqlConnection

    Public Sub New(connectionString As String)
        _connection = New MySqlConnection(connectionString)
        ' ServerName is parsed once from the connection string. Setting it later does not change
        ' where the connection goes.
        ServerName = New MySqlConnectionStringBuilder(connectionString).Server
    End Sub

    Public Property ServerName As String Implements IEvvaLinConnection.ServerName

    ''' <summary>
    ''' Every read runs a query, so it may open the connection. Column 1 is the Value column of SHOW
    ''' VARIABLES. The result is True only for "YES" in any case; no row, or a value such as
    ''' "DISABLED", gives False.
    ''' </summary>
    Public ReadOnly Property SSLAvailable As Boolean Implements IEvvaLinConnection.SSLAvailable
        Get
            Dim ds = ExecuteQuery("SHOW VARIABLES LIKE 'have_ssl'")
            Return ds.Tables(0).Rows.Count > 0 AndAlso String.Equals(ds.Tables(0).Rows(0)(1).ToString, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Function GetDatabases() As IEnumerable(Of String) Implements IEvvaLinConnection.GetDatabases
        ' The list holds the first column of each row of the first result table.
        Return ExecuteQuery("SHOW DATABASES").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToList
    End Function

    ''' <summary>Runs the command on the open connection; driver errors are wrapped.</summary>
    Friend Function Run(Of T)(sql As String, parameters As IEnumerable(Of IQueryParameter), work As Func(Of MySqlCommand, T)) As T
        ' Run opens the connection when it is not Open. It binds the parameters, hands the command
        ' to work, and disposes the command afterwards, so work must read all its results before
        ' it returns. Only MySqlException is wrapped; any other exception passes through
        ' unchanged.
        Try
            If _connection.State <> ConnectionState.Open Then _connection.Open()
            Using cmd As New MySqlCommand(sql, _connection)
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        ' Data is a String, so every parameter is bound as text. A Nothing value
                        ' is bound as SQL NULL.
                        cmd.Parameters.AddWithValue(p.Name, If(p.Data Is Nothing, CObj(DBNull.Value), p.Data))
                    Next
                End If
                Return work(cmd)
            End Using
        Catch ex As MySqlException
            ' The wrapper keeps the driver's message and carries the driver exception as its
            ' InnerException.
            Throw New DatabaseAccessException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Fill adds one DataTable per result set of a multi-statement command, named Table, Table1 and
    ''' so on.
    ''' </summary>
    Private Shared Function Fill(cmd As MySqlCommand) As DataSet
        Dim ds As New DataSet
        Using adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(ds)
        End Using
        Return ds
    End Function

    Private Shared Function Scalar(cmd As MySqlCommand) As String
        Dim value = cmd.ExecuteScalar()
        ' Only the first column of the first row is read. No rows and SQL NULL both give Nothing.
        ' Numbers are formatted with the invariant culture, so 1.5 comes back as "1.5" in any
        ' locale.
        Return If(value Is Nothing OrElse TypeOf value Is DBNull, Nothing, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Function ExecuteQuery(query As IParameterizedQuery) As DataSet Implements IEvvaLinConnection.ExecuteQuery
        Return Run(query.Query, query.Parameters, AddressOf Fill)
    End Function

    Public Function ExecuteQuery(sql As String) As DataSet Implements IEvvaLinConnection.ExecuteQuery
        Return Run(sql, Nothing, AddressOf Fill)
    End Function

    Public Function ExecuteQueryAsync(query As IParameterizedQuery) As Task(Of DataSet) Implements IEvvaLinConnection.ExecuteQueryAsync
        ' The async form runs the synchronous call on a thread-pool thread. A
        ' DatabaseAccessException surfaces when the task is awaited.
        Return Task.Run(Function() ExecuteQuery(query))
    End Function

    Public Sub ExecuteNonQuery(query As IParameterizedQuery) Implements IEvvaLinConnection.ExecuteNonQuery
        Run(query.Query, query.Parameters, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    Public Sub ExecuteNonQuery(sql As String) Implements IEvvaLinConnection.ExecuteNonQuery
        Run(sql, Nothing, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    Public Sub ExecuteNonQuery(sql As String, parameterName As String, data As Byte()) Implements IEvvaLinConnection.ExecuteNonQuery
        ' The blob is bound inside work, after Run's parameter loop, which receives Nothing here.
        ' IQueryParameter can only carry a String, so a byte array cannot go through that loop.
        ' Nothing data is bound as NULL.
        Run(sql, Nothing, Function(cmd)
                              cmd.Parameters.AddWithValue(parameterName, If(data Is Nothing, CObj(DBNull.Value), data))
                              Return cmd.ExecuteNonQuery()
                          End Function)
    End Sub

    Public Function ExecuteNonQueryAsync(query As IParameterizedQuery) As Task Implements IEvvaLinConnection.ExecuteNonQueryAsync
        Return Task.Run(Sub() ExecuteNonQuery(query))
    End Function

    Public Function ExecuteScalarQuery(query As IParameterizedQuery) As String Implements IEvvaLinConnection.ExecuteScalarQuery
        Return Run(query.Query, query.Parameters, AddressOf Scalar)
    End Function

    Public Function ExecuteScalarQuery(sql As String) As String Implements IEvvaLinConnection.ExecuteScalarQuery
        Return Run(sql, Nothing, AddressOf Scalar)
    End Function

    Public Function ExecuteScalarQueryAsync(query As IParameterizedQuery) As Task(Of String) Implements IEvvaLinConnection.ExecuteScalarQueryAsync
        Return Task.Run(Function() ExecuteScalarQuery(query))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the driver connection closes it; with Pooling on, it goes back to the pool.
        _connection.Dispose()
    End Sub
End Class
