Namespace Legacy
  ''' <summary>
  ''' Defines two bit-flag enumerations, for weekdays and weeks of a month, whose members combine
  ''' with Or into one Integer.
  ''' </summary>
  Public Class LegacyEnums
    <Flags()> _
    Public Enum DaysOfWeek As Integer
      ''' <summary>
      ''' Values start at 2 and double, so Sunday Or Saturday gives 130.
      ''' </summary>
      Sunday = 2
      Monday = 4
      Tuesday = 8
      Wednesday = 16
      Thursday = 32
      Friday = 64
      Saturday = 128
    End Enum

    <Flags()> _
    Public Enum WeeksOfMonth As Integer
      First = 2
      Second = 4
      Third = 8
      Fourth = 16
      Fith = 32
    End Enum
  End Class
End Namespace
