' Lists the test commands an automation server can run and exposes which command an object
' carries.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Configuration.Interfaces
Public Enum AutomationServerTestCommands As Integer
    ConnectToRepliationDatabase = 1
End Enum

Public Interface IAutomationServerTestCommand
    Property CommandId() As AutomationServerTestCommands
End Interface
End Namespace
