''' <summary>
''' Describes a persistable monitor tied to agent, location, client and computer ids, with check and
''' alert action codes, alert message, Where, What and DataOut strings, and a fail count.
''' </summary>
Public Interface IManagedInternalMonitor
    Inherits IManagedObject, IManagedPersistable

    Property AgentId As Integer
    Property Name As String
    Property LocationId As Integer
    Property ClientId As Integer
    Property ComputerId As Integer
    Property CheckAction As Integer
    Property Where As String
    Property AlertAction As Integer
    Property AlertMessage As String
    Property What As String
    Property DataOut As String
    Property FailCount As Integer

End Interface
