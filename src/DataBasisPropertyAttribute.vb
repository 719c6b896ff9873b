''' <summary>
''' Marks a property with an integer Priority that defaults to zero.
''' </summary>
<AttributeUsage(System.AttributeTargets.Property)>
Public Class DataBasisPropertyAttribute
    Inherits System.Attribute

    Public Property Priority() As Integer

    Public Sub New(Optional priority As Integer = 0)
        Me.Priority = priority
    End Sub
End Class
