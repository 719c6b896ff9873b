Imports System.IO
Imports VelbeNor.Hosts

' One test per job of the script engine: build and pack, run, save and restore. The LT_Scripts
' job is in ScriptDatabaseTests.
Public Class ScriptJobTests

    <Fact>
    Public Sub BuildPackAndUnpack()
        ' The Else step's trailing 1 is the Continue flag, which reads back as ContinueOnFailure.
        Dim ps = NewScript(42, S(IfStep, 1), S(ThenStep, 29, "hello"), S(ElseStep, 29, "bye", "", "", "", "", 1))
        ps.LicenseType = PackedScript.LicenseTypes.TrialByCounter
        ps.LicenseRunCounter = 3
        ps.ScriptGlobals = "g=1"
        ps.IsOfflineScript = True

        Dim back As New PackedScript()
        back.RevertFromXmlString(ps.ConvertToXml())
        Assert.Equal("Script 42", back.ScriptName)
        ' One ScriptGuid unpacks into both the internal guid and the license guid.
        Assert.Equal(ps.ScriptGuid, back.InternalScriptGuid)
        Assert.Equal(ps.ScriptGuid, back.LicenseScriptGuid)
        Assert.Equal(ps.LicenseType, back.LicenseType)
        Assert.Equal(3L, back.LicenseRunCounter)
        Assert.True(back.IsOfflineScript)
        Assert.Equal("g=1", back.ScriptGlobals)
        Assert.Equal("hello", back.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection)(0).ParamOne)
        Assert.True(back.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ElseSection)(0).ContinueOnFailure)

        ' A licensed script's blob is gzipped, then encrypted with the key made from the CdKey.
        ps.CdKey = "ABCDE-12345"
        Dim blob = ps.BuildLtScriptsStepsColumn()
        ' Once a licensed script has a CdKey, its steps column no longer starts with "<", so it is
        ' not plain XML.
        Assert.False(blob.StartsWith("<"))
        Dim reader As New PackedScript With {.CdKey = "ABCDE-12345"}
        Assert.StartsWith("<ScriptData>", reader.RevertScriptEncodedColumn(blob))
        Assert.False(reader.IsEditable)
        ' Without the CdKey the column reverts to an empty string rather than throwing.
        Assert.Equal("", New PackedScript().RevertScriptEncodedColumn(blob))
    End Sub

    <Fact>
    Public Sub RunEveryStepFunction()
        ' The steps run in this order: log, multiply into prod, regex into digits, reverse into
        ' rev, an 8-character password, jump on prod to a label written in another case, call and
        ' return from :sub, a match on rev that jumps to :m1, then 21 and 257, and a jump to :end
        ' where 215 ends the script.
        Dim ps = NewScript(1,
            S(IfStep, 5, "x", "2", "5"),
            S(ThenStep, 29, "start @x@"),
            S(ThenStep, 101, "@x@", "2", "3", "prod"),
            S(ThenStep, 102, "abc123", "(\d+)", "digits"),
            S(ThenStep, 171, "5", "abc", "", "", "rev"),
            S(ThenStep, 231, "8", "8"),
            S(ThenStep, 70, "prod", "6", "10", ":big"),
            S(ThenStep, 29, "skipped"),
            S(ThenStep, 139, ":BIG"),
            S(ThenStep, 238, ":sub"),
            S(ThenStep, 184, "@rev@", "(cba,:m1)(:Default)"),
            S(ThenStep, 29, "skipped"),
            S(ThenStep, 139, ":m1"),
            S(ThenStep, 21, "1"),
            S(ThenStep, 257, "1"),
            S(ThenStep, 129, ":end"),
            S(ThenStep, 139, ":sub"),
            S(ThenStep, 29, "in sub"),
            S(ThenStep, 239),
            S(ThenStep, 139, ":end"),
            S(ThenStep, 215),
            S(ElseStep, 29, "else"))
        ' @scriptengineenablelogger@ is set, and the log then holds the F171 parameter description
        ' checked below.
        Dim si = Run(ps, New Dictionary(Of String, String) From {{"@x@", "5"}, {"@scriptengineenablelogger@", "True"}})

        ' Every earlier step succeeds, so the failed state and the "False" finish status come from
        ' the 215 step at :end.
        Assert.Equal(ScriptInstance.ScriptStates.FinishedFailed, si.CurrentScriptState)
        Assert.Equal("False", Var(si, "@finishstatus@"))
        Assert.Contains("start 5", si.ScriptLog)
        Assert.Contains("in sub", si.ScriptLog)
        ' Neither skipped step logs, so the jump to :BIG matched the label :big and the match
        ' jumped to :m1.
        Assert.DoesNotContain("skipped", si.ScriptLog)
        Assert.DoesNotContain("else", si.ScriptLog)
        Assert.Contains("F171 Operator (P1): 5   ValueOne (P2): abc", si.ScriptLog)
        Assert.Equal("15", Var(si, "@prod@"))
        Assert.Equal("15", Var(si, "%mathresult%"))
        Assert.Equal("123", Var(si, "@digits@"))
        Assert.Equal("cba", Var(si, "@rev@"))
        Assert.Equal(8, Var(si, "%randompassword%").Length)
        ' The name is written without a closing %, and it is also found in the last snapshot text.
        Assert.Equal("1", Var(si, "%scriptresumestate"))
        Assert.Contains("%scriptresumestate", si.LastSnaphost)
    End Sub

    <Fact>
    Public Sub ShutdownArchiveAndResume()
        Dim ps = NewScript(3, S(IfStep, 1), S(ThenStep, 29, "before"), S(ThenStep, 21, "3"), S(ThenStep, 29, "after @x@"))
        Dim unit As ScriptProcessingUnit = Nothing
        Dim si = Start(New ScriptHost(), ps, unit, New Dictionary(Of String, String) From {{"@x@", "7"}})
        Dim recorder As New ScriptTimeRecorder("T1", 2, "Subject", "Category", "Requestor")
        recorder.TimeRecords.Add(New ScriptTimeRecord("Fix", "15", "Work", "Owner"))
        si.TimeRecorder = recorder
        ' The shutdown is sent only once the instance is StillProcessing, so the script freezes
        ' after "before" and before "after".
        Assert.True(WaitFor(Function() si.CurrentScriptState = ScriptInstance.ScriptStates.StillProcessing))
        unit.TellInstancesToShutdown()
        Assert.True(WaitFor(Function() si.CurrentScriptState = ScriptInstance.ScriptStates.FrozenUntilRestart))
        unit.ArchiveInstancesToDisk()
        unit.ResetKeepRunningFlag()

        ' ArchiveInstancesToDisk writes each frozen instance to the temp folder, in a file named
        ' by its ScriptTheadId.
        Dim file = Path.Combine(Path.GetTempPath(), String.Format("ScriptInstance_{0}.xml", si.ScriptTheadId))
        Dim restored As New ScriptInstance(IO.File.ReadAllText(file))
        IO.File.Delete(file)
        ' The resume count is already 1 in the archived file, and the attached time recorder with
        ' its records comes back with it.
        Assert.Equal("1", Var(restored, "%scriptresumecount%"))
        Assert.Equal("Subject", restored.TimeRecorder.Subject)
        Assert.Equal("Owner", restored.TimeRecorder.TimeRecords(0).Owner)

        Dim unit2 As New ScriptProcessingUnit(New ScriptHost())
        ' A fresh process counts ids from the start again, so the saved id can be the next one it
        ' hands out. A new script started beside the restored one must not take it.
        restored.ScriptTheadId = unit2.CreateRunningScript(NewScript(4, S(IfStep, 1))).ScriptTheadId + 1
        unit2.AddScriptInstance(restored)
        Dim fresh = unit2.CreateRunningScript(NewScript(5, S(IfStep, 1)))
        Assert.NotEqual(restored.ScriptTheadId, fresh.ScriptTheadId)
        Assert.True(WaitFor(Function() restored.IsFinished))
        unit2.ResetKeepRunningFlag()
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, restored.CurrentScriptState)
        Assert.Contains("--- RESUMING SCRIPT ---", restored.ScriptLog)
        Assert.Contains("after 7", restored.ScriptLog)
        ' Splitting on "before" and skipping the first piece leaves one piece per occurrence, so
        ' "before" logged once shows the resumed script did not rerun steps that had already
        ' finished.
        Assert.Single(restored.ScriptLog.Split({"before"}, StringSplitOptions.None).Skip(1))
    End Sub

    <Fact>
    Public Sub ConvertFromTheOldScriptTables()
        Dim scripts As New DataTable()
        ' Columns.Add with only a name makes string columns, so every value is stored as text.
        For Each col In {"ScriptId", "FolderId", "Name", "EditPermission", "Permission", "Notes", "ComputerScript", "LocationScript", "MaintenanceScript",
                         "FunctionScript", "SystemScript", "ExtraDataFields", "Parameters", "Globals", "Version", "GUID", "Public"}
            scripts.Columns.Add(col)
        Next
        Dim guid = System.Guid.NewGuid().ToString()
        ' In the same order as the column names: ComputerScript 1, SystemScript 1 and Public 1 are
        ' set, LocationScript is 0, and the name carries trailing asterisks.
        Dim row = scripts.Rows.Add(12, 3, "Cleanup**", "e", "v", "notes", 1, 0, 0, 0, 1, "x", "p=1", "g=2", 4, guid, 1)
        Dim steps As New DataSet()
        Dim stepTable = steps.Tables.Add()
        For Each col In {"Action", "FunctionId", "Param1", "Param2", "Param3", "Param4", "Param5", "Sort", "Continue", "OSLimit"}
            stepTable.Columns.Add(col)
        Next
        stepTable.Rows.Add(IfStep, 1, "", "", "", "", "", 1, 0, 0)
        stepTable.Rows.Add(ThenStep, 29, "old step", "", "", "", "", 2, 1, 14)

        Dim ps As New PackedScript()
        Assert.True(ps.CreatePackedScriptFromOldData(row, steps, True))
        ' A converted script gets ScriptId -1, and the trailing asterisks are gone from its name.
        Assert.Equal(-1, ps.ScriptId)
        Assert.Equal({"Cleanup", "notes", "p=1", "g=2", guid, guid}, {ps.ScriptName, ps.ScriptNotes, ps.ScriptParamters, ps.ScriptGlobals, ps.ScriptGuid, ps.InternalScriptGuid})
        Assert.Equal({True, True, True, True, False}, {ps.IsOfflineScript, ps.IsSystemScript, ps.IsPublicScript, ps.IsComputerScript, ps.IsLocationScript})
        Assert.Equal(4, ps.ScriptVersion)
        Dim stp = ps.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection).Single()
        Assert.Equal("old step", stp.ParamOne)
        Assert.Equal(14, stp.OsLimit)
        Assert.True(stp.ContinueOnFailure)
        ' Run passes no computer id, so the step runs despite its OsLimit of 14.
        Assert.Contains("old step", Run(ps).ScriptLog)
    End Sub

    <Fact>
    Public Sub XmlExportWritesTheLtScriptsColumns()
        Dim ps = NewScript(5, S(IfStep, 1), S(ThenStep, 29, "exported"))
        ps.IsComputerScript = True
        ps.ScriptNotes = "n"
        Dim text As New Text.StringBuilder()
        Using xw = XmlWriter.Create(text)
            ps.GetXMLExport(xw)
        End Using
        ' The export writes one Table element with one child element per LT_Scripts column.
        Dim table = XDocument.Parse(text.ToString()).Root.Element("Table")
        Assert.Equal({"5", "Script 5", "n", "1", "0", ps.ScriptGuid}, {"ScriptId", "ScriptName", "ScriptNotes", "ComputerScript", "LocationScript", "ScriptGuid"}.Select(Function(n) table.Element(n).Value))
        ' The script is unlicensed, so a PackedScript with no CdKey can read back the ScriptData
        ' column.
        Assert.Contains("<Param1>exported</Param1>", New PackedScript().RevertScriptEncodedColumn(table.Element("ScriptData").Value))
    End Sub

    <Fact>
    Public Sub CreateRunningScriptThenCollectTheFinishedOnes()
        Dim unit As New ScriptProcessingUnit(New ScriptHost())
        Dim si = unit.CreateRunningScript(NewScript(6, S(IfStep, 1), S(ThenStep, 29, "ran")))
        Dim finished As New List(Of ScriptInstance)
        Assert.True(WaitFor(Function()
                                ' Each call removes what it returns, so the results are gathered
                                ' across polls and the final call comes back empty.
                                finished.AddRange(unit.GetAndRemoveFinishedInstances())
                                Return finished.Count > 0
                            End Function))
        unit.ResetKeepRunningFlag()
        Assert.Same(si, finished.Single())
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, si.CurrentScriptState)
        Assert.Contains("ran", si.ScriptLog)
        ' A collected instance no longer points to its unit.
        Assert.Null(si.ProcessingUnit)
        Assert.Empty(unit.GetAndRemoveFinishedInstances())
    End Sub

End Class
