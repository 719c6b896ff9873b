''' <summary>
''' Describes a recurring schedule: its date window, recurrence type and range, duration and
''' periodicity, day, week and month selectors, occurrence limits and counters, distribution
''' settings, an optional exclusion time window, and the last and next recurrence dates.
''' </summary>
Public Interface IRecurrenceInfo
    Property StartDate As Date
    Property EndDate As Date
    Property Type As CommonEnums.RecurrenceType
    Property Range As CommonEnums.RecurrenceRange
    Property Duration As TimeSpan
    Property Periodicity As Integer
    Property RecurrenceMax As Integer
    Property DayNumber As Integer
    Property Days As Legacy.LegacyEnums.DaysOfWeek
    Property Weeks As Legacy.LegacyEnums.WeeksOfMonth
    Property Months As CommonEnums.MonthsOfYear
    Property OccurrenceType As CommonEnums.RecurrenceType
    Property OccurrencesMax As Integer
    Property Occurrences As Integer
    Property DistributionType As CommonEnums.RecurrenceType
    Property DistributionRange As Integer
    Property Exclusion As Boolean
    Property ExclusionStartTime As Date
    Property ExclusionEndTime As Date
    Property LastRecurrence As Date
    Property NextRecurrence As Date
End Interface
