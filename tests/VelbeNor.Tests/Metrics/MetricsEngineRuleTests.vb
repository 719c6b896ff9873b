Imports EvvaLin.Interfaces.Consumers.Metrics
Imports VelbeNor.Common.Metrics.Templates.ComputerTemplates
Imports VelbeNor.Hosts.Metrics

Namespace Metrics

    ''' <summary>The engine's policy and scheduling rules that the jobs rest on.</summary>
    Public Class MetricsEngineRuleTests

        ''' <summary>
        ''' Builds a ping policy for this computer with target type 1 and the remote address written
        ''' into its JSON configuration. The tests vary only the key, the interval and the address
        ''' to see how the engine syncs and schedules.
        ''' </summary>
        Private Shared Function PingPolicy(key As String, interval As Integer, Optional address As String = "127.0.0.1") As MetricPolicy
            Return Policy(New PingMetricTemplate, 1, ComputerId, key, "{""Remote Address"": """ & address & """}", interval)
        End Function

        ''' <summary>
        ''' The engine is initialized before the host is filled, so it reads the policies only on
        ''' the next sync or processing pass. Clearing the device list keeps every collection in
        ''' these tests on the given ping policies.
        ''' </summary>
        Private Shared Function PingOnlyEngine(host As MetricsEngineHost, ParamArray policies() As MetricPolicy) As MetricsEngine
            Dim engine As New MetricsEngine With {.EngineHost = host, .ComputerId = ComputerId}
            engine.InitializeMetricsEngine()
            host.ComputerPolicies.AddRange(policies)
            host.NetworkDevicePolicies.Clear()
            Return engine
        End Function

        <Fact>
        Public Sub ResyncKeepsIdentityAndReRegistersChangedConfiguration()
            Dim host As New MetricsEngineHost
            Dim engine = PingOnlyEngine(host, PingPolicy("lo", 300))
            engine.CalculateComputerMetricPolicies()
            ' Single() also checks that the first sync registered exactly one effective policy
            ' with the host.
            Dim emp = host.RegisteredPolicies.Single()

            ' The key "lo" stays the same while the interval and address change. The second sync
            ' must update the registered object in place rather than create another, which the
            ' Same check proves, and effective id 1 is kept.
            host.ComputerPolicies(0) = PingPolicy("lo", 60, "localhost")
            engine.CalculateComputerMetricPolicies()
            Assert.Same(emp, engine.GetComputerEffectiveMetricClone().Single())
            Assert.Equal({60, 1}, {emp.SampleIntervalInSeconds, emp.EffectiveMetricId})
            Assert.Contains("localhost", emp.ConfigurationMetdata)
            Assert.True(emp.IsSynchronized)

            ' A host without an answer leaves policies and effective policies as they were.
            host.ComputerPolicies = Nothing
            engine.CalculateComputerMetricPolicies()
            Assert.Single(engine.GetComputerMetricPolicyListClone())
            Assert.Single(engine.GetComputerEffectiveMetricClone())
        End Sub

        <Fact>
        Public Sub PassesCollectOnlyDueAndSynchronizedPolicies()
            Dim host As New MetricsEngineHost
            Dim aligned = PingPolicy("aligned", 3600)
            aligned.IsCollectionAlignedWithClock = True
            Dim engine = PingOnlyEngine(host, PingPolicy("hourly", 3600), PingPolicy("always", 0), aligned)
            ' Two passes run back to back. "hourly" and "aligned" (3600 s) are due only in the
            ' first, while "always" with interval 0 is due in each, which gives four saved rows in
            ' the asserted order.
            engine.DoMetricEngineProcessing()
            engine.DoMetricEngineProcessing()
            Assert.Equal({"hourly", "always", "aligned", "always"}, host.SavedRows("Ping").Select(Function(r) r("RecordKey")))

            ' This policy is built directly from a policy without going through a sync, so it was
            ' never registered. Collection skips it and leaves no record under "new".
            Dim unregistered = EffectiveMetricPolicy.CreateFromMetricPolicy(PingPolicy("new", 0), "new")
            engine.PerformComputerDeviceCollections(ComputerId, New List(Of EffectiveMetricPolicy) From {unregistered})
            Assert.Empty(engine.GetComputerDataStore(PingMetricTemplate.MyGuid).GetRecentRecords("new", 1))
        End Sub

        <Fact>
        Public Sub ApplicablePolicies_AlignedOnesAreDueInEachNewClockSlot()
            Dim host As New MetricsEngineHost
            Dim aligned = PingPolicy("aligned", 3600)
            aligned.IsCollectionAlignedWithClock = True
            Dim engine = PingOnlyEngine(host, aligned, PingPolicy("elapsed", 3600))
            Dim ups = Policy(New Common.Metrics.Templates.StandardSNMP.SystemInformation, 5, UpsId, interval:=3600)
            ups.IsCollectionAlignedWithClock = True
            host.NetworkDevicePolicies.Add(ups)
            engine.CalculateComputerMetricPolicies()
            engine.CalculateNetworkDeviceEffectiveMetrics()
            ' Lists the due targets as computer policy keys plus "ups" for each due device policy,
            ' so one array covers both kinds.
            Dim due = Function() engine.GetApplicableComputerEffectiveMetricPolicies(ComputerId).Select(Function(e) e.TargetKey).
                Concat(engine.GetApplicableNetworkEffectiveMetricPolicies(UpsId).Select(Function(e) "ups")).ToArray()
            ' Stamps every tracker with the same last-collection time, which lets the test place
            ' the previous collection relative to the hour boundary.
            Dim lastCollected = Sub(time As DateTime)
                                    For Each e In engine.GetComputerEffectiveMetricClone()
                                        engine.GetComputerTimeTracker(e.EffectiveMetricId).LastCollection = time
                                    Next
                                    For Each e In engine.GetNetworkDeviceEffectiveMetricClone()
                                        engine.GetNetworkDeviceTimeTracker(e.EffectiveMetricId).LastCollection = time
                                    Next
                                End Sub
            Assert.Equal({"aligned", "elapsed", "ups"}, due())

            ' Collected a second before this hour began: only the clock-aligned ones are due again.
            Dim hour As New DateTime((DateTime.UtcNow.Ticks \ TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour, DateTimeKind.Utc)
            ' Truncating the ticks to a whole hour gives the start of the current hour. One second
            ' earlier lies in the previous slot, so 3600 s have not passed for "elapsed", but the
            ' aligned policies have entered a new slot.
            lastCollected(hour.AddSeconds(-1))
            Assert.Equal({"aligned", "ups"}, due())
            ' When collection happened at the start of the slot, no aligned policy crosses a
            ' boundary and 3600 s have not passed, so nothing is due.
            lastCollected(hour)
            Assert.Empty(due())
        End Sub

        <Fact>
        Public Sub OneFailingTemplateLeavesTheDevicesOtherTemplatesCollected()
            Dim host As New MetricsEngineHost
            Dim engine = NewEngine(host)
            host.ComputerPolicies.Clear()
            ' The UPS value that NewEngine sets to the number 2 now holds text, which makes the
            ' UPS information template fail for device 8. The SystemInformation template on the
            ' same device must still store its name.
            host.Snmp.SetValue(UpsId, ".1.3.6.1.2.1.33.1.2.1.0", "n/a")
            engine.DoMetricEngineProcessing()
            Assert.Equal("ups-01", Om(engine.GetNetworkDataStore(UpsId, New Common.Metrics.Templates.StandardSNMP.SystemInformation().TemplateGuid), "SystemInformation.Name"))
        End Sub
    End Class

End Namespace
