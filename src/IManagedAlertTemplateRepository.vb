''' <summary>
''' Alert-template repository that adds lookup by alert action ID.
''' </summary>
Public Interface IManagedAlertTemplateRepository
    Inherits IManagedRepository(Of IManagedAlertTemplate)
    Function GetByAlertActionId(id As Integer) As IManagedAlertTemplate
End Interface
