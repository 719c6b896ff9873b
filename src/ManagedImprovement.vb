' Holds improvement fields without accessors; the empty constructor leaves each at its default.
Option Explicit On

Public Class ManagedImprovement
    Private _improvementId As Integer
    Private _targetType As Integer
    Private _targetId As Integer
    Private _availableProductId As Integer?
    Private _quantity As Integer?
    Private _description As String
    Public Sub New()

    End Sub

End Class
