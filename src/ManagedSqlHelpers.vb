' Shared helper that adds a model-information entry only when its name is not already a key, so a
' repeated name keeps its first definition instead of throwing.
Imports Interfaces
Module ManagedSqlHelpers


    Public Sub AddModelInformation(modelLookup As Dictionary(Of String, EvvaLinObjectModelInformation), name As String, displayText As String, collectionNodes As String, dataType As EvvaLinObjectModelInformation.DataTypeEnum, lookup As String, relatedTable As String, fieldAccess As String, desc As String, validity As String)
        If Not modelLookup.ContainsKey(name) Then modelLookup.Add(name, New EvvaLinObjectModelInformation(name, displayText, collectionNodes, dataType, lookup, fieldAccess, relatedTable, desc, validity))
    End Sub
End Module
