''' <summary>
''' Describes a remote command for a computer: ManagedEnums command id and status, parameter and
''' output strings, FastTalk value and update date.
''' </summary>
Public Interface IManagedRemoteCommand
    Property CmdID As Integer
    Property ComputerID As Integer
    Property RemoteCommandID As ManagedEnums.RemoteCommandIDs
    Property Parameters As String
    Property Status As ManagedEnums.RemoteCommandStatus
    Property Output As String
    Property FastTalk As Integer
    Property DateUpdated As Date
End Interface
