' Two test-command shapes share one interface's CommandId: the basic one carries untyped
' parameters, while the replication one carries replication settings and presets its command.
Imports VelbeNor.Configuration.Interfaces

Namespace Configuration.Models

    Public Class BasicAutomationServerTestCommand
        Implements IAutomationServerTestCommand

        Public Property CommandId As AutomationServerTestCommands Implements IAutomationServerTestCommand.CommandId
        ''' <summary>
        ''' JavaScriptSerializer leaves this untyped payload out of its serialized output.
        ''' </summary>
        <System.Web.Script.Serialization.ScriptIgnore()>
        Public Property Parameters As Object
    End Class

    Public Class AutomationServerTestReplicationCommand
        Implements IAutomationServerTestCommand

        Public Property CommandId As AutomationServerTestCommands = AutomationServerTestCommands.ConnectToRepliationDatabase Implements IAutomationServerTestCommand.CommandId
        Public Property Parameters As ReplicationSettings
    End Class

End Namespace
