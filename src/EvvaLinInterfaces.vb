' The EvvaLin.Interfaces base types that the files import and that no file declares:
' logging, localization, parameterized queries and the database-access exception.
Namespace Global.EvvaLin.Interfaces

    Public Interface ILogger
        Sub [Error](message As String, ParamArray args() As Object)
        Sub Debug(message As String, ParamArray args() As Object)
    End Interface

    Public Interface IQueryParameter
        Property Name As String
        ''' <summary>
        ''' Because Data is a String, EvvaLinConnection.Run binds every parameter as text.
        ''' </summary>
        Property Data As String
    End Interface

    Public Class QueryParameter
        Implements IQueryParameter

        Public Sub New()
        End Sub

        Public Sub New(name As String, data As String)
            Me.Name = name
            Me.Data = data
        End Sub

        Public Property Name As String Implements IQueryParameter.Name
        Public Property Data As String Implements IQueryParameter.Data
    End Class

    Public Interface IParameterizedQuery
        Property Query As String
        Property Parameters As IList(Of IQueryParameter)
    End Interface

    Public Class ParameterizedQuery
        Implements IParameterizedQuery

        Public Property Query As String Implements IParameterizedQuery.Query
        ''' <summary>
        ''' The list starts empty rather than Nothing, so callers can add parameters at once. A
        ''' query with no parameters passes an empty list to Run.
        ''' </summary>
        Public Property Parameters As IList(Of IQueryParameter) = New List(Of IQueryParameter) Implements IParameterizedQuery.Parameters
    End Class

    Public Class DatabaseAccessException
        Inherits Exception

        ''' <summary>
        ''' This is the only constructor, so every instance carries a message and an inner
        ''' exception, as EvvaLinConnection.Run builds it.
        ''' </summary>
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace

Namespace Global.EvvaLin.Interfaces.Localization

    Public Interface ILocalizationService
        Function GetString(category As String, key As String, returnKeyWhenMissing As Boolean) As String
    End Interface

End Namespace
