' Records the comparers allowed for one property, copying the ParamArray into a list in the given
' order. No arguments gives an empty list, never Nothing.
Imports System.Collections.Generic

<System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)>
Public Class EvvaLinComparerAttribute
    Inherits Attribute

    Public Property ComparerArray As List(Of EvvaLinComparer.Comparers)

    Public Sub New(ParamArray compArray As EvvaLinComparer.Comparers())
        ComparerArray = New List(Of EvvaLinComparer.Comparers)()

        For Each comp As EvvaLinComparer.Comparers In compArray
            ComparerArray.Add(comp)
        Next
    End Sub
End Class
