''' <summary>
''' Caches reflection data for one type so its public instance properties can be found by name and
''' their attributes read without further reflection calls. The constructor fills both dictionaries
''' once; GetCustomAttribute reads only that cache, keyed by each attribute's exact runtime type, so
''' an attribute derived from T does not match, only the first attribute of each type is kept, and
''' an uncached property or an absent attribute gives Nothing.
''' </summary>
Public Class PropertyManagerUtil
    Public PropertyList As System.Reflection.PropertyInfo()
    Public PropertyDictionary As Dictionary(Of String, System.Reflection.PropertyInfo) = New Dictionary(Of String, System.Reflection.PropertyInfo)()
    Public AttributeDictionary As Dictionary(Of System.Reflection.PropertyInfo, Dictionary(Of Type, Object)) = New Dictionary(Of System.Reflection.PropertyInfo, Dictionary(Of Type, Object))()

    Public Sub New(argType As Type)
        PropertyList = argType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
        For Each pi As Reflection.PropertyInfo In Me.PropertyList
            Me.PropertyDictionary.Add(pi.Name, pi)
            Dim ts As New Dictionary(Of Type, Object)
            For Each propAttrib In pi.GetCustomAttributes(False)
                If Not ts.ContainsKey(propAttrib.GetType) Then ts.Add(propAttrib.GetType, propAttrib)
            Next
            Me.AttributeDictionary.Add(pi, ts)
        Next
    End Sub

    Public Function GetCustomAttribute(Of T As Attribute)(pi As System.Reflection.PropertyInfo) As T
        If Me.AttributeDictionary.ContainsKey(pi) AndAlso Me.AttributeDictionary(pi).ContainsKey(GetType(T)) Then
            Return CType(Me.AttributeDictionary(pi)(GetType(T)), T)
        End If
        Return Nothing
    End Function
End Class
