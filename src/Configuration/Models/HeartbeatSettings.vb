' Holds heartbeat settings: a database update interval in seconds and two boolean force flags.
Namespace Configuration.Models

    Public Class HeartbeatSettings
        ''' <summary>
        ''' These bounds are not applied to the interval property here.
        ''' </summary>
        Public Const HeartbeatIntervalDefaultSeconds As Integer = 30
        Public Const HeartbeatIntervalMinimumSeconds As Integer = 2
        Public Const HeartbeatIntervalMaximumSeconds As Integer = 120

        Public Property DatabaseUpdateIntervalSeconds As Integer
        Public Property ForceFasTalk As Boolean
        Public Property ForceScriptKeepAlive As Boolean
    End Class

End Namespace
