Imports Interfaces
Module ManagedSqlHelpers


    ''' <summary>
    ''' A name already present is ignored, so the first entry wins. The constructor takes
    ''' fieldAccess before relatedTable, the reverse of this parameter list.
    ''' </summary>
    Public Sub AddModelInformation(d As Dictionary(Of String, EvvaLinObjectModelInformation), name As String, displayText As String, collectionNodes As String, t As EvvaLinObjectModelInformation.DataTypeEnum, lookup As String, relatedTable As String, fieldAccess As String, desc As String, v As String)
        If Not d.ContainsKey(name) Then d.Add(name, New EvvaLinObjectModelInformation(name, displayText, collectionNodes, t, lookup, fieldAccess, relatedTable, desc, v))
    End Sub
End Module
