''' <summary>
''' Holds the shared schedule fields that RebootPolicy serializes and compares, and tracks the next
''' maintenance window. Setting NextWindowStartTime also derives NextWindowEndTime from Duration, so
''' Duration must already hold its final value.
''' </summary>
Public Class SchedulePolicyBase
    ''' <summary>
    ''' Window lengths in hours. Duration is an index into this list, not a number of hours; the
    ''' list has 29 entries, so valid indices are 0 to 28.
    ''' </summary>
    Public Shared ReadOnly DurationOptions As New List(Of Double)(New Double() {1, 1.25, _
                                              1.5, 1.75, _
                                              2, 2.25, _
                                              2.5, 2.75, _
                                              3, 4, _
                                              5, 6, _
                                              7, 8, _
                                              9, 10, _
                                              11, 12, _
                                              13, 14, _
                                              15, 16, _
                                              17, 18, _
                                              19, 20, _
                                              21, 22, _
                                              23})

    Public Property Day As Integer
    Public Property StartTime As Integer ' 0-59 subtracted from start of day time in DateTime format
    Public Property Duration As Integer


    Public Property CustomAction As Integer ' 0 - once, 1 - daily, 2 - Weekly, 3 - monthly
    Public Property Dates As Integer ' daily - bitmask of the weekdays; weekly - 0-6 representing from sunday going forward

    Public Property MonthlyOccurrence As Integer
    Public Property LastDay As Boolean
    Public Property Occurrence As Integer
    Public Property CustomDays As Integer
    Public Property DaysAfter As Integer

    Public Property NextWindowStartTime As DateTime
        Get
            Return _nextWindowStartTime
        End Get
        Set(ByVal value As DateTime)
            _nextWindowStartTime = value
            ' MinValue marks an unset start and leaves the end time as it was. Otherwise the end
            ' is the start plus DurationOptions(Duration) hours: Duration 2 gives 1.5, so a 22:00
            ' start ends at 23:30. An index outside 0 to 28 throws ArgumentOutOfRangeException.
            If (value <> DateTime.MinValue) Then
                NextWindowEndTime = value.AddHours(SchedulePolicyBase.DurationOptions(Duration))
            End If
        End Set
    End Property


    Private _nextWindowStartTime As DateTime
    ''' <summary>
    ''' Can also be set directly, but any later NextWindowStartTime assignment other than MinValue
    ''' overwrites it.
    ''' </summary>
    Public Property NextWindowEndTime As DateTime
        Get
            Return _NextWindowEndTime
        End Get
        Set(value As DateTime)
            _NextWindowEndTime = value
        End Set
    End Property

    Private _NextWindowEndTime As DateTime

End Class
