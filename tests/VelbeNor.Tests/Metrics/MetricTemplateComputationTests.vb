Imports EvvaLin.Interfaces.Consumers.Metrics
Imports VelbeNor.Common.Metrics.Templates.ComputerTemplates
Imports VelbeNor.Common.Metrics.Templates.StandardSNMP
Imports VelbeNor.Hosts.Metrics

Namespace Metrics

    ''' <summary>Each template's figures from given gathered data, run as the engine runs them.</summary>
    Public Class MetricTemplateComputationTests

        ''' <summary>
        ''' Mirrors the engine's order. For each target key, raw data becomes records and then
        ''' object model values, with an empty second argument. Summary values are computed once all
        ''' keys are in, so they can compare across targets.
        ''' </summary>
        Private Shared Function Collect(template As IMetricTemplate, data As Dictionary(Of String, Object), ParamArray keys() As String) As IMetricDataStore
            Dim store As New MetricDataStore
            For Each key As String In keys
                template.ConvertCollectedDataToRecords(key, data, store)
                template.UpdateMetricObjectModelValues(key, "", store)
            Next
            template.UpdateMetricObjectSummaryValues(store)
            Return store
        End Function

        ''' <summary>
        ''' Takes alternating OID and value arguments and wraps each value in SnmpValue. An odd
        ''' count would index past the end.
        ''' </summary>
        Private Shared Function Snmp(ParamArray oidValues() As Object) As Dictionary(Of String, Object)
            Dim data As New Dictionary(Of String, Object)
            For i As Integer = 0 To oidValues.Length - 1 Step 2
                data(CStr(oidValues(i))) = New SnmpValue(oidValues(i + 1))
            Next
            Return data
        End Function

        <Fact>
        Public Sub DriveUsePerVolumeAndFullestDriveSummary()
            Dim data As New Dictionary(Of String, Object) From {
                {"VolumeName.a", "A"}, {"DriveSize.a", 120L}, {"DriveSpaceUsed.a", 30L},
                {"VolumeName.b", "B"}, {"DriveSize.b", 100L}, {"DriveSpaceUsed.b", 90L},
                {"VolumeName.c", "C"}}
            Dim store = Collect(New DriveMetricTemplate, data, "a", "b", "c")
            ' For volume a, 30 used of 120 gives 25% used and 75% free, and SpaceFree is 120 - 30
            ' = 90 as a ULong.
            Assert.Equal({25, 75}, {Om(store, "Drive.a.PercentUsed"), Om(store, "Drive.a.PercentFree")})
            Assert.Equal(90UL, Om(store, "Drive.a.SpaceFree"))
            ' With no size data, volume c publishes no object model values at all.
            Assert.False(store.ObjectModelValues.ContainsKey("Drive.c.VolumeName"))
            ' Volume b is 90/100 = 90% used, the fullest drive, so it fills the "Lowest" summary.
            Assert.Equal({"b", "B", 90}, {Om(store, "Drive.Summary.LowestDriveTargetKey"), Om(store, "Drive.Summary.LowestDriveVolumeName"), Om(store, "Drive.Summary.LowestDrivePercentUsed")})
        End Sub

        <Fact>
        Public Sub PingFiguresSuccessPercentAndChartsPerTarget()
            Dim data As New Dictionary(Of String, Object) From {
                {"loActualAddress", "127.0.0.1"}, {"loPingOne", 10}, {"loPingTwo", 0}, {"loPingThree", 14}, {"loPingFour", 12},
                {"downActualAddress", "host.invalid"}, {"downPingOne", 0}, {"downPingTwo", 0}, {"downPingThree", 0}, {"downPingFour", 0}}
            Dim template As New PingMetricTemplate
            Dim store = Collect(template, data, "lo", "down")
            Assert.Equal({12, 14, 10, 3}, {"AverageRoundTrip", "MaxRoundTrip", "MinRoundTrip", "Jitter"}.Select(Function(n) Om(store, "Ping.lo." & n)))
            Assert.Equal({75, 1}, {Om(store, "Ping.lo.SucessPercent"), Om(store, "Ping.lo.FailureCount")})
            ' A target that answers no ping still publishes its failure.
            Assert.Equal({0, 100, 4, 0}, {"SucessPercent", "FailurePercent", "FailureCount", "AverageRoundTrip"}.Select(Function(n) Om(store, "Ping.down." & n)))

            ' Each target gets two charts, listed target by target in the order the targets were
            ' collected.
            Dim keys = template.GetAvailableCharts(store, True).Select(Function(c) c.ChartKey).ToList()
            Assert.Equal({"PingHistory:lo", "ConnectivityHistory:lo", "PingHistory:down", "ConnectivityHistory:down"}, keys)
            ' A missing store gives no charts rather than an exception.
            Assert.Empty(template.GetAvailableCharts(Nothing, True))
            ' The window spans the moment of collection, so it holds the single point, whose value
            ' 75 is lo's success percent.
            Dim chart = template.GetChartInformation("ConnectivityHistory:lo", store, Date.Now.AddHours(-1), Date.Now.AddHours(1))
            Assert.Equal(75.0, chart.DataSeries.Single().Points.Single().Value)
            ' A window that lies wholly in the future holds no points.
            Assert.Empty(template.GetChartInformation("PingHistory:lo", store, Date.Now.AddHours(1), Date.Now.AddHours(2)).DataSeries(0).Points)
        End Sub

        <Fact>
        Public Sub ProcessRecordsOnePerPidOfTheTargetName()
            Dim data As New Dictionary(Of String, Object)
            ' Two processes share the target name "sleep". "other.13" belongs to a different
            ' target and must not appear.
            For Each prefix As String In {"sleep.11.", "sleep.12.", "other.13."}
                Dim pid As Integer = CInt(prefix.Split("."c)(1))
                For Each field As String In {"PID", "ProcessName", "IsProcessSuspended", "User", "Path", "CommandArguments", "ReadOperationCount", "WriteOperationCount",
                                             "ReadTransferCount", "WriteTransferCount", "HandleCount", "ThreadCount", "MemoryUsage", "PeakMemoryUsage",
                                             "PrivateMemorySize", "VirtualMemoryUsage", "PeakVirtualMemoryUsage"}
                    ' Every field is set to the pid, so each value shows which process it came
                    ' from.
                    data(prefix & field) = pid
                Next
                data(prefix & "TotalProcessorTime") = TimeSpan.FromSeconds(pid)
            Next
            Dim store = Collect(New ProcessMetricTemplate, data, "sleep")
            Assert.Equal({"sleep.11", "sleep.12"}, store.GetMostRecentVirtualRecords().Select(Function(r) r.RecordKey))
            Assert.Equal(12, Om(store, "Process.sleep.12.ThreadCount"))
            ' The object model value is a TimeSpan, while the record stores it differently, as
            ' checked next.
            Assert.Equal(TimeSpan.FromSeconds(11), Om(store, "Process.sleep.11.TotalProcessorTime"))
            ' The record holds what its declared Long column stores: the time in ticks.
            Assert.Equal(Of Object)(TimeSpan.FromSeconds(11).Ticks, store.GetMostRecentVirtualRecords()(0).DataValues("TotalProcessorTime"))
        End Sub

        <Fact>
        Public Sub InkPercentagesSummaryAndLevelColours()
            Const T As String = "1.3.6.1.2.1.43.11.1.1"
            ' The names sit in the .6 column, and the .8 and .9 columns hold the values that the
            ' percentage is computed from.
            Dim data = Snmp(T & ".6.1.1", "Black Toner", T & ".8.1.1", 100, T & ".9.1.1", 80,
                            T & ".6.1.2", "Cyan Toner", T & ".8.1.2", 150, T & ".9.1.2", 37,
                            T & ".6.1.3", "Waste Toner", T & ".8.1.3", -2, T & ".9.1.3", -3)
            Dim template As New StandardPrinterInkLevels
            ' Each target key is the last two OID parts after the column number.
            Assert.Equal({"1.1", "1.2", "1.3"}, template.ConvertArrayEnumerationToTargetKeys("", data))
            Dim store = Collect(template, data, "1.1", "1.2", "1.3")
            ' 80/100 gives 80, and 37/150 = 24.67 gives 24, so the percentage is truncated rather
            ' than rounded. Entry 1.3 has negative values and comes out as 50.
            Assert.Equal({80, 24, 50}, {"1.1", "1.2", "1.3"}.Select(Function(k) Om(store, $"SupplyLevel.{k}.Percent")))
            ' The lowest supply is Cyan at 24. All three entries count toward ResourceCount.
            Assert.Equal({24, "Cyan Toner", 3, True}, {"LowestPercent", "LowestPercentName", "ResourceCount", "HasColor"}.Select(Function(n) Om(store, "SupplyLevel." & n)))
            Assert.Equal({"CurrentLevels", "UnitHistory:1.1", "UnitHistory:1.2", "UnitHistory:1.3"}, template.GetAvailableCharts(store, True).Select(Function(c) c.ChartKey))
            Dim chart = template.GetChartInformation("CurrentLevels", store, Date.MinValue, Date.MaxValue)
            ' Levels 80, 24 and 50 give Green, Red and Yellow points, in target-key order.
            Assert.Equal({Drawing.Color.Green, Drawing.Color.Red, Drawing.Color.Yellow}, chart.DataSeries.Single().Points.Select(Function(p) p.Color))
            ' "Some remaining" (-3) of a known capacity is an approximate half, not a negative percentage.
            Assert.Equal(50, Om(Collect(template, Snmp(T & ".6.1.1", "Black Toner", T & ".8.1.1", 100, T & ".9.1.1", -3), "1.1"), "SupplyLevel.1.1.Percent"))
        End Sub

        <Fact>
        Public Sub UpsValuesScaledAndStatusNamed()
            Const B As String = ".1.3.6.1.2.1.33.1.2."
            Dim template As New StandardUpsInformationTemplate
            ' Status code 3 is named "Low". 543 becomes 54.3 volts and 12 becomes 1.2 amps, while
            ' the temperature of 31 is published unscaled.
            Dim store = Collect(template, Snmp(B & "1.0", 3, B & "5.0", 543, B & "6.0", 12, B & "7.0", 31), "0")
            Assert.Equal("Low", Om(store, "UPSInformation.BatteryStatus"))
            ' Precision 6 allows for the rounding of the divided double.
            Assert.Equal(54.3, CDbl(Om(store, "UPSInformation.Voltage")), 6)
            Assert.Equal(1.2, CDbl(Om(store, "UPSInformation.Current")), 6)
            Assert.Equal({31, ""}, {Om(store, "UPSInformation.Temperature"), Om(store, "UPSInformation.Model")})
            ' With no data at all, the battery status falls back to "Unknown" rather than being
            ' absent.
            Assert.Equal("Unknown", Om(Collect(template, New Dictionary(Of String, Object), "0"), "UPSInformation.BatteryStatus"))
        End Sub

        <Fact>
        Public Sub SystemInformationScalarsAndUpTimeInSeconds()
            Dim store = Collect(New SystemInformation, Snmp(".1.3.6.1.2.1.1.3.0", 12345678, ".1.3.6.1.2.1.1.6.0", "rack 4"), "0")
            ' The uptime 12345678 is published as 123456, the raw value divided by 100. An OID
            ' that is not supplied, like the name, reads as "".
            Assert.Equal(123456L, Om(store, "SystemInformation.UpTime"))
            Assert.Equal({"rack 4", ""}, {Om(store, "SystemInformation.Location"), Om(store, "SystemInformation.Name")})
        End Sub
    End Class

End Namespace
