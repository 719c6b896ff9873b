' Stand-in for the SNMP agents of network devices: a device is not rebuilt here. Each device id
' answers from an in-memory OID table that the test or example fills; GET reads one OID, WALK
' returns the OIDs under a root in OID order.
Imports EvvaLin.Interfaces.Consumers.Metrics.Data

Namespace Metrics

    ''' <summary>One reading as an agent returns it: an Integer or a String.</summary>
    Public Class SnmpValue
        Implements IMetricDataSnmp

        Public Sub New(value As Object)
            DataValue = value
        End Sub

        Public ReadOnly Property DataValue As Object Implements IMetricDataSnmp.DataValue

        Public Overrides Function ToString() As String
            Return Convert.ToString(DataValue, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class SnmpOidTable
        Private ReadOnly _devices As New Dictionary(Of Integer, SortedDictionary(Of String, SnmpValue))

        ''' <summary>Sets the value an OID answers with on the device ("1.3.6..." or ".1.3.6...").</summary>
        Public Sub SetValue(deviceId As Integer, oid As String, value As Object)
            If Not _devices.ContainsKey(deviceId) Then
                _devices(deviceId) = New SortedDictionary(Of String, SnmpValue)(New OidComparer)
            End If
            _devices(deviceId)(oid.TrimStart("."c)) = New SnmpValue(value)
        End Sub

        ''' <summary>The value of the OID, or Nothing when the device has no such object.</summary>
        Public Function GetValue(deviceId As Integer, oid As String) As SnmpValue
            Dim table As SortedDictionary(Of String, SnmpValue) = Nothing
            Dim value As SnmpValue = Nothing
            If _devices.TryGetValue(deviceId, table) AndAlso table.TryGetValue(oid.TrimStart("."c), value) Then Return value
            Return Nothing
        End Function

        ''' <summary>
        ''' The OIDs under root in order, each written in root's form (with or without the leading
        ''' dot); at most maxResults of them unless it is below zero.
        ''' </summary>
        Public Function Walk(deviceId As Integer, root As String, maxResults As Integer) As List(Of KeyValuePair(Of String, SnmpValue))
            Dim found As New List(Of KeyValuePair(Of String, SnmpValue))
            Dim table As SortedDictionary(Of String, SnmpValue) = Nothing
            If Not _devices.TryGetValue(deviceId, table) Then Return found
            Dim bare As String = root.TrimStart("."c)
            Dim prefix As String = If(root.StartsWith("."), ".", "")
            For Each entry In table
                If maxResults >= 0 AndAlso found.Count >= maxResults Then Exit For
                If entry.Key = bare OrElse entry.Key.StartsWith(bare & ".") Then
                    found.Add(New KeyValuePair(Of String, SnmpValue)(prefix & entry.Key, entry.Value))
                End If
            Next
            Return found
        End Function

        ''' <summary>Orders OIDs arc by arc, numerically: 1.2 before 1.10.</summary>
        Private Class OidComparer
            Implements IComparer(Of String)

            Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
                Dim a = x.Split("."c), b = y.Split("."c)
                For i As Integer = 0 To Math.Min(a.Length, b.Length) - 1
                    Dim c As Integer = Long.Parse(a(i)).CompareTo(Long.Parse(b(i)))
                    If c <> 0 Then Return c
                Next
                Return a.Length.CompareTo(b.Length)
            End Function
        End Class
    End Class

End Namespace
