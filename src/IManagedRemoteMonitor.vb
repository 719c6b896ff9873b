''' <summary>
''' Describes a persistable monitor tied to agent, group, search and contact ids, with check and
''' alert actions, alert message, interval, and Where, What and DataOut strings.
''' </summary>
Public Interface IManagedRemoteMonitor
    Inherits IManagedObject, IManagedPersistable


    Property AgentId As Integer
    Property GroupId As Integer
    Property SearchId As Integer
    Property Name As String
    Property ContactId As Integer
    Property CheckAction As Integer
    Property AlertAction As Integer
    Property AlertMessage As String
    Property Interval As Integer
    Property Where As String
    Property What As String
    Property DataOut As String


End Interface
