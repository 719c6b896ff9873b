' Reads and writes per-server web server settings in lt_web_servers_config through one
' IEvvaLinConnection supplied by the caller; this class keeps that connection but never disposes
' it. Update changes an existing row matched by configuration ID and server ID, and also writes
' the friendly name into the joined lt_servers row. Set inserts a row, or overwrites the flags of
' an existing one, without touching the name. Get and GetAll run the same column list and map rows
' by position into WebServerConfiguration, and server ID 0 is read as the global configuration.
' Boolean settings are sent to the database as the strings "1" and "0".
Imports VelbeNor.Configuration.Models

Namespace Configuration.Repositories
Public Class WebServerConfigurationRepository
    Private ReadOnly _connection As IEvvaLinConnection

    ''' <summary>
    ''' Rejecting Nothing here lets every query method use the connection without checking it.
    ''' </summary>
    Public Sub New(connection As IEvvaLinConnection)
        If connection Is Nothing Then
            Throw New ArgumentNullException("connection")
        End If
        _connection = connection
    End Sub


	''' <summary>
	''' Changes nothing unless a row matches both ConfigurationId and ServerID, so the configuration
	''' must already exist and config.Id must be its stored ID. The LEFT JOIN also lets the
	''' statement set lts.FriendlyName on the lt_servers row with the same ServerID; when that
	''' server row is absent, only the config columns change.
	''' </summary>
	Public Sub Update(config As WebServerConfiguration)
		Dim Query As String = "UPDATE lt_web_servers_config ltwsc LEFT JOIN lt_servers lts on ltwsc.ServerID = lts.ServerID SET ltwsc.LogAllRequestTimeTake=@LogAllRequestTimeTake, ltwsc.LogLoginErrors=@LogLoginErrors, ltwsc.EnableASPDebug=@EnableASPDebug, ltwsc.EnableMobileDebug=@EnableMobileDebug, ltwsc.EnableVerboseDebug=@EnableVerboseDebug, ltwsc.LogAllSQL=@LogAllSQL, ltwsc.EnableMaxLogSize=@EnableMaxLogSize, ltwsc.MaxLogSize=@MaxLogSize, ltwsc.EnableMACSignUp=@EnableMACSignUp, ltwsc.MACSignUpTimeLimit=@MACSignUpTimeLimit, ltwsc.MACSignUpBlackList=@MACSignUpBlackList, ltwsc.LocationToIPMapping=@LocationToIPMapping, ltwsc.ResignUpAgentsWithBadPassword=@ResignUpAgentsWithBadPassword, ltwsc.UninstallMissingAgents=@UninstallMissingAgents, ltwsc.AutoDeleteOnUninstall=@AutoDeleteOnUninstall, ltwsc.AllowNativeLinuxAgents=@AllowNativeLinuxAgents, ltwsc.ShowDefaultDeployment=@ShowDefaultDeployment, lts.FriendlyName = @FriendlyName, ltwsc.EnableBlacklistEmptyMACSignup=@EnableBlacklistEmptyMACSignup WHERE ltwsc.ConfigurationId=@ConfigurationId AND ltwsc.ServerID=@ServerID"
		' Each Boolean becomes "1" or "0" and each number its ToString text, while
		' MACSignUpBlackList is passed as it is; a Nothing FriendlyName is sent as an empty
		' string.
		Dim parameters = New List(Of EvvaLin.Interfaces.IQueryParameter) From {
			New EvvaLin.Interfaces.QueryParameter("@LogAllRequestTimeTake", If(config.LogAllRequestTimeTake, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@LogLoginErrors", If(config.LogLoginErrors, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableASPDebug", If(config.EnableASPDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableMobileDebug", If(config.EnableMobileDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableVerboseDebug", If(config.EnableVerboseDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@LogAllSQL", If(config.LogAllSQL, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableMaxLogSize", If(config.EnableMaxLogSize, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@MaxLogSize", config.MaxLogSize.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@EnableMACSignUp", If(config.EnableMacSignup, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@MACSignUpTimeLimit", config.MACSignUpTimeLimit.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@MACSignUpBlackList", config.MACSignUpBlackList),
			New EvvaLin.Interfaces.QueryParameter("@LocationToIPMapping", If(config.LocationToIpMapping, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ResignUpAgentsWithBadPassword", If(config.ResignUpAgentsWithBadPassword, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@UninstallMissingAgents", If(config.UninstallMissingAgents, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@AutoDeleteOnUninstall", If(config.AutoDeleteOnUninstall, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@AllowNativeLinuxAgents", If(config.AllowNativeLinuxAgents, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ShowDefaultDeployment", If(config.ShowDefaultDeployment, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ConfigurationId", config.Id.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@ServerID", config.ServerId.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@FriendlyName", If(config.FriendlyName, "")),
			New EvvaLin.Interfaces.QueryParameter("@EnableBlacklistEmptyMACSignup", If(config.EnableBlacklistEmptyMACSignup, "1", "0"))
		}

		' Any return value of ExecuteNonQuery is ignored, so an update that matched no row is not
		' reported.
		_connection.ExecuteNonQuery(New EvvaLin.Interfaces.ParameterizedQuery() With {
			.Query = Query,
			.Parameters = parameters
		})
	End Sub


	''' <summary>
	''' An upsert: when the insert hits an existing primary or unique key, every listed flag is
	''' overwritten from VALUES(), meaning the values this call tried to insert. ConfigurationId and
	''' FriendlyName are never written. Under MySQL INSERT IGNORE, errors that can be ignored become
	''' warnings, so a rejected row may be skipped instead of raising an exception.
	''' </summary>
	Public Sub [Set](config As WebServerConfiguration)
		Dim Query As String = "INSERT IGNORE INTO lt_web_servers_config SET ServerID=@ServerID,LogAllRequestTimeTake=@LogAllRequestTimeTake, LogLoginErrors=@LogLoginErrors, EnableASPDebug=@EnableASPDebug, EnableMobileDebug=@EnableMobileDebug, EnableVerboseDebug=@EnableVerboseDebug, LogAllSQL=@LogAllSQL, EnableMaxLogSize=@EnableMaxLogSize, MaxLogSize=@MaxLogSize, EnableMACSignUp=@EnableMACSignUp, MACSignUpTimeLimit=@MACSignUpTimeLimit, MACSignUpBlackList=@MACSignUpBlackList, LocationToIPMapping=@LocationToIPMapping, ResignUpAgentsWithBadPassword=@ResignUpAgentsWithBadPassword, UninstallMissingAgents=@UninstallMissingAgents, AutoDeleteOnUninstall=@AutoDeleteOnUninstall, AllowNativeLinuxAgents=@AllowNativeLinuxAgents, ShowDefaultDeployment=@ShowDefaultDeployment, EnableBlacklistEmptyMACSignup=@EnableBlacklistEmptyMACSignup ON DUPLICATE KEY UPDATE LogAllRequestTimeTake=VALUES(LogAllRequestTimeTake), LogLoginErrors=VALUES(LogLoginErrors), EnableASPDebug=VALUES(EnableASPDebug), EnableMobileDebug=VALUES(EnableMobileDebug), EnableVerboseDebug=VALUES(EnableVerboseDebug), LogAllSQL=VALUES(LogAllSQL), EnableMaxLogSize=VALUES(EnableMaxLogSize), MaxLogSize=VALUES(MaxLogSize), EnableMACSignUp=VALUES(EnableMACSignUp), MACSignUpTimeLimit=VALUES(MACSignUpTimeLimit), MACSignUpBlackList=VALUES(MACSignUpBlackList), LocationToIPMapping=VALUES(LocationToIPMapping), ResignUpAgentsWithBadPassword=VALUES(ResignUpAgentsWithBadPassword), UninstallMissingAgents=VALUES(UninstallMissingAgents), AutoDeleteOnUninstall=VALUES(AutoDeleteOnUninstall), AllowNativeLinuxAgents=VALUES(AllowNativeLinuxAgents), ShowDefaultDeployment=VALUES(ShowDefaultDeployment), EnableBlacklistEmptyMACSignup=VALUES(EnableBlacklistEmptyMACSignup);"
		' Same values and conversions as in Update, but without ConfigurationId and FriendlyName;
		' each list must stay in step with its own SQL.
		Dim parameters = New List(Of EvvaLin.Interfaces.IQueryParameter) From {
			New EvvaLin.Interfaces.QueryParameter("@LogAllRequestTimeTake", If(config.LogAllRequestTimeTake, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@LogLoginErrors", If(config.LogLoginErrors, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableASPDebug", If(config.EnableASPDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableMobileDebug", If(config.EnableMobileDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableVerboseDebug", If(config.EnableVerboseDebug, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@LogAllSQL", If(config.LogAllSQL, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@EnableMaxLogSize", If(config.EnableMaxLogSize, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@MaxLogSize", config.MaxLogSize.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@EnableMACSignUp", If(config.EnableMacSignup, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@MACSignUpTimeLimit", config.MACSignUpTimeLimit.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@MACSignUpBlackList", config.MACSignUpBlackList),
			New EvvaLin.Interfaces.QueryParameter("@LocationToIPMapping", If(config.LocationToIpMapping, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ResignUpAgentsWithBadPassword", If(config.ResignUpAgentsWithBadPassword, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@UninstallMissingAgents", If(config.UninstallMissingAgents, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@AutoDeleteOnUninstall", If(config.AutoDeleteOnUninstall, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@AllowNativeLinuxAgents", If(config.AllowNativeLinuxAgents, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ShowDefaultDeployment", If(config.ShowDefaultDeployment, "1", "0")),
			New EvvaLin.Interfaces.QueryParameter("@ServerID", config.ServerId.ToString()),
			New EvvaLin.Interfaces.QueryParameter("@EnableBlacklistEmptyMACSignup", If(config.EnableBlacklistEmptyMACSignup, "1", "0"))
		}

		_connection.ExecuteNonQuery(New EvvaLin.Interfaces.ParameterizedQuery() With {
			.Query = Query,
			.Parameters = parameters
		})
	End Sub


	''' <summary>
	''' Returns the row for the given server ID, or Nothing when SqlHelper.IsDataSetPopulated
	''' reports no data. Fields are read by position, so indexes 0 to 20 must follow the order of
	''' the select list exactly, and GetAll repeats this mapping.
	''' </summary>
	Public Function [Get](serverID As Integer) As WebServerConfiguration
		Dim parameters = New List(Of EvvaLin.Interfaces.IQueryParameter) From {
			New EvvaLin.Interfaces.QueryParameter("@serverid", serverID.ToString())
		}

		Using dataSet = _connection.ExecuteQuery(New EvvaLin.Interfaces.ParameterizedQuery() With {
			.Query = "SELECT ltwsc.ConfigurationId, ltwsc.ServerID, ltwsc.LogAllRequestTimeTake, ltwsc.LogLoginErrors, ltwsc.EnableASPDebug, ltwsc.EnableMobileDebug, ltwsc.EnableVerboseDebug, ltwsc.LogAllSQL, ltwsc.EnableMaxLogSize, ltwsc.MaxLogSize, ltwsc.EnableMACSignUp, ltwsc.MACSignUpTimeLimit, ltwsc.MACSignUpBlackList, ltwsc.LocationToIPMapping, ltwsc.ResignUpAgentsWithBadPassword, ltwsc.UninstallMissingAgents, ltwsc.AutoDeleteOnUninstall,ltwsc.AllowNativeLinuxAgents, ltwsc.ShowDefaultDeployment, lts.FriendlyName, ltwsc.EnableBlacklistEmptyMACSignup FROM lt_web_servers_config ltwsc LEFT JOIN lt_servers lts using(ServerID) WHERE ltwsc.ServerId = @serverid Limit 1",
			.Parameters = parameters
		})
			If Not SqlHelper.IsDataSetPopulated(dataSet) Then
				Return Nothing
			End If

			' Only row 0 is read, and the query's LIMIT 1 makes it the only row.
			Dim dataRow = dataSet.Tables(0).Rows(0)

            ' DirectCast needs the boxed value to be exactly an Integer, so a column returned as
            ' another numeric type throws InvalidCastException. Convert.ToBoolean maps any
            ' non-zero number to True and throws on DBNull. FriendlyName becomes an empty string
            ' when the LEFT JOIN finds no server row.
            Return New WebServerConfiguration(DirectCast(dataRow(0), Integer)) With {
                .ServerId = DirectCast(dataRow(1), Integer),
                .LogAllRequestTimeTake = Convert.ToBoolean(dataRow(2)),
                .LogLoginErrors = Convert.ToBoolean(dataRow(3)),
                .EnableASPDebug = Convert.ToBoolean(dataRow(4)),
                .EnableMobileDebug = Convert.ToBoolean(dataRow(5)),
                .EnableVerboseDebug = Convert.ToBoolean(dataRow(6)),
                .LogAllSQL = Convert.ToBoolean(dataRow(7)),
                .EnableMaxLogSize = Convert.ToBoolean(dataRow(8)),
                .MaxLogSize = DirectCast(dataRow(9), Integer),
                .EnableMacSignup = Convert.ToBoolean(dataRow(10)),
                .MACSignUpTimeLimit = DirectCast(dataRow(11), Integer),
                .MACSignUpBlackList = dataRow(12).ToString(),
                .LocationToIpMapping = Convert.ToBoolean(dataRow(13)),
                .ResignUpAgentsWithBadPassword = Convert.ToBoolean(dataRow(14)),
                .UninstallMissingAgents = Convert.ToBoolean(dataRow(15)),
                .AutoDeleteOnUninstall = Convert.ToBoolean(dataRow(16)),
                .AllowNativeLinuxAgents = Convert.ToBoolean(dataRow(17)),
                .ShowDefaultDeployment = Convert.ToBoolean(dataRow(18)),
                .FriendlyName = dataRow(19).ToString(),
                .EnableBlacklistEmptyMACSignup = Convert.ToBoolean(dataRow(20))
            }
        End Using
    End Function
	''' <summary>
	''' Reads the row stored under server ID 0, and returns Nothing when that row is absent.
	''' </summary>
	Public Function GetGlobalConfig() As WebServerConfiguration
		Return [Get](0)
	End Function

    ''' <summary>
    ''' Returns every configuration row, ordered by ServerID ascending so a row for server 0 comes
    ''' first. The result is an empty list, not Nothing, when no data comes back.
    ''' </summary>
    Public Function GetAll() As IEnumerable(Of WebServerConfiguration)
        Dim result As New List(Of WebServerConfiguration)
        Using results = _connection.ExecuteQuery(New EvvaLin.Interfaces.ParameterizedQuery() With {
                .Query = "SELECT ltwsc.ConfigurationId, ltwsc.ServerID, ltwsc.LogAllRequestTimeTake, ltwsc.LogLoginErrors, ltwsc.EnableASPDebug, ltwsc.EnableMobileDebug, ltwsc.EnableVerboseDebug, ltwsc.LogAllSQL, ltwsc.EnableMaxLogSize, ltwsc.MaxLogSize, ltwsc.EnableMACSignUp, ltwsc.MACSignUpTimeLimit, ltwsc.MACSignUpBlackList, ltwsc.LocationToIPMapping, ltwsc.ResignUpAgentsWithBadPassword, ltwsc.UninstallMissingAgents, ltwsc.AutoDeleteOnUninstall,ltwsc.AllowNativeLinuxAgents, ltwsc.ShowDefaultDeployment, lts.FriendlyName, ltwsc.EnableBlacklistEmptyMACSignup FROM lt_web_servers_config ltwsc LEFT JOIN lt_servers lts using(ServerID) ORDER BY ServerID ASC"
                }
            )
            If SqlHelper.IsDataSetPopulated(results) Then
                For Each row As DataRow In results.Tables(0).Rows
                    ' Same positional mapping and cast rules as in Get, so change both together
                    ' when a column is added or moved.
                    Dim config As New WebServerConfiguration(DirectCast(row(0), Integer)) With {
                        .ServerId = DirectCast(row(1), Integer),
                        .LogAllRequestTimeTake = Convert.ToBoolean(row(2)),
                        .LogLoginErrors = Convert.ToBoolean(row(3)),
                        .EnableASPDebug = Convert.ToBoolean(row(4)),
                        .EnableMobileDebug = Convert.ToBoolean(row(5)),
                        .EnableVerboseDebug = Convert.ToBoolean(row(6)),
                        .LogAllSQL = Convert.ToBoolean(row(7)),
                        .EnableMaxLogSize = Convert.ToBoolean(row(8)),
                        .MaxLogSize = DirectCast(row(9), Integer),
                        .EnableMacSignup = Convert.ToBoolean(row(10)),
                        .MACSignUpTimeLimit = DirectCast(row(11), Integer),
                        .MACSignUpBlackList = row(12).ToString(),
                        .LocationToIpMapping = Convert.ToBoolean(row(13)),
                        .ResignUpAgentsWithBadPassword = Convert.ToBoolean(row(14)),
                        .UninstallMissingAgents = Convert.ToBoolean(row(15)),
                        .AutoDeleteOnUninstall = Convert.ToBoolean(row(16)),
                        .AllowNativeLinuxAgents = Convert.ToBoolean(row(17)),
                        .ShowDefaultDeployment = Convert.ToBoolean(row(18)),
                        .FriendlyName = row(19).ToString(),
                        .EnableBlacklistEmptyMACSignup = Convert.ToBoolean(row(20))
                    }
                    result.Add(config)
                Next
            End If
        End Using
        ' The caller receives a fully built List, even though the declared return type is
        ' IEnumerable.
        Return result
    End Function

End Class
End Namespace
