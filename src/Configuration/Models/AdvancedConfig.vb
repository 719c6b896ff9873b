' Groups replication and heartbeat settings objects with one boolean flag that starts off False.
Namespace Configuration.Models

    Public Class AdvancedConfig
        Public Property Replication As ReplicationSettings
        Public Property Heartbeat As HeartbeatSettings
        Public Property VisioneersUserExpereienceEnabled As Boolean = False
    End Class

End Namespace
