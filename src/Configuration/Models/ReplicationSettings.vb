Namespace Configuration.Models

    ''' <summary>
    ''' Holds where and as whom replication connects; a new instance gets port 3306 and user repuser
    ''' but an empty address, so it stays invalid until SlaveServerAddress is set.
    ''' </summary>
    Public Class ReplicationSettings
        ''' <summary>
        ''' The standard MySQL port.
        ''' </summary>
        Public Const DefaultMysqlPort As Integer = 3306
        Public Const DefaultReplicationUser As String = "repuser"

        Public Property SlaveServerAddress As String = ""
        Public Property SlaveServerPort As Integer = DefaultMysqlPort
        Public Property ReplicationUser As String = DefaultReplicationUser

        Public ReadOnly Property IsValid() As Boolean
            Get
                ' Needs a non-blank address and a port from 1 to 65535, so 0 or 70000 fail;
                ' ReplicationUser is not checked.
                Return Not String.IsNullOrWhiteSpace(SlaveServerAddress) AndAlso SlaveServerPort > 0 AndAlso SlaveServerPort <= 65535
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Records the outcome of one replication test; Status defaults to NotStarted, the enum's first
    ''' (zero) member.
    ''' </summary>
    Public Class ReplicationTestResult
        Public Enum Statuses
            NotStarted
            StartedTest
            ConnectionTimedOut
            Connected
            AuthenticationFailed
            InvalidAddress
        End Enum

        Public Property Status As Statuses
        Public Property Message As String
        ''' <summary>
        ''' Keeps the settings the test ran with; Nothing unless assigned.
        ''' </summary>
        Public Property Config As ReplicationSettings
        Public Property TestDate As DateTime
    End Class

End Namespace
