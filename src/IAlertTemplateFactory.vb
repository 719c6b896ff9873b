''' <summary>
''' Fetches an alert template by action ID; refreshCache defaults to False.
''' </summary>
Public Interface IAlertTemplateFactory
    Function GetAlertTemplateByID(ByVal AlertActionID As Integer, Optional refreshCache As Boolean = False) As IAlertTemplate
End Interface
