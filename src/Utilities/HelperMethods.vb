' Converts alert severities between AlertSeverity and AlertSeverityProper in both directions; any
' value that neither Select handles throws a plain Exception.
Namespace Utilities
Public Module HelperMethods
    ''' <summary>
    ''' Error and Error2 both become AlertSeverityProper.Error, so the result no longer tells which
    ''' of the two it came from.
    ''' </summary>
    Public Function GetAlertSeverityProper(Severity As ManagedEnums.AlertSeverity) As ManagedEnums.AlertSeverityProper
        Select Case Severity
            Case ManagedEnums.AlertSeverity.Informational
                Return ManagedEnums.AlertSeverityProper.Informational
            Case ManagedEnums.AlertSeverity.Warning
                Return ManagedEnums.AlertSeverityProper.Warning
            Case ManagedEnums.AlertSeverity.Error, ManagedEnums.AlertSeverity.Error2
                Return ManagedEnums.AlertSeverityProper.Error
            Case ManagedEnums.AlertSeverity.Critical
                Return ManagedEnums.AlertSeverityProper.Critical
            Case Else
                Throw New Exception("Invalid Severity Value")
        End Select
    End Function

    ''' <summary>
    ''' Error maps back to Error2, never to Error, so AlertSeverity.Error converted to proper and
    ''' back comes out as Error2; Informational, Warning and Critical round-trip unchanged.
    ''' </summary>
    Public Function GetAlertSeverity(Severity As ManagedEnums.AlertSeverityProper) As ManagedEnums.AlertSeverity
        Select Case Severity
            Case ManagedEnums.AlertSeverityProper.Informational
                Return ManagedEnums.AlertSeverity.Informational
            Case ManagedEnums.AlertSeverityProper.Warning
                Return ManagedEnums.AlertSeverity.Warning
            Case ManagedEnums.AlertSeverityProper.Error
                Return ManagedEnums.AlertSeverity.Error2
            Case ManagedEnums.AlertSeverityProper.Critical
                Return ManagedEnums.AlertSeverity.Critical
            Case Else
                Throw New Exception("Invalid Severity Value")
        End Select
    End Function
End Module
End Namespace
