''' <summary>
''' Describes a persistable group with name, full name, parent id, template id, Master value,
''' auto-join script id, type and priority.
''' </summary>
Public Interface IManagedGroup
    Inherits IManagedObject, IManagedPersistable

    Property GroupId As Integer
    Property Name As String
    Property FullName As String
    Property ParentId As Integer
    Property TemplateId As Integer
    Property Master As Integer
    Property AutoJoinScriptId As Integer
    Property GroupType As Integer
    Property Priority As Integer

End Interface
