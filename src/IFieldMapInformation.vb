''' <summary>
''' Exposes a field's suitable comparers, its key-value options and an IsLimitedToList flag, all
''' read-only.
''' </summary>
Public Interface IFieldMapInformation
    ReadOnly Property ApproriateComparerList As IList(Of EvvaLinComparer.Comparers)
    ReadOnly Property IsLimitedToList As Boolean
    ReadOnly Property AvaialbleOptions As IList(Of KeyValuePair(Of String, String))
End Interface
