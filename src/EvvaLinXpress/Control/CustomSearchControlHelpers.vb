' Supplies the exception thrown for unmatched clause or group codes, with a String.Format message,
' and the key/value pair that role clauses turn into two quoted arguments.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports Interfaces

Namespace EvvaLinXpress.Control
    Public Class UnknownObjectException
        Inherits NotImplementedException

        Public Sub New(ByVal s As String, ByVal ParamArray p() As Object)
            MyBase.New(String.Format(s, p))
        End Sub
    End Class

    Friend Class KeyValueData

        Public Key As String
        Public Value As String
        Public Sub New(ByVal k As String, ByVal v As String)
            Key = k
            Me.Value = v
        End Sub
        ''' <summary>
        ''' Only Value is shown as text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

End Namespace
