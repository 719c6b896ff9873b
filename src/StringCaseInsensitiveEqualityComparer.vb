' Compares strings ignoring case under the invariant culture and hashes their lower-invariant
' form, so "Abc" and "ABC" match as dictionary keys.
Imports System.Collections.Generic

Public Class StringCaseInsensitiveEqualityComparer
    Inherits EqualityComparer(Of String)
    Public Overrides Function Equals(x As String, y As String) As Boolean
        Return x.Equals(y, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Overrides Function GetHashCode(s As String) As Integer
        Return s.ToLowerInvariant.GetHashCode
    End Function
End Class
