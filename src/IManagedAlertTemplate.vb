' Editable alert template adding AlertActionID, Name and Comment to IManagedObject.
Imports System

Public Interface IManagedAlertTemplate
    Inherits IManagedObject

    Property AlertActionID As Integer
    Property Name As String
    Property Comment As String
End Interface
