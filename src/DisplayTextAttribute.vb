' Holds a display string for any target, with several allowed per target; GetDisplayTextAttribute
' returns only the first one found.
Imports System.ComponentModel

<AttributeUsage(AttributeTargets.All, AllowMultiple:=True)>
Public Class DisplayTextAttribute
    Inherits Attribute

    Private ReadOnly _displayText As String

    Public Sub New(displayText As String)
        _displayText = displayText
    End Sub

    Public Overridable ReadOnly Property DisplayText() As String
        Get
            Return _displayText
        End Get
    End Property
End Class
