''' <summary>
''' Data holder for a remote command sent to a computer: its ids, command kind, parameters, output,
''' status and update time, exposed through IManagedRemoteCommand. Every member is auto-implemented
''' except RemoteCommandID, which simply stores its value in a separately named backing field.
''' </summary>
Public Class ManagedRemoteCommand
 Implements IManagedRemoteCommand

 Public Property CmdID As Integer Implements IManagedRemoteCommand.CmdID
 Public Property RemoteCommandID As ManagedEnums.RemoteCommandIDs Implements IManagedRemoteCommand.RemoteCommandID
  Get
   Return _Command
  End Get
  Set(value As ManagedEnums.RemoteCommandIDs)
   _Command = value
  End Set
 End Property
 Private _Command As ManagedEnums.RemoteCommandIDs
 Public Property ComputerID As Integer Implements IManagedRemoteCommand.ComputerID
 Public Property DateUpdated As Date Implements IManagedRemoteCommand.DateUpdated
 Public Property FastTalk As Integer Implements IManagedRemoteCommand.FastTalk
 Public Property Output As String Implements IManagedRemoteCommand.Output
 Public Property Parameters As String Implements IManagedRemoteCommand.Parameters
 Public Property Status As ManagedEnums.RemoteCommandStatus Implements IManagedRemoteCommand.Status
End Class
