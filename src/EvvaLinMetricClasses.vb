Imports EvvaLin.Interfaces.Consumers.Metrics

' The metric classes that the templates create: records, values, gather instructions and
' chart information.
Namespace Global.EvvaLin.Interfaces.Classes.Metrics

    Public Class MetricVirtualValue
        Implements IMetricVirtualValue

        Public Property ValueName As String Implements IMetricVirtualValue.ValueName
        Public Property ValueType As IMetricVirtualValue.ValueTypes Implements IMetricVirtualValue.ValueType
        Public Property ValueSize As Integer Implements IMetricVirtualValue.ValueSize
        Public Property ValueDescription As String Implements IMetricVirtualValue.ValueDescription
        Public Property CondenseMethod As IMetricVirtualValue.CondenseMethods Implements IMetricVirtualValue.CondenseMethod
        Public Property IsArchived As Boolean Implements IMetricVirtualValue.IsArchived
    End Class

    ''' <summary>
    ''' One collected row. It is stamped with the time it is made.
    ''' </summary>
    Public Class MetricVirtualRecord
        Implements IMetricVirtualRecord

        Public Property RecordKey As String Implements IMetricVirtualRecord.RecordKey
        ''' <summary>
        ''' Each record gets its own dictionary. The property is read-only, but entries can still be
        ''' added and changed.
        ''' </summary>
        Public ReadOnly Property DataValues As New Dictionary(Of String, Object) Implements IMetricVirtualRecord.DataValues
        ''' <summary>
        ''' The time is fixed when the object is constructed, in whole seconds since the Unix epoch
        ''' (UTC), and cannot be set afterwards.
        ''' </summary>
        Public ReadOnly Property CollectionUnixTime As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds() Implements IMetricVirtualRecord.CollectionUnixTime
    End Class

    Public Class MetricObjectModelValue
        Implements IMetricObjectModelValue

        Public Property ObjectModelKey As String Implements IMetricObjectModelValue.ObjectModelKey
        Public Property ValueType As IMetricObjectModelValue.ValueTypes Implements IMetricObjectModelValue.ValueType
        Public Property Value As Object Implements IMetricObjectModelValue.Value
    End Class

    Public Class MetricAvailableChart
        Implements IMetricAvailableChart

        Public Property ChartCategory As String Implements IMetricAvailableChart.ChartCategory
        Public Property ChartName As String Implements IMetricAvailableChart.ChartName
        Public Property IsDefault As Boolean Implements IMetricAvailableChart.IsDefault
        Public Property ChartGroupName As String Implements IMetricAvailableChart.ChartGroupName
        Public Property ChartKey As String Implements IMetricAvailableChart.ChartKey
    End Class

    ''' <summary>
    ''' This class implements no interface. Color defaults to Color.Empty until it is set.
    ''' </summary>
    Public Class MetricChartDataPoint
        Public Property Value As Double
        Public Property PointTime As Date
        Public Property Label As String
        Public Property SecondaryText As String
        Public Property Color As System.Drawing.Color
    End Class

    Public Class MetricChartDataSeries
        Public Property SeriesId As Integer
        Public Property SeriesName As String
        Public Property ArgumentTitle As String
        Public Property ValueTitle As String
        ''' <summary>
        ''' Points starts empty; AddDataPoint in MetricChartInformation fills it by series id.
        ''' </summary>
        Public ReadOnly Property Points As New List(Of MetricChartDataPoint)
    End Class

    Public Class MetricChartInformation
        Implements IMetricChartInformation

        Public Property ChartType As IMetricChartInformation.ChartTypes Implements IMetricChartInformation.ChartType
        Public Property ChartTitle As String Implements IMetricChartInformation.ChartTitle
        Public Property ChartXAxisTitle As String Implements IMetricChartInformation.ChartXAxisTitle
        Public Property ChartYAxisTitle As String Implements IMetricChartInformation.ChartYAxisTitle
        ''' <summary>
        ''' Series are kept in the order they are added, and each is found by SeriesId.
        ''' </summary>
        Public ReadOnly Property DataSeries As New List(Of MetricChartDataSeries) Implements IMetricChartInformation.DataSeries

        ''' <summary>
        ''' No check is made for an existing SeriesId. If two series share an id, AddDataPoint
        ''' always adds to the first one.
        ''' </summary>
        Public Sub AddDataSeries(seriesId As Integer, seriesName As String, argumentTitle As String, valueTitle As String) Implements IMetricChartInformation.AddDataSeries
            DataSeries.Add(New MetricChartDataSeries With {.SeriesId = seriesId, .SeriesName = seriesName, .ArgumentTitle = argumentTitle, .ValueTitle = valueTitle})
        End Sub

        ''' <summary>
        ''' Adds the point to the series with the id, which must have been added first.
        ''' </summary>
        Public Function AddDataPoint(seriesId As Integer, value As Double, pointTime As Date, label As String) As MetricChartDataPoint Implements IMetricChartInformation.AddDataPoint
            Dim point As New MetricChartDataPoint With {.Value = value, .PointTime = pointTime, .Label = label}
            ' First throws InvalidOperationException when no series has the id, so calling
            ' DoesContainSeries first avoids that.
            DataSeries.First(Function(s) s.SeriesId = seriesId).Points.Add(point)
            Return point
        End Function

        Public Function DoesContainSeries(seriesId As Integer) As Boolean Implements IMetricChartInformation.DoesContainSeries
            Return DataSeries.Any(Function(s) s.SeriesId = seriesId)
        End Function
    End Class

    Public Class DataGatherInstruction
        Implements IDataGatherInstruction

        Public Property InstructionType As IDataGatherInstruction.InstructionTypes Implements IDataGatherInstruction.InstructionType
        Public Property ResultKey As String Implements IDataGatherInstruction.ResultKey
        Public Property CommandText As String Implements IDataGatherInstruction.CommandText
        ''' <summary>For a walk, the most values to return; below zero, the whole subtree.</summary>
        Public Property MaxResults As Integer = -1

        ''' <summary>A GET of one OID; its reading comes back under the OID as written.</summary>
        Public Shared Function CreateSnmpGetInstruction(oid As String) As DataGatherInstruction
            ' ResultKey and CommandText are both the OID, and MaxResults stays at -1.
            Return New DataGatherInstruction With {.InstructionType = IDataGatherInstruction.InstructionTypes.SnmpGet, .ResultKey = oid, .CommandText = oid}
        End Function

        ''' <summary>A walk of the subtree under the OID; one reading comes back per OID found.</summary>
        Public Shared Function CreateSnmpWalkInstruction(oid As String, maxResults As Integer) As DataGatherInstruction
            ' With maxResults 10, at most ten readings come back; with -1, the whole subtree does.
            ' Only the walk factory sets MaxResults.
            Return New DataGatherInstruction With {.InstructionType = IDataGatherInstruction.InstructionTypes.SnmpWalk, .ResultKey = oid, .CommandText = oid, .MaxResults = maxResults}
        End Function
    End Class

End Namespace
