''' <summary>
''' Attribute that carries a display name, which is passed to its constructor.
''' </summary>
Public Class DisplayAttribute
    Inherits Attribute
    Public Property Name As String
    Sub New(Name As String)
        Me.Name = Name
    End Sub

End Class
