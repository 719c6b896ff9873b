Imports System.Globalization
Imports VelbeNor.Hosts.Patching
Imports Basics = VelbeNor.SoftwareDefinition.DefinitionBasics

Namespace Patching

    ''' <summary>The rules and branches the patching jobs rest on.</summary>
    Public Class PatchingRuleTests

        <Theory>
        <InlineData("10.0.19045", &H20)>
        <InlineData("6.3.9600", &H10)>
        <InlineData("6.2", &H8)>
        <InlineData("6.1.7601", &H4)>
        <InlineData("6.0", &H2)>
        <InlineData("5.1", &H1)>
        Public Sub OsCheck_EachVersionLandsInItsOwnClass(version As String, classFlag As Integer)
            ' Only the version varies, and each version is expected to set exactly one of six
            ' class bits.
            Dim host As New PatchingHost With {.BitSize = 32, .OperatingSystemVersion = New Version(version)}
            Dim sd As New SoftwareDefinition With {.ApplicableOperatingSystemClasses = classFlag}
            Dim log As New Text.StringBuilder()
            ' With only its own class bit allowed, the check passes and the log ends with the
            ' success line.
            Assert.True(ValidateApplicableOperatingSystems(sd, host, log))
            Assert.EndsWith("Success: All Operating System Requirements have been met." & Environment.NewLine, log.ToString())
            ' &H3F covers all six class bits, so removing this version's bit allows every other
            ' class, and the check must fail.
            sd.ApplicableOperatingSystemClasses = &H3F And Not classFlag
            log.Clear()
            Assert.False(ValidateApplicableOperatingSystems(sd, host, log))
            Assert.Contains("Failure:", log.ToString())
        End Sub

        <Theory>
        <InlineData(32, False, SoftwareDefinition.FLAG_OS_BIT_SIZE_64, 3, "Failure: 32 bit operating systems not allowed")>
        <InlineData(64, False, SoftwareDefinition.FLAG_OS_BIT_SIZE_32, 3, "Failure: 64 bit operating systems not allowed")>
        <InlineData(64, True, 3, SoftwareDefinition.FLAG_OS_TYPE_WORKSTATION, "Failure: Windows servers are not allowed")>
        <InlineData(64, False, 3, SoftwareDefinition.FLAG_OS_TYPE_SERVER, "Failure: Windows workstations are not allowed")>
        Public Sub OsCheck_RefusesBitSizeAndServerOrWorkstation(bits As Integer, server As Boolean, osBits As Integer, osTypes As Integer, failure As String)
            ' The version is fixed so that only bit size and server or workstation decide. In each
            ' row one setting is restricted, and the log must end with that restriction's failure
            ' text.
            Dim host As New PatchingHost With {.BitSize = bits, .IsServer = server, .OperatingSystemVersion = New Version(10, 0)}
            Dim sd As New SoftwareDefinition With {.ApplicableOperatingSystemBits = osBits, .ApplicableOperatingSystemTypes = osTypes}
            Dim log As New Text.StringBuilder()
            Assert.False(ValidateApplicableOperatingSystems(sd, host, log))
            Assert.EndsWith(failure & Environment.NewLine, log.ToString())
        End Sub

        <Theory>
        <InlineData(Basics.AdvancedInstructionTypes.RunBatchFile, "Result of Batch File: hello")>
        <InlineData(Basics.AdvancedInstructionTypes.RunPowershell, "Result of Powershell File: Error: script type PowerShell cannot run on this machine")>
        <InlineData(Basics.AdvancedInstructionTypes.RunPowershellBypass, "Result of Powershell Bypass File: Error: script type PowerShellBypass cannot run on this machine")>
        <InlineData(Basics.AdvancedInstructionTypes.RunVBScript, "Result of VB Script File: Error: script type VisualBasic cannot run on this machine")>
        <InlineData(Basics.AdvancedInstructionTypes.RunRemoteAgentScript, "")>
        Public Sub Instruction_EachTypeGoesToItsScriptRunner(type As Basics.AdvancedInstructionTypes, expected As String)
            ' The same echo text goes to every type. Only the batch runner runs it here, while the
            ' others log that their script type cannot run on this machine.
            Dim instruction As New Basics.AdvancedInstruction With {.InstructionType = type, .InstructionSupport = "echo hello"}
            Dim log As New Text.StringBuilder()
            ' The method returns True even when a runner reports it cannot run its script type;
            ' that failure shows only in the log.
            Assert.True(RunAdvancedInstruction(instruction, New PatchingHost(), Nothing, log, Nothing))
            ' The remote-agent branch runs nothing and writes nothing.
            Assert.Equal(expected, log.ToString().TrimEnd())
        End Sub

        <Fact>
        Public Sub RunStep_StopsAtAFailedDownloadOrAFailedSearch()
            ' "exit 0" as the installer runs without recording any software, so the search after
            ' the install step finds nothing.
            Using f As New InstallFixture("exit 0")
                Dim log As New Text.StringBuilder()
                ' The pre step runs, the install search fails and the post step is skipped, with
                ' the log ending on the failure line.
                Assert.False(RunSoftwareDefinitionBasics(f.Definition.InstallBasics, f.Host, Nothing, log, Nothing, f.Definition.InstallSearchCheck))
                Assert.Contains("Result of Batch File: pre-step", log.ToString())
                Assert.EndsWith("Software installation failed - exiting" & Environment.NewLine, log.ToString())
                Assert.DoesNotContain("post-step", log.ToString())

                ' The source file does not exist, so the download fails before any instruction
                ' runs; no search is passed this time.
                f.Definition.InstallBasics.DownloadFiles(0).DownloadUrl = New Uri(IO.Path.Combine(f.Folder, "missing.sh")).AbsoluteUri
                f.Definition.InstallBasics.DownloadFiles(0).FileLocation = IO.Path.Combine(f.Folder, "other.sh")
                log.Clear()
                Assert.False(RunSoftwareDefinitionBasics(f.Definition.InstallBasics, f.Host, Nothing, log))
                Assert.EndsWith("Failed to get required files - exiting" & Environment.NewLine, log.ToString())
                Assert.DoesNotContain("pre-step", log.ToString())
            End Using
        End Sub

        <Fact>
        Public Sub Search_NotAnyMeetsAndUnknownKeys()
            Dim host As New PatchingHost()
            Dim alpha As New InstalledSoftware With {.DisplayName = "Alpha", .Version = "1.0.0", .InstallLocation = "/opt/a"}
            Dim beta As New InstalledSoftware With {.DisplayName = "Beta", .Version = "2.0.0", .InstallLocation = "/opt/b"}
            Dim list As New List(Of IInstalledSoftware) From {alpha, beta}
            Dim search As New InstallSearch()

            ' On an OR root the name test for "nothing" matches no item, so the result comes from
            ' the NOT node, which excludes names containing "alp" and leaves only Beta. The XML
            ' round trip checks that the NOT node survives.
            search.SetAsOrSearch()
            search.RootNode.AddComparisonNode("software.name", EvvaLinComparer.Comparers.Equals, "nothing")
            search.RootNode.ChildrenNodes.Add(New InstallSearch.AbstractSearchNode With {.NodeType = InstallSearch.SearchType.NotNode})
            search.RootNode.ChildrenNodes(1).AddComparisonNode("software.name", EvvaLinComparer.Comparers.Contains, "alp")
            search.RevertFromXml(search.ConvertToXml())
            Assert.Same(beta, FindSoftwareThatMatchesSearch(list, search, host))

            ' SetAsAndSearch starts the root over, so the earlier children no longer count, as the
            ' later Missing case also shows.
            search.SetAsAndSearch()
            Dim meets = search.RootNode.AddMeetsNode()
            meets.AddComparisonNode("software.installlocation", EvvaLinComparer.Comparers.Equals, "/opt/b")
            ' Both comparisons in the meets node hold for Beta.
            meets.AddComparisonNode("software.version", EvvaLinComparer.Comparers.GreaterThan, "1.5.0")
            Assert.Same(beta, FindSoftwareThatMatchesSearch(list, search, host))
            ' A third child that only Alpha satisfies means no single item meets all three, so
            ' nothing is returned.
            meets.AddComparisonNode("software.name", EvvaLinComparer.Comparers.Equals, "Alpha")
            Assert.Null(FindSoftwareThatMatchesSearch(list, search, host))

            search.SetAsAndSearch()
            ' Neither item has a publisher, so both match Missing, and the first in list order,
            ' Alpha, is returned.
            search.RootNode.AddComparisonNode("software.publisher", EvvaLinComparer.Comparers.Missing, "")
            Assert.Same(alpha, FindSoftwareThatMatchesSearch(list, search, host))
        End Sub

        <Fact>
        Public Sub Records_AreWrittenTheSameUnderAnyCulture()
            ' Saves the thread culture so the Finally block can restore it for later tests.
            Dim saved = Threading.Thread.CurrentThread.CurrentCulture
            Try
                ' Finnish culture uses a comma as the decimal separator and other date and time
                ' separators, so any culture-dependent formatting would change the text checked
                ' below.
                Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("fi-FI")
                Dim stamp = New Date(2020, 12, 31, 13, 2, 3)
                Dim job As New PatchJob(PatchJob.PatchJobType.Manual) With {.StartDate = stamp}
                ' Dates are written as yyyy-MM-dd HH:mm:ss, and an unset finish date comes out as
                ' the minimum date.
                Assert.EndsWith("!2020-12-31 13:02:03!0001-01-01 00:00:00", job.Serialize())
                Dim reboot As New PatchJobReboot(job.PatchJobGUID) With {.ShutdownDate = stamp}
                Assert.Contains("!2020-12-31 13:02:03!", reboot.Serialize())
                Assert.Contains("<c13>7.5</c13>", New InstallSoftwarePolicy With {.CVSS = 7.5}.ConvertToXml())
                Assert.Contains("<CVSS>7.5</CVSS>", New SoftwareDefinition With {.CVSS = 7.5}.ConvertToXml())
                Assert.Contains("<cs>7.5</cs>", MicrosoftBulletinData.StoreInXmlDocument(New List(Of MicrosoftBulletinData) From {
                    New MicrosoftBulletinData With {.OperatingSystem = "x", .CVEScore = 7.5, .LastUpdate = stamp}}, False).OuterXml)

                ' The job is written under Finnish culture and read back under the invariant
                ' culture. The policy is then written invariant and read under Finnish, so parsing
                ' must not depend on culture either way.
                Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
                Assert.Equal(stamp, PatchJob.Deserialize(job.Serialize()).StartDate)
                Dim doc As New XmlDocument()
                doc.LoadXml(New InstallSoftwarePolicy With {.CVSS = 7.5}.ConvertToXml())
                Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("fi-FI")
                Dim policy As New InstallSoftwarePolicy()
                policy.RevertFromXmlNode(doc.DocumentElement)
                Assert.Equal(7.5, policy.CVSS)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = saved
            End Try
        End Sub

        <Fact>
        Public Sub SuperVersion_MalformedTextIsRefused()
            ' Text without digits, a letter prefix, a non-numeric part and a part too large for
            ' the number type all throw.
            For Each version In {"beta", "v2", "1.x", "99999999999.1"}
                ' Assert.Throws requires the exact type, so these inputs throw a plain Exception
                ' carrying this message.
                Dim ex = Assert.Throws(Of Exception)(Function() New SuperVersion(version))
                Assert.Equal("Error - Version must be in format a, a.b, a.b.c, etc...", ex.Message)
            Next
        End Sub

    End Class

End Namespace
