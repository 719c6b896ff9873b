Imports System.IO
Imports System.Security.Cryptography
Imports VelbeNor.Hosts
Imports VelbeNor.Hosts.Patching

Namespace Patching

    ''' <summary>One test for each patching job, through the library's own entry points.</summary>
    Public Class PatchingJobTests

        <Fact>
        Public Sub PatchJobRecords_RoundTripTheirLinesWithDurationsAndTexts()
            ' The job type, policy type and operation type are chosen so that each display text
            ' below has a known value.
            Dim job As New PatchJob(PatchJob.PatchJobType.DaytimePatching, PatchJob.PatchJobPolicyType.ThirdParty) With {
                .OperationType = PatchJob.PatchJobOperationType.Both, .InstallHasRun = True, .Aborted = True}
            ' StartActionTime and StopActionTime measure the time between them. The 30 ms sleep
            ' keeps the measured time above the 25 ms floor asserted later, with room for a coarse
            ' timer.
            job.StartActionTime()
            Threading.Thread.Sleep(30)
            job.StopActionTime()
            job.CloseJob()
            ' Start and finish are overwritten after CloseJob so the duration comes from fixed
            ' values rather than the clock: one day, one hour, one minute and one second apart.
            job.StartDate = New Date(2020, 12, 31, 13, 2, 3)
            job.FinishDate = job.StartDate.Add(New TimeSpan(1, 1, 1, 1))
            Dim line = job.Serialize()
            Dim back = PatchJob.Deserialize(line)
            ' Serialize joins the fields with "!". A job record has 14 fields, so adding a field
            ' changes this count and Deserialize must follow.
            Assert.Equal(14, line.Split("!"c).Length)
            Assert.Equal(job.PatchJobGUID, back.PatchJobGUID)
            Assert.InRange(back.ActionTime, 25, 10000)
            ' After the round trip the job must read as closed with its install run, and as
            ' neither aborted nor executing.
            Assert.True(back.Closed AndAlso back.InstallHasRun AndAlso Not back.Aborted AndAlso Not back.Executing)
            ' For a span of one of each unit, FormatDuration writes every unit in the singular.
            Assert.Equal("1 day 1 hour 1 minute 1 second", back.FormatDuration(back.GetJobDuration()))
            Assert.Equal({"Policy (Daytime Patching)", "Install/Uninstall", "Third Party"},
                         {back.GetPatchJobTypeDisplayText(), back.GetOperationTypeDisplayText(), back.GetPatchJobPolicyTypeDisplayText()})

            ' A negative HResult checks that the sign survives the text round trip. Type is
            ' compared as the text "1" for the Microsoft patch type.
            Dim patch = PatchJobPatch.Deserialize(New PatchJobPatch(job.PatchJobGUID, "KB123", 1, 2, -2147024891, PatchJobPatch.PatchType.Microsoft).Serialize())
            Assert.Equal({"KB123", "1", "2", "-2147024891", "1"}, {patch.PatchId, patch.Operation.ToString(), patch.ResultCode.ToString(), patch.HResult.ToString(), patch.Type.ToString()})

            ' The reboot record carries the job's GUID and a boot-up time equal to the job's
            ' finish.
            Dim reboot As New PatchJobReboot(job.PatchJobGUID) With {.RebootAction = 2, .RebootMode = 3, .PreRebootScript = "pre", .Delayed = True, .BootUpDate = job.FinishDate}
            Dim r = PatchJobReboot.Deserialize(reboot.Serialize())
            ' Reboot records have 13 "!"-separated fields.
            Assert.Equal(13, reboot.Serialize().Split("!"c).Length)
            Assert.Equal(job.FinishDate, r.BootUpDate)
            Assert.True(r.Delayed AndAlso Not r.Aborted)
            ' GetRebootAction and GetRebootMode turn the stored numbers into display text, and
            ' action 2 with mode 3 gives the texts asserted here.
            Assert.Equal("Scheduled / Ask then Allow", GetRebootAction(r.RebootAction) & " / " & GetRebootMode(r.RebootMode))
        End Sub

        <Fact>
        Public Sub Policies_SurviveTheXmlRoundTripAndTheWindowEndsAfterTheDuration()
            ' The message contains "<", ">" and "&", so the XML round trip must escape and then
            ' restore them.
            Dim reboot As New RebootPolicy With {.RebootMode = 2, .RebootAction = 3, .Day = 4, .StartTime = 30, .Duration = 2, .LastDay = True,
                .RebootMessage = "Restart <soon> & save", .BeforeScript = "b", .WorkstationSuppressedOptions = 5}
            Dim doc As New XmlDocument()
            ' ConvertToXml returns text, so it is loaded into a document because
            ' RevertFromXmlDocument reads an element.
            doc.LoadXml(reboot.ConvertToXml())
            Dim rebootBack As New RebootPolicy()
            rebootBack.RevertFromXmlDocument(doc.DocumentElement)
            ' This equality passes between two instances only if RebootPolicy compares its fields.
            ' Twenty-six child elements are written, so adding a field changes that count.
            Assert.Equal(reboot, rebootBack)
            Assert.Equal(26, doc.DocumentElement.ChildNodes.Count)

            Dim install As New InstallSoftwarePolicy With {.UpdateMode = 1, .CVSS = 7.5, .IsThirdParty = True, .DaysAfter = 3,
                .InDaytimePatching = True, .SoftwareUpdateMessage = "m", .QualityUpdatesDelay = 9}
            ' The same document object is reused, and LoadXml replaces its previous contents.
            doc.LoadXml(install.ConvertToXml())
            Dim installBack As New InstallSoftwarePolicy()
            installBack.RevertFromXmlNode(doc.DocumentElement)
            Assert.Equal(install, installBack)
            Assert.True(installBack.InDaytimePatching)
            ' Changing one flag must break equality, which shows that InDaytimePatching takes part
            ' in the comparison.
            installBack.InDaytimePatching = False
            Assert.NotEqual(install, installBack)

            ' Only the start is set, and the end is read from NextWindowEndTime; the expected end
            ' is ninety minutes after the start.
            reboot.NextWindowStartTime = New Date(2021, 3, 1, 9, 0, 0)
            Assert.Equal(New Date(2021, 3, 1, 10, 30, 0), reboot.NextWindowEndTime)
        End Sub

        <Fact>
        Public Sub SuperVersion_ParsesAndOrdersVersions()
            ' The version is picked out of the surrounding words, and ToString gives only the
            ' numeric parts.
            Dim parsed As New SuperVersion("App 1.2.3 beta")
            Assert.Equal("1.2.3", parsed.ToString())
            Assert.True(parsed = New SuperVersion(1, 2, 3, 0))
            ' Parts compare as numbers, so 10 in the second place outranks 9 even with a third
            ' part present.
            Assert.True(New SuperVersion("1.10") > New SuperVersion("1.9.9"))
            ' A two-part Version and the text "6.1" compare equal, and the standardized string
            ' keeps two parts.
            Assert.True(New SuperVersion(New Version(6, 1)) = New SuperVersion("6.1"))
            Assert.Equal("6.1", New SuperVersion(New Version(6, 1)).ToStandardizedString())
            ' Sorting uses the type's own ordering. ToString keeps the number of parts given, so
            ' SuperVersion(1, 0) prints "1.0".
            Dim sorted = {New SuperVersion("2"), New SuperVersion("1.0.5"), New SuperVersion(1, 0)}.OrderBy(Function(v) v).Select(Function(v) v.ToString())
            Assert.Equal({"1.0", "1.0.5", "2"}, sorted)
        End Sub

        <Fact>
        Public Sub InstallSearch_RoundTripsAndFindsTheHostsSoftware()
            ' The two installs share a name and differ only by version and location, and only one
            ' of them should match.
            Dim host As New PatchingHost()
            host.InstalledSoftware.Add(New InstalledSoftware With {.DisplayName = "Demo App", .Version = "1.4.0", .InstallLocation = "/opt/old"})
            host.InstalledSoftware.Add(New InstalledSoftware With {.DisplayName = "Demo App", .Version = "2.1.0", .InstallLocation = "/opt/demo"})
            Dim search As New InstallSearch()
            ' The root is an AND: the name equals "demo app" and an OR of version at least 2.0.0
            ' or a location containing "/usr/". The 1.4.0 install at /opt/old fails both OR
            ' branches, while 2.1.0 passes the version branch.
            search.SetAsAndSearch()
            search.RootNode.AddComparisonNode("software.name", EvvaLinComparer.Comparers.Equals, "demo app")
            Dim either = search.RootNode.AddOrNode()
            either.AddComparisonNode("software.version", EvvaLinComparer.Comparers.GreaterThanOrEqual, "2.0.0")
            either.AddComparisonNode("software.installlocation", EvvaLinComparer.Comparers.Contains, "/usr/")

            Dim back As New InstallSearch()
            ' RevertFromXml returns True on success, and writing the reloaded search must give
            ' identical XML.
            Assert.True(back.RevertFromXml(search.ConvertToXml()))
            Assert.Equal(search.ConvertToXml(), back.ConvertToXml())
            ' The clone, not the original, is evaluated, so Clone must copy the whole node tree.
            Dim copy = DirectCast(back.Clone(), InstallSearch)
            Assert.Equal("/opt/demo", FindSoftwareThatMatchesSearch(host.GetInstalledSoftware(), copy, host).InstallLocation)
        End Sub

        <Fact>
        Public Sub SoftwareDefinition_RoundTripsWithEncryptedBasics()
            ' UpgradeBasics starts as a new object, and Reset is called before its command is set.
            Dim sd = NewDefinition("/bin/sh", "install.sh --quiet")
            sd.UpgradeBasics = New SoftwareDefinition.DefinitionBasics()
            sd.UpgradeBasics.Reset()
            sd.UpgradeBasics.ExecutionCommand = "update.sh"
            sd.CVSS = 9.3
            Dim xml = sd.ConvertToXml()
            ' The install basics are stored encrypted under InstallBasicsEnc, so the plain
            ' parameter text must not appear in the XML.
            Assert.DoesNotContain("install.sh", xml)
            Assert.Contains("<InstallBasicsEnc>", xml)

            Dim doc As New XmlDocument()
            doc.LoadXml(xml)
            Dim back As New SoftwareDefinition()
            ' This overload takes the whole document, unlike RebootPolicy's, which takes the root
            ' element.
            back.RevertFromXmlDocument(doc)
            Assert.Equal("install.sh --quiet", back.InstallBasics.ExecutionParameters)
            Assert.Equal("update.sh", back.UpgradeBasics.ExecutionCommand)
            Assert.Equal(SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunBatchFile, back.InstallBasics.PreInstruction.InstructionType)
            Assert.Equal("setup", back.InstallBasics.DownloadFiles(0).AliasName)
            Assert.Equal({sd.DefinitionGuid.ToString(), "9.3", "Demo App", "QA Only"},
                         {back.DefinitionGuid.ToString(), back.CVSS.ToString(Globalization.CultureInfo.InvariantCulture), back.DefinitionName, SoftwareDefinition.DescribeType(back.DefinitionReadiness)})
            ' BuildHashIdentifier must stay the same across the round trip, because the signature
            ' in the next test is computed over its bytes.
            Assert.Equal(sd.BuildHashIdentifier(), back.BuildHashIdentifier())
            ' Clone followed by ConvertToXml must reproduce the original XML exactly.
            Assert.Equal(sd.ConvertToXml(), DirectCast(back.Clone(), SoftwareDefinition).ConvertToXml())
        End Sub

        <Fact>
        Public Sub SoftwareDefinition_NotSignedByTheMakerIsRefused()
            Dim sd = NewDefinition("/bin/true", "")
            ' Signs the ASCII bytes of BuildHashIdentifier with SHA-1 under a fresh 2048-bit key
            ' pair and stores the base64 signature in CatalogValidation.
            Dim hashBytes = Text.Encoding.ASCII.GetBytes(sd.BuildHashIdentifier())
            Using otherKey As New RSACryptoServiceProvider(2048)
                sd.CatalogValidation = Convert.ToBase64String(otherKey.SignData(hashBytes, New SHA1CryptoServiceProvider()))
                ' A well-formed signature over the right digest, made with a key that is not the maker's.
                Assert.True(otherKey.VerifyData(hashBytes, New SHA1CryptoServiceProvider(), Convert.FromBase64String(sd.CatalogValidation)))
            End Using
            ' The signature verifies under its own key, yet VerifyLegitimateDefinition returns
            ' False, so the check verifies against a different key.
            Assert.False(sd.VerifyLegitimateDefinition())
            ' With no signature at all the check throws, as its summary says, rather than passing.
            Assert.Throws(Of ArgumentNullException)(Function() New SoftwareDefinition().VerifyLegitimateDefinition())
        End Sub

        <Fact>
        Public Sub RunStep_DownloadsRunsAndConfirmsTheInstall()
            Using f As New InstallFixture()
                Dim log As New Text.StringBuilder()
                ' No script host is passed because the pre and post steps here are batch files;
                ' the search check runs after the install.
                Dim ok = RunSoftwareDefinitionBasics(f.Definition.InstallBasics, f.Host, Nothing, log, searchToRun:=f.Definition.InstallSearchCheck)
                Dim text = log.ToString()
                Assert.True(ok, text)
                Assert.Contains("Result of Batch File: pre-step" & Environment.NewLine, text)
                Assert.Contains("Result of Batch File: post-step", text)
                ' The %setup% alias in the parameters is replaced by the downloaded file's
                ' location, which lies under the temp folder.
                Assert.Contains("   Args: " & Path.GetTempPath(), text)
                ' After the run the host lists exactly one entry, the line the installer appended.
                Assert.Equal("/opt/demo", f.Host.GetInstalledSoftware().Single().InstallLocation)
            End Using
        End Sub

        <Fact>
        Public Sub RunStep_PostInstructionRunsACustomScript()
            Using f As New InstallFixture()
                ' Builds a packed script with an initial check and one then-step whose text uses a
                ' built-in variable and a caller variable.
                Dim ps As New PackedScript With {.ScriptId = 77, .ScriptName = "After install"}
                ps.InitializeScriptDataSet()
                ps.ModifyScriptGuid(Guid.NewGuid().ToString())
                ps.AddScriptStep(PackedScript.FunctionTypes.InitialCheck, 1, "", "", "", "", "", 0, 0, 0)
                ' %installedsoftwarelocation% is filled with the install location the search
                ' found, and @who@ comes from the variables dictionary passed in.
                ps.AddScriptStep(PackedScript.FunctionTypes.ThenSection, 29, "Installed at %installedsoftwarelocation% for @who@", "", "", "", "", 0, 0, 0)
                f.Definition.InstallBasics.PostInstruction.InstructionType = SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunCustomScript
                f.Definition.InstallBasics.PostInstruction.InstructionSupport = ps.ConvertToXml()
                Dim log As New Text.StringBuilder()
                Dim vars As New Dictionary(Of String, String) From {{"@who@", "patching"}}
                ' A ScriptHost must be passed here because the post instruction is a custom
                ' script.
                Assert.True(RunSoftwareDefinitionBasics(f.Definition.InstallBasics, f.Host, New ScriptHost(), log, vars, f.Definition.InstallSearchCheck), log.ToString())
                Assert.Contains("Installed at /opt/demo for patching", log.ToString())
            End Using
        End Sub

        <Fact>
        Public Sub BulletinExport_WritesOneElementPerMappedSystem()
            Dim bulletin As New MicrosoftBulletinData With {.BulletinKB = "KB1", .OperatingSystem = "Windows Server 2012", .BulletinId = "MS15-001",
                .CVEScore = 7.2, .FoundCve = True, .LastUpdate = New Date(2015, 1, 13, 0, 0, 0, DateTimeKind.Utc)}
            ' This operating system has no mapping, so the default export leaves it out.
            Dim unmapped As New MicrosoftBulletinData With {.BulletinKB = "KB2", .OperatingSystem = "Plan 9", .LastUpdate = bulletin.LastUpdate}
            ' With the default arguments only mapped systems are written, and one source system
            ' may map to several names; here one bulletin gives two elements.
            Dim doc = MicrosoftBulletinData.StoreInXmlDocument(New List(Of MicrosoftBulletinData) From {bulletin, unmapped})
            Dim rows = doc.DocumentElement.SelectNodes("mbd")
            Assert.Equal(2, rows.Count)
            Assert.Equal({"Windows Server 2012 x64", "Windows Hyper-V Server 2012 x64"}, {rows(0)("os").InnerText, rows(1)("os").InnerText})
            ' Each element repeats the bulletin's KB, id and score, writes FoundCve True as "1",
            ' and writes LastUpdate as its UTC file time.
            Assert.Equal({"KB1", "MS15-001", "7.2", "1", bulletin.LastUpdate.ToFileTimeUtc().ToString()},
                         {rows(1)("kb").InnerText, rows(1)("bi").InnerText, rows(1)("cs").InnerText, rows(1)("fc").InnerText, rows(1)("lu").InnerText})
            ' The export does not fill EvvaLinOperatingSystem on the source object.
            Assert.Null(bulletin.EvvaLinOperatingSystem)
            ' Passing False writes each bulletin once with its operating system text as given,
            ' mapped or not.
            Dim all = MicrosoftBulletinData.StoreInXmlDocument(New List(Of MicrosoftBulletinData) From {bulletin, unmapped}, False)
            Assert.Equal("Windows Server 2012|Plan 9", String.Join("|", all.SelectNodes("/BulletinData/mbd/os").Cast(Of XmlNode)().Select(Function(n) n.InnerText)))
        End Sub

        ''' <summary>A definition with a download (alias "setup"), a command, batch pre/post steps and a name search.</summary>
        Friend Shared Function NewDefinition(command As String, parameters As String) As SoftwareDefinition
            ' QA-only readiness reads back as "QA Only" through DescribeType. The download URL
            ' points nowhere, and InstallFixture replaces it when a real download is needed.
            Dim sd As New SoftwareDefinition With {.DefinitionName = "Demo App", .DefinitionReadiness = SoftwareDefinition.DEFINITION_TYPE_QA_ONLY}
            With sd.InstallBasics
                .DownloadFiles.Add(New SoftwareDefinition.DefinitionBasics.DownloadFileInformation With {
                    .DownloadUrl = "file:///nowhere/setup.sh", .FileLocation = "%TEMP%/setup.sh", .MD5Validation = "", .AliasName = "setup"})
                .ExecutionCommand = command
                .ExecutionParameters = parameters
                .PreInstruction.InstructionType = SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunBatchFile
                .PreInstruction.InstructionSupport = "echo pre-step"
                .PostInstruction.InstructionType = SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes.RunBatchFile
                .PostInstruction.InstructionSupport = "echo post-step"
            End With
            ' The install check looks for software named "Demo App", the name the fixture's
            ' installer records.
            sd.InstallSearchCheck.RootNode.AddComparisonNode("software.name", EvvaLinComparer.Comparers.Equals, "Demo App")
            Return sd
        End Function

    End Class

    ''' <summary>
    ''' A folder with an installer script reachable by a file: URL; the script records "Demo App"
    ''' in the host's software list file when it runs.
    ''' </summary>
    Friend NotInheritable Class InstallFixture
        Implements IDisposable

        ''' <summary>
        ''' Each fixture gets a fresh folder under the temp path, so tests share no files.
        ''' </summary>
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "velbenor-patch-" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Host As New PatchingHost()
        Public ReadOnly Definition As SoftwareDefinition

        ''' <summary>
        ''' By default the installer appends one tab-separated line of name, version and location to
        ''' the file given as its first argument.
        ''' </summary>
        Public Sub New(Optional installerText As String = "printf 'Demo App\t2.1.0\t/opt/demo\n' >> ""$1""")
            Directory.CreateDirectory(Folder)
            Dim installer = Path.Combine(Folder, "source.sh")
            File.WriteAllText(installer, installerText)
            ' The host reads installed software from this file, and the installer appends to it.
            Host.SoftwareListFile = Path.Combine(Folder, "software.txt")
            ' /bin/sh runs the downloaded installer through %setup%, with the list file as its
            ' argument.
            Definition = PatchingJobTests.NewDefinition("/bin/sh", "%setup% " & Host.SoftwareListFile)
            ' A file: URI lets the download step copy the installer out of the folder.
            Definition.InstallBasics.DownloadFiles(0).DownloadUrl = New Uri(installer).AbsoluteUri
            ' The download lands inside this fixture's folder under the temp path, so Dispose
            ' removes it too.
            Definition.InstallBasics.DownloadFiles(0).FileLocation = "%TEMP%/" & Path.GetFileName(Folder) & "/setup.sh"
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Deletes the folder recursively, taking the installer, the list file and the
            ' downloaded copy with it.
            Directory.Delete(Folder, True)
        End Sub
    End Class

End Namespace
