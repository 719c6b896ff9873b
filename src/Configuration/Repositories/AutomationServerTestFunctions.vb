' Runs a replication connection test through the database instead of a direct call. Starting a
' test clears a result property and queues a command row with id 27 and the test settings as JSON.
' The result is later read back from that same property and parsed.
' StartReplicationConnectionTestAsync must run before polling GetReplicationConnectionTestResult;
' otherwise the poll may return a result left over from an earlier test.
Imports System.Threading.Tasks
Imports EvvaLin.Interfaces

Namespace Configuration.Repositories
    Public Class AutomationServerTestFunctions
        Private ReadOnly _connectionFactory As IEvvaLinConnectionFactory
        Private ReadOnly _connectionSettings As IEvvaLinConnectionSettings
        ''' <summary>
        ''' Written into dbaseagentcontrol.command to mark the row as a replication test.
        ''' </summary>
        Public Const AutomationServerTestCommandId As Int32 = 27
        ''' <summary>
        ''' Name of the properties row through which the test result is passed back.
        ''' </summary>
        Public Const AutomationServerTestReplicationResultProperty As String = "LT_ReplicationCheckFeedback"

        Public Sub New(connectionSettings As IEvvaLinConnectionSettings, connectionFactory As IEvvaLinConnectionFactory)
            If connectionSettings Is Nothing Then
                Throw New ArgumentNullException("connectionSettings")
            End If
            If connectionFactory Is Nothing Then
                Throw New ArgumentNullException("connectionFactory")
            End If

            _connectionFactory = connectionFactory
            _connectionSettings = connectionSettings
        End Sub

        ''' <summary>
        ''' Clearing the property comes before sending the command, so an old result cannot be read
        ''' as this test's result. Errors surface only through the returned Task.
        ''' </summary>
        Public Function StartReplicationConnectionTestAsync(settings As Models.AutomationServerTestReplicationCommand) As Task
            Return Task.Run(
                Sub()
                    ' delete the old property to implicitly mark the start of a task
                    SetProperty(AutomationServerTestReplicationResultProperty, "")
                    ' Send AS command
                    SendAutomationServerTestCommand(JSONHelper.ToJSON(settings))
                End Sub
            )
        End Function
        Public Function GetReplicationConnectionTestResult(settings As Models.AutomationServerTestReplicationCommand) As Models.ReplicationTestResult
            ' Starts as a failure with status InvalidAddress, the tested parameters, and the
            ' current local time; later branches adjust it.
            Dim defaults = New Models.ReplicationTestResult() With {.Message = "Failed: ", .Config = settings.Parameters, .Status = Models.ReplicationTestResult.Statuses.InvalidAddress, .TestDate = DateTime.Now}
            Try
                ' retrieve the agreed key for how to communicate.
                Dim result = JSONHelper.FromJSON(Of Models.ReplicationTestResult)(GetProperty(AutomationServerTestReplicationResultProperty))
                ' When the property parses to Nothing, the result is reported as NotStarted rather
                ' than as a failure.
                If result Is Nothing Then
                    defaults.Message = "Waiting for Automation Server acknowledgement"
                    defaults.Status = VelbeNor.Configuration.Models.ReplicationTestResult.Statuses.NotStarted
                    Return defaults
                End If
                Return result
            Catch ex As Exception
                defaults.Message = "Failed: Error retrieving result"
                Return defaults
            End Try

        End Function

        Public Sub SendAutomationServerTestCommand(parameters As String)
            SendAutomationServerCommand(AutomationServerTestCommandId, parameters)
        End Sub
        Public Sub SendAutomationServerCommand(commandId As Int32, parameters As String)
            ' INSERT IGNORE drops a row that breaks a key constraint without raising an error, so
            ' a command can fail to be queued silently.
            Dim query As IParameterizedQuery = New ParameterizedQuery With {
                    .Query = "INSERT IGNORE INTO dbaseagentcontrol (command, parameters) VALUES (@c, @r)",
                    .Parameters = New List(Of IQueryParameter) From {
                        New QueryParameter With {.Name = "@c", .Data = commandId.ToString()},
                        New QueryParameter With {.Name = "@r", .Data = parameters}
                    }
                }
            Using connection = _connectionFactory.CreateConnection(_connectionSettings)
                connection.ExecuteNonQuery(query)
            End Using
        End Sub

        Public Function GetProperty(propertyName As String) As String
            Dim query As IParameterizedQuery = New ParameterizedQuery With {
                    .Query = "SELECT Value FROM properties WHERE Name=@n",
                    .Parameters = New List(Of IQueryParameter) From {
                        New QueryParameter With {.Name = "@n", .Data = propertyName}
                    }
                }
            Using connection = _connectionFactory.CreateConnection(_connectionSettings)
                Dim result As String = connection.ExecuteScalarQuery(query)
                ' A missing row comes back as "" rather than Nothing.
                Return If(result Is Nothing, "", result)
            End Using
        End Function
        Public Sub SetProperty(propertyName As String, value As String)
            ' Overwrites Value when Name collides with a unique key; otherwise a new row is
            ' inserted.
            Dim query As IParameterizedQuery = New ParameterizedQuery With {
                    .Query = "INSERT INTO properties (Name, Value) VALUES (@p, @v) ON DUPLICATE KEY UPDATE Value=@v",
                    .Parameters = New List(Of IQueryParameter) From {
                        New QueryParameter With {.Name = "@p", .Data = propertyName},
                        New QueryParameter With {.Name = "@v", .Data = value}
                    }
                }
            Using connection = _connectionFactory.CreateConnection(_connectionSettings)
                connection.ExecuteQuery(query)
            End Using
        End Sub
    End Class

End Namespace
