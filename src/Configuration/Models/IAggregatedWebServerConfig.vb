Namespace Configuration.Models
''' <summary>
''' Property names match the columns of lt_web_servers_config, except FriendlyName, which the
''' repository reads from lt_servers.
''' </summary>
Public Interface IAggregatedWebServerConfig
    Property LogAllRequestTimeTake As Boolean
    Property LogLoginErrors As Boolean
    Property EnableASPDebug As Boolean
    Property EnableMobileDebug As Boolean
    Property EnableVerboseDebug As Boolean
    Property LogAllSQL As Boolean
    Property EnableMaxLogSize As Boolean
    ''' <summary>
    ''' The interface gives MaxLogSize no unit or range, so any check on zero or negative values is
    ''' left to implementers or callers.
    ''' </summary>
    Property MaxLogSize As Integer
    Property EnableMacSignup As Boolean
    ''' <summary>
    ''' Like MaxLogSize, this Integer has no declared unit or bounds here.
    ''' </summary>
    Property MACSignUpTimeLimit As Integer
    ''' <summary>
    ''' The blacklist is a plain String, so its format and the handling of empty or null values are
    ''' left to implementers.
    ''' </summary>
    Property MACSignUpBlackList As String
    Property LocationToIpMapping As Boolean
    Property ResignUpAgentsWithBadPassword As Boolean
    Property UninstallMissingAgents As Boolean
    Property AutoDeleteOnUninstall As Boolean
    Property AllowNativeLinuxAgents As Boolean
    Property ShowDefaultDeployment As Boolean
    Property FriendlyName As String
    Property EnableBlacklistEmptyMACSignup As Boolean
End Interface
End Namespace
