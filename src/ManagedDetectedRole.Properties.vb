' Holds one detected role entry as a plain data object whose auto-implemented properties fulfil
' IManagedDetectedRole, with no checks or conversion.
Partial Public Class ManagedDetectedRole
    Implements IManagedDetectedRole
    Public Property Id As Integer Implements IManagedDetectedRole.Id
    ''' <summary>
    ''' Visual Basic matches identifiers without regard to case, so RoleId fulfils the interface's
    ''' RoleID.
    ''' </summary>
    Public Property RoleId As Integer Implements IManagedDetectedRole.RoleID
    Public Property SerialKey As String Implements IManagedDetectedRole.SerialKey
    Public Property ProductKey As String Implements IManagedDetectedRole.ProductKey
    Public Property RoleType As String Implements IManagedDetectedRole.RoleType
    Public Property RoleSubType As String Implements IManagedDetectedRole.RoleSubType
    Public Property RoleGuid As String Implements IManagedDetectedRole.RoleGuid
    Public Property RoleName As String Implements IManagedDetectedRole.RoleName
    ''' <summary>
    ''' Defaults to False until set.
    ''' </summary>
    Public Property IsManuallyAssigned As Boolean Implements IManagedDetectedRole.IsManuallyAssigned

End Class
