' Holds the metadata for one field map: a list of comparers, a list of key/value options, and a
' flag saying whether values are limited to that list. Both lists start empty and are returned by
' reference, so callers fill them through the read-only properties.
Imports EvvaLinComparer.Comparers


Public Class FieldMapInformation
 Implements IFieldMapInformation

 Public ReadOnly Property ApproriateComparerList As IList(Of EvvaLinComparer.Comparers) Implements IFieldMapInformation.ApproriateComparerList
  Get
   Return _appropriateComparerList
  End Get
 End Property
 Private _appropriateComparerList As New List(Of EvvaLinComparer.Comparers)

 Public ReadOnly Property AvaialbleOptions As IList(Of KeyValuePair(Of String, String)) Implements IFieldMapInformation.AvaialbleOptions
  Get
   Return _availableOptions
  End Get
 End Property
 Private _availableOptions As New List(Of KeyValuePair(Of String, String))

 Public ReadOnly Property IsLimitedToList As Boolean Implements IFieldMapInformation.IsLimitedToList
  Get
   Return _isLimitedToList
  End Get
 End Property
 Private _isLimitedToList As Boolean = False

 ''' <summary>
 ''' This is the only way to change IsLimitedToList after construction, and it starts False.
 ''' </summary>
 Public Sub SetLimitedToList(isLimited As Boolean)
  _isLimitedToList = isLimited
 End Sub
End Class
