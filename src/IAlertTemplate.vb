' Read-only alert template view: action ID, name, comment and Guid.
Imports System

Public Interface IAlertTemplate

    ReadOnly Property AlertActionID As Integer
    ReadOnly Property Name As String
    ReadOnly Property Comment As String
    ReadOnly Property Guid As System.Guid

End Interface
