Imports EvvaLin.Interfaces.Consumers.Metrics
Imports VelbeNor.Common.Metrics.Templates.ComputerTemplates
Imports VelbeNor.Common.Metrics.Templates.StandardSNMP
Imports VelbeNor.Hosts.Metrics

Namespace Metrics

    ''' <summary>A host program's setup: policies for this computer, a printer (7) and a UPS (8).</summary>
    Friend Module MetricsSetup
        ''' <summary>
        ''' These ids serve as target ids in policies and as device ids in the SNMP table, and they
        ''' must agree for a device's policies to read its values.
        ''' </summary>
        Public Const ComputerId As Integer = 1
        Public Const PrinterId As Integer = 7
        Public Const UpsId As Integer = 8
        ''' <summary>
        ''' FillPrinter places rows under this base OID. The suffixes .6, .8 and .9 hold a supply's
        ''' name and two numbers, and the trailing 1.1 or 1.2 is the row index that becomes the
        ''' effective policy's key.
        ''' </summary>
        Public Const SupplyTable As String = "1.3.6.1.2.1.43.11.1.1"

        ''' <summary>
        ''' SampleIntervalId gets the interval value as well. Target type 1 is used for computer
        ''' policies and 5 for network devices throughout these tests.
        ''' </summary>
        Public Function Policy(template As IMetricTemplate, targetType As Integer, targetId As Integer, Optional key As String = Nothing, Optional config As String = "", Optional interval As Integer = 300) As MetricPolicy
            Return New MetricPolicy With {.TemplateGuid = template.TemplateGuid, .TargetType = targetType, .TargetId = targetId,
                .TargetKey = key, .ConfigurationMetdata = config, .SampleIntervalInSeconds = interval, .SampleIntervalId = interval}
        End Function

        ''' <summary>
        ''' Fills two supply rows: 80 of 100 gives 80 percent, and 37 of 150 gives 24 (24.67
        ''' truncated), so the lowest level is 24.
        ''' </summary>
        Public Sub FillPrinter(snmp As SnmpOidTable, deviceId As Integer)
            snmp.SetValue(deviceId, SupplyTable & ".6.1.1", "Black Toner")
            snmp.SetValue(deviceId, SupplyTable & ".8.1.1", 100)
            snmp.SetValue(deviceId, SupplyTable & ".9.1.1", 80)
            snmp.SetValue(deviceId, SupplyTable & ".6.1.2", "Cyan Toner")
            snmp.SetValue(deviceId, SupplyTable & ".8.1.2", 150)
            snmp.SetValue(deviceId, SupplyTable & ".9.1.2", 37)
        End Sub

        ''' <summary>
        ''' Initializes the engine first, then fills the host with three computer policies and three
        ''' device policies, two of them on the UPS. It also loads SNMP values for the printer and
        ''' the UPS.
        ''' </summary>
        Public Function NewEngine(host As MetricsEngineHost) As MetricsEngine
            Dim engine As New MetricsEngine With {.EngineHost = host, .ComputerId = ComputerId}
            engine.InitializeMetricsEngine()
            ' The ping policy has key "lo", the drive policy has no key, and the process policy
            ' watches "sleep".
            host.ComputerPolicies.Add(Policy(New PingMetricTemplate, 1, ComputerId, "lo", "{""Remote Address"": ""127.0.0.1""}"))
            host.ComputerPolicies.Add(Policy(New DriveMetricTemplate, 1, ComputerId))
            host.ComputerPolicies.Add(Policy(New ProcessMetricTemplate, 1, ComputerId, "sleep"))
            host.NetworkDevicePolicies.Add(Policy(New StandardPrinterInkLevels, 5, PrinterId))
            host.NetworkDevicePolicies.Add(Policy(New StandardUpsInformationTemplate, 5, UpsId))
            host.NetworkDevicePolicies.Add(Policy(New SystemInformation, 5, UpsId))
            FillPrinter(host.Snmp, PrinterId)
            host.Snmp.SetValue(UpsId, ".1.3.6.1.2.1.33.1.1.2.0", "Smart 1500")
            host.Snmp.SetValue(UpsId, ".1.3.6.1.2.1.33.1.2.1.0", 2)
            host.Snmp.SetValue(UpsId, ".1.3.6.1.2.1.33.1.2.5.0", 543)
            host.Snmp.SetValue(UpsId, ".1.3.6.1.2.1.1.5.0", "ups-01")
            Return engine
        End Function

        ''' <summary>
        ''' Reads one object-model entry by its dotted path, such as "Ping.lo.SucessPercent".
        ''' </summary>
        Public Function Om(store As IMetricDataStore, key As String) As Object
            Return store.ObjectModelValues(key).Value
        End Function
    End Module

    Public Class MetricsJobTests

        <Fact>
        Public Sub PolicySyncRegistersEffectivePoliciesPerTargetKey()
            Dim host As New MetricsEngineHost
            Dim engine = NewEngine(host)
            ' A second policy for a target merges at the shorter interval; one of an unknown template
            ' and a printer without supply rows get no effective policy.
            host.ComputerPolicies.Add(Policy(New PingMetricTemplate, 1, ComputerId, "lo", "{""Remote Address"": ""127.0.0.1""}", 60))
            Dim unknown = Policy(New PingMetricTemplate, 1, ComputerId, "x")
            unknown.TemplateGuid = Guid.NewGuid()
            host.ComputerPolicies.Add(unknown)
            ' Device 99 has no SNMP rows, so the ink-level template finds no supplies to turn into
            ' per-row policies.
            host.NetworkDevicePolicies.Add(Policy(New StandardPrinterInkLevels, 5, 99))
            engine.CalculateComputerMetricPolicies()
            engine.CalculateNetworkDeviceEffectiveMetrics()

            Dim computerKeys = engine.GetComputerEffectiveMetricClone().Select(Function(e) e.TargetKey).ToList()
            Assert.Equal(60, engine.GetComputerEffectiveMetricClone().Single(Function(e) e.TargetKey = "lo").SampleIntervalInSeconds)
            Assert.DoesNotContain("x", computerKeys)
            Assert.Contains("sleep", computerKeys)
            ' The keyless drive policy is expanded into one policy per drive, and "/" must be
            ' among them.
            Assert.Contains("/", computerKeys)
            ' The printer yields one policy per supply row, keyed 1.1 and 1.2. Each UPS template
            ' yields one policy keyed 0, in the order the policies were added.
            Assert.Equal({"7:1.1", "7:1.2", "8:0", "8:0"}, engine.GetNetworkDeviceEffectiveMetricClone().Select(Function(e) e.TargetId & ":" & e.TargetKey))
            Assert.True(host.RegisteredPolicies.All(Function(e) e.IsSynchronized))
            ' Every registration received its own effective id.
            Assert.Equal(host.RegisteredPolicies.Count, host.RegisteredPolicies.Select(Function(e) e.EffectiveMetricId).Distinct().Count())
            ' The computer keys plus the four device policies account for every registration,
            ' while the merged and the refused policies add none.
            Assert.Equal(computerKeys.Count + 4, host.RegisteredPolicies.Count)
        End Sub

        <Fact>
        Public Sub CollectionPassGathersThisComputerAndSavesThroughTheHost()
            Dim host As New MetricsEngineHost
            Dim engine = NewEngine(host)
            ' Starts a real sleep process so the "sleep" process policy has something to find. The
            ' process is killed in Finally even if the pass throws.
            Using sleeper = Process.Start(New ProcessStartInfo("sleep", "60") With {.UseShellExecute = False})
                Try
                    engine.DoMetricEngineProcessing()
                Finally
                    sleeper.Kill()
                End Try
                ' The data stores stay readable after the process is killed, because they hold
                ' what the pass already collected.
                Dim ping = engine.GetComputerDataStore(PingMetricTemplate.MyGuid)
                Assert.Equal(100, Om(ping, "Ping.lo.SucessPercent"))
                Assert.Equal("127.0.0.1", Om(ping, "Ping.lo.ActualAddress"))
                Dim drive = engine.GetComputerDataStore(DriveMetricTemplate.MyGuid)
                Assert.InRange(CInt(Om(drive, "Drive./.PercentUsed")), 0, 100)
                Assert.True(drive.ObjectModelValues.ContainsKey("Drive.Summary.LowestDriveTargetKey"))
                Dim process = engine.GetComputerDataStore(ProcessMetricTemplate.MyGuid)
                ' Process entries are keyed by name and PID, so the path includes the id of the
                ' started process.
                Assert.Equal(sleeper.Id, Om(process, $"Process.sleep.{sleeper.Id}.PID"))
                Assert.Equal("60", Om(process, $"Process.sleep.{sleeper.Id}.CommandArguments"))
            End Using
            ' One pass saves exactly one ping row through the host.
            Assert.Single(host.SavedRows("Ping"))
            Assert.Equal("127.0.0.1", host.SavedRows("Ping")(0)("RemoteAdress"))
        End Sub

        <Fact>
        Public Sub CollectionPassReadsTheDevicesAndSavesEachRecordOnce()
            Dim host As New MetricsEngineHost
            Dim engine = NewEngine(host)
            ' Clearing the computer policies leaves only device collection in this pass.
            host.ComputerPolicies.Clear()
            engine.DoMetricEngineProcessing()

            Dim printer = engine.GetNetworkDataStore(PrinterId, StandardPrinterInkLevels.MyGuid)
            ' Row 1.2 reads 24 percent and is also the lowest of the two rows.
            Assert.Equal(24, Om(printer, "SupplyLevel.1.2.Percent"))
            Assert.Equal(24, Om(printer, "SupplyLevel.LowestPercent"))
            Assert.Equal(True, Om(printer, "SupplyLevel.HasColor"))
            Dim ups = engine.GetNetworkDataStore(UpsId, New StandardUpsInformationTemplate().TemplateGuid)
            Assert.Equal("Smart 1500", Om(ups, "UPSInformation.Model"))
            ' The number 2 set by NewEngine reads back as the text "Normal".
            Assert.Equal("Normal", Om(ups, "UPSInformation.BatteryStatus"))
            Assert.Equal("ups-01", Om(engine.GetNetworkDataStore(UpsId, New SystemInformation().TemplateGuid), "SystemInformation.Name"))
            ' Two supply rows give two saved rows and the UPS information gives one, so each
            ' record is saved once per pass.
            Assert.Equal(2, host.SavedRows("SupplyLevels").Count)
            Assert.Equal({"Smart 1500"}, host.SavedRows("UPSInformation").Select(Function(r) r("Model")))
        End Sub
    End Class

End Namespace
