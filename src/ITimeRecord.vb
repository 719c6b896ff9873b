''' <summary>
''' Holds one time entry: a description, minutes stored as text, a category and an owner.
''' </summary>
Public Interface ITimeRecord
    Property Description As String

    Property Minutes As String
    Property Category As String
    Property Owner As String
End Interface
