' Converts values to and from JSON text with JavaScriptSerializer, creating a new serializer for
' each call so that calls share no state.
Imports System.Web.Script.Serialization

Public Module JSONHelper
    Public Function FromJSON(Of T)(json As String) As T
        Dim serializer As New JavaScriptSerializer
        Return serializer.Deserialize(Of T)(json)
    End Function

    Public Function ToJSON(Of T)(thing As T) As String
        Dim serializer As New JavaScriptSerializer
        Return serializer.Serialize(thing)
    End Function
End Module
