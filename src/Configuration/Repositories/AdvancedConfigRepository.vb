' Reads and writes the advanced settings, which are spread over three tables: the heartbeat row
' with ConfigID 1 in advancedconfig, the replication settings stored as JSON in config, and the
' Enabled row in vue_properties. Each of Set and Get sends all of its statements as one batch over
' one fresh connection. The two constructors choose the connection source, and getConnection
' switches on whether a connection string was supplied.
Imports EvvaLin.Interfaces

Namespace Configuration.Repositories
    Public Class AdvancedConfigRepository

        Private ReadOnly _connectionFactory As IEvvaLinConnectionFactory
        Private ReadOnly _connectionSettings As IEvvaLinConnectionSettings
        ''' <summary>
        ''' Stays Nothing when the settings constructor is used; getConnection tests it to pick the
        ''' mode.
        ''' </summary>
        Private ReadOnly _connectionString As String = Nothing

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
        ''' In this mode _connectionSettings stays Nothing, and every connection is opened directly
        ''' from this string.
        ''' </summary>
        Public Sub New(connectionString As String, connectionFactory As IEvvaLinConnectionFactory)
            If connectionString Is Nothing Then
                Throw New ArgumentNullException("connectionString")
            End If
            If connectionFactory Is Nothing Then
                Throw New ArgumentNullException("connectionFactory")
            End If

            _connectionFactory = connectionFactory
            _connectionString = connectionString
        End Sub

        ''' <summary>
        ''' The UPDATE on config has no WHERE clause, so every row in config gets the same
        ''' ReplicationDb. The vue_properties statement inserts or overwrites the Enabled row.
        ''' </summary>
        Public Sub [Set](config As Models.AdvancedConfig)
            Dim query As String =
                "UPDATE advancedconfig SET HeartbeatDbUpdateInterval=@hbui, HeartbeatForceFasTalk=@hbff, HeartbeatForceScriptKeepAlive=@hbfk WHERE ConfigID=1;" &
                "UPDATE config SET ReplicationDb=@r; " &
                "INSERT INTO `vue_properties` (`name`, `value`) VALUES ('Enabled', @ven) ON DUPLICATE KEY UPDATE `value` = @ven;"

            ' A missing Heartbeat is replaced on the caller's object with the default interval and
            ' both flags False.
            If config.Heartbeat Is Nothing Then config.Heartbeat = New Models.HeartbeatSettings With {.DatabaseUpdateIntervalSeconds = Models.HeartbeatSettings.HeartbeatIntervalDefaultSeconds}
            Dim parameters As IList(Of IQueryParameter) = New List(Of IQueryParameter)
            ' All values are sent as text, with booleans written as "1" or "0".
            parameters.Add(New QueryParameter("@hbui", config.Heartbeat.DatabaseUpdateIntervalSeconds.ToString))
            parameters.Add(New QueryParameter("@hbff", If(config.Heartbeat.ForceFasTalk, "1", "0")))
            parameters.Add(New QueryParameter("@hbfk", If(config.Heartbeat.ForceScriptKeepAlive, "1", "0")))
            ' A missing Replication is written as the JSON of a new default ReplicationSettings,
            ' but it is not assigned back to config.
            parameters.Add(New QueryParameter("@r", JSONHelper.ToJSON(If(config.Replication, New Models.ReplicationSettings))))
            parameters.Add(New QueryParameter("@ven", If(config.VisioneersUserExpereienceEnabled, "1", "0")))

            Using conn = getConnection()
                conn.ExecuteNonQuery(New ParameterizedQuery() With {.Query = query, .Parameters = parameters})
            End Using
        End Sub
        ''' <summary>
        ''' Result tables follow statement order: 0 is heartbeat, 1 is replication, 2 is the Enabled
        ''' flag. Tables 0 and 1 must each have a row, or the row indexing throws.
        ''' </summary>
        Public Function [Get]() As Models.AdvancedConfig
            Dim result As New Models.AdvancedConfig
            Using conn = getConnection()
                Using dataset = conn.ExecuteQuery("SELECT HeartbeatDbUpdateInterval, HeartbeatForceFasTalk, HeartbeatForceScriptKeepAlive FROM advancedconfig WHERE ConfigID=1;SELECT ReplicationDb FROM config LIMIT 1; SELECT `value` FROM `vue_properties` WHERE `name` = 'Enabled';")
                    result.Heartbeat = New Models.HeartbeatSettings With {
                        .DatabaseUpdateIntervalSeconds = CInt(dataset.Tables(0).Rows(0)("HeartbeatDbUpdateInterval")),
                        .ForceFasTalk = CBool(dataset.Tables(0).Rows(0)("HeartbeatForceFasTalk")),
                        .ForceScriptKeepAlive = CBool(dataset.Tables(0).Rows(0)("HeartbeatForceScriptKeepAlive"))
                    }
                    result.Replication = JSONHelper.FromJSON(Of Models.ReplicationSettings)(dataset.Tables(1).Rows(0)("ReplicationDb").ToString)

                    ' With no Enabled row, the flag keeps its default of False.
                    If (dataset IsNot Nothing AndAlso dataset.Tables.Count > 2 AndAlso dataset.Tables(2).Rows.Count > 0) Then
                        If dataset.Tables(2).Rows(0).IsNull(0) Then
                            result.VisioneersUserExpereienceEnabled = False
                        Else
                            ' Only "1" or "true" in any letter case gives True; values such as "0"
                            ' or "yes" give False.
                            Select Case dataset.Tables(2).Rows(0).Item(0).ToString
                                Case Nothing : result.VisioneersUserExpereienceEnabled = False
                                Case "1" : result.VisioneersUserExpereienceEnabled = True
                                Case Else
                                    If (String.Equals(dataset.Tables(2).Rows(0).Item(0).ToString, "true", StringComparison.InvariantCultureIgnoreCase)) Then
                                        result.VisioneersUserExpereienceEnabled = True
                                    Else
                                        result.VisioneersUserExpereienceEnabled = False
                                    End If
                            End Select
                        End If

                    End If
                    ' Replication is never returned as Nothing, even when the stored JSON parses
                    ' to nothing.
                    If (result.Replication Is Nothing) Then
                        result.Replication = New Models.ReplicationSettings
                    End If
                End Using
            End Using
            Return result
        End Function
        ''' <summary>
        ''' Opens a new connection on every call; each caller disposes it through Using.
        ''' </summary>
        Private Function getConnection() As IEvvaLinConnection
            If (_connectionString IsNot Nothing) Then
                Return _connectionFactory.CreateDirectConnection(_connectionString)
            Else
                Return _connectionFactory.CreateConnection(_connectionSettings)
            End If
        End Function

    End Class
End Namespace
