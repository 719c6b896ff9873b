' Assembly-internal source of all alert templates, returned as a read-only dictionary keyed by
' Integer.
Imports System.Collections.Generic


Friend Interface IAlertTemplateRepo
    Function GetAlertTemplates() As IReadOnlyDictionary(Of Integer, IAlertTemplate)
End Interface
