' Stand-in for the automation server, the host program that carries out the commands queued in
' dbaseagentcontrol. It is not that server: it handles only the replication connection test that
' AutomationServerTestFunctions queues (command 27). For each queued test it tries the connection
' the command names, writes the result where AutomationServerTestFunctions reads it (the
' LT_ReplicationCheckFeedback property) and removes the command.
Imports System.Net
Imports System.Net.Sockets
Imports EvvaLin.Interfaces
Imports MySqlConnector
Imports VelbeNor.Configuration.Models
Imports VelbeNor.Configuration.Repositories

''' <summary>
''' Reads the queued tests in id order and gives each a status that starts as InvalidAddress: a
''' failed DNS lookup keeps it, a refused login gives AuthenticationFailed, and any other connection
''' error gives ConnectionTimedOut, except a host-not-found or no-data socket error, which keeps
''' InvalidAddress; each result is stored before its queue row is deleted.
''' </summary>
Public Class AutomationServerStandIn
    Private ReadOnly _settings As IEvvaLinConnectionSettings
    Private ReadOnly _factory As IEvvaLinConnectionFactory

    Public Property ConnectTimeoutSeconds As Integer = 5

    Public Sub New(settings As IEvvaLinConnectionSettings, factory As IEvvaLinConnectionFactory)
        _settings = settings
        _factory = factory
    End Sub

    ''' <summary>
    ''' Carries out every queued replication test once; returns how many there were.
    ''' </summary>
    Public Function ProcessPending() As Integer
        Dim testFunctions As New AutomationServerTestFunctions(_settings, _factory)
        Dim commandId As New QueryParameter("@c", AutomationServerTestFunctions.AutomationServerTestCommandId.ToString())
        Dim pending As DataTable
        Using connection = _factory.CreateConnection(_settings)
            pending = connection.ExecuteQuery(New ParameterizedQuery With {.Query = "SELECT id, parameters FROM dbaseagentcontrol WHERE command=@c ORDER BY id", .Parameters = {commandId}}).Tables(0)
        End Using
        For Each row As DataRow In pending.Rows
            Dim command = JSONHelper.FromJSON(Of AutomationServerTestReplicationCommand)(row("parameters").ToString())
            Dim result = TestConnection(command.Parameters)
            testFunctions.SetProperty(AutomationServerTestFunctions.AutomationServerTestReplicationResultProperty, JSONHelper.ToJSON(result))
            Using connection = _factory.CreateConnection(_settings)
                connection.ExecuteNonQuery(New ParameterizedQuery With {.Query = "DELETE FROM dbaseagentcontrol WHERE id=@id", .Parameters = {New QueryParameter("@id", row("id").ToString())}})
            End Using
        Next
        Return pending.Rows.Count
    End Function

    Private Function TestConnection(config As ReplicationSettings) As ReplicationTestResult
        Dim result As New ReplicationTestResult With {.Config = config, .TestDate = Date.Now, .Status = ReplicationTestResult.Statuses.InvalidAddress, .Message = "Failed: invalid address"}
        If config Is Nothing OrElse Not config.IsValid Then Return result
        Dim builder As New MySqlConnectionStringBuilder With {.Server = config.SlaveServerAddress, .Port = CUInt(config.SlaveServerPort),
            .UserID = config.ReplicationUser, .ConnectionTimeout = CUInt(ConnectTimeoutSeconds), .Pooling = False}
        Try
            Dns.GetHostAddresses(config.SlaveServerAddress)
        Catch ex As SocketException
            result.Message = "Failed: " & ex.Message
            Return result
        End Try
        Try
            Using connection As New MySqlConnection(builder.ConnectionString)
                connection.Open()
            End Using
            result.Status = ReplicationTestResult.Statuses.Connected
            result.Message = "Connected"
        Catch ex As MySqlException
            result.Message = "Failed: " & ex.Message
            Dim socketFailure = TryCast(ex.InnerException, SocketException)
            If ex.ErrorCode = MySqlErrorCode.AccessDenied Then
                result.Status = ReplicationTestResult.Statuses.AuthenticationFailed
            ElseIf socketFailure Is Nothing OrElse (socketFailure.SocketErrorCode <> SocketError.HostNotFound AndAlso socketFailure.SocketErrorCode <> SocketError.NoData) Then
                result.Status = ReplicationTestResult.Statuses.ConnectionTimedOut
            End If
        End Try
        Return result
    End Function
End Class
