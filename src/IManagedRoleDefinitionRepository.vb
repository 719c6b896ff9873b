''' <summary>
''' Returns role option lists as string pairs, one by id and one by GUID.
''' </summary>
Public Interface IManagedRoleDefinitionRepository

    Function GetOptionListById() As IList(Of KeyValuePair(Of String, String))
    Function GetOptionListByGuid() As IList(Of KeyValuePair(Of String, String))

End Interface
