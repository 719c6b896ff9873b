''' <summary>
''' Marks a property, optionally naming a dependent Type, which stays Nothing when omitted.
''' </summary>
<AttributeUsage(System.AttributeTargets.Property)>
Public Class DataboundViewPropertyAttribute
    Inherits System.Attribute

    Public Property DependentType() As Type

    Public Sub New(Optional dependentType As Type = Nothing)
        Me.DependentType = dependentType
    End Sub
End Class
