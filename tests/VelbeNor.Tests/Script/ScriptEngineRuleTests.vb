Imports VelbeNor.Hosts

' The rules the script jobs rest on: section choice, jumps, failures, subscripts, variables,
' control of the unit, packing and step texts.
Public Class ScriptEngineRuleTests

    <Fact>
    Public Sub CheckChoosesThenOrElse()
        ' The same check passes with x=5 in RunEveryStepFunction, so 6 is a value that sends the
        ' script to its Else section.
        Dim ps = NewScript(1, S(IfStep, 5, "x", "2", "5"), S(ThenStep, 29, "then"), S(ElseStep, 29, "else"))
        Dim si = Run(ps, New Dictionary(Of String, String) From {{"@x@", "6"}})
        Assert.Contains("else", si.ScriptLog)
        Assert.DoesNotContain("then", si.ScriptLog)
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, si.CurrentScriptState)

        ' Without a check step the Then section runs, as after If True.
        si = Run(NewScript(2, S(ThenStep, 29, "then"), S(ElseStep, 29, "else")))
        Assert.Contains("then", si.ScriptLog)
        Assert.DoesNotContain("else", si.ScriptLog)
    End Sub

    <Fact>
    Public Sub JumpsByLabelOffsetAndEnd()
        ' With n=0 the step after the label adds to n and the 70 step jumps back by -3 while its
        ' comparison holds; the log holding n=3 and not n=1 shows the loop ran until n reached 3.
        ' Then 129 "1" skips one step and 129 "0" ends the script, still as succeeded.
        Dim ps = NewScript(1, S(IfStep, 1),
            S(ThenStep, 139, ":loop"),
            S(ThenStep, 101, "@n@", "0", "1", "n"),
            S(ThenStep, 70, "n", "4", "3", "-3"),
            S(ThenStep, 129, "1"),
            S(ThenStep, 29, "skipped"),
            S(ThenStep, 29, "n=@n@"),
            S(ThenStep, 129, "0"),
            S(ThenStep, 29, "after end"))
        Dim si = Run(ps, New Dictionary(Of String, String) From {{"@n@", "0"}})
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, si.CurrentScriptState)
        Assert.Contains("n=3", si.ScriptLog)
        Assert.DoesNotContain("n=1", si.ScriptLog)
        Assert.DoesNotContain("skipped", si.ScriptLog)
        Assert.DoesNotContain("after end", si.ScriptLog)
    End Sub

    <Fact>
    Public Sub StepsRunOnlyOnTheirOperatingSystem()
        Dim ps = NewScript(1, S(IfStep, 1), S(ThenStep, 29, "on-any"))
        For Each limit In {14, 28, 8}
            ps.AddScriptStep(ThenStep, 29, "on-" & limit, "", "", "", "", 0, 0, limit)
        Next
        Dim unit As ScriptProcessingUnit = Nothing
        ' Giving a computer id and a TargetOs makes the OsLimit values matter; the assertion shows
        ' that under this OS the limits 28 and 8 run while 14 does not.
        Dim si = Start(New ScriptHost(), ps, unit, New Dictionary(Of String, String) From {{"@computerid@", "12"}}, Sub(x) x.TargetOs = "Microsoft Windows 10 Pro x64")
        Assert.True(WaitFor(Function() si.IsFinished))
        unit.ResetKeepRunningFlag()
        ' Where keeps the order of the candidate array, so the expected array has to list the
        ' texts in that same order.
        Assert.Equal({"on-any", "on-28", "on-8"}, {"on-any", "on-14", "on-28", "on-8"}.Where(Function(t) si.ScriptLog.Contains(t)))

        ' Without a computer id the script is not an agent's: every step runs.
        Assert.Contains("on-14", Run(ps).ScriptLog)
    End Sub

    <Fact>
    Public Sub FailingStepsContinueOrEndTheScript()
        ' The jump to a missing label has its Continue flag set, so it fails without ending the
        ' script and fills %errorlevel%, %lastfailfunc% and %lastfailparam%; the 101 step with a
        ' non-numeric operand has no flag, so it ends the script as failed.
        Dim ps = NewScript(1, S(IfStep, 1),
            S(ThenStep, 129, ":nowhere", "", "", "", "", 1),
            S(ThenStep, 29, "level %errorlevel% %lastfailfunc% %lastfailparam%"),
            S(ThenStep, 101, "a", "0", "b", ""),
            S(ThenStep, 29, "not reached"))
        Dim si = Run(ps)
        ' The failing function id and its described parameters are what the log reports for the
        ' last failure.
        Assert.Contains("level 1 129 Jump (P1): :nowhere", si.ScriptLog)
        Assert.DoesNotContain("not reached", si.ScriptLog)
        Assert.Equal(ScriptInstance.ScriptStates.FinishedFailed, si.CurrentScriptState)
        Assert.Equal("Either `a` or `b` is not numeric", si.CurrentScriptStateMessage)

        ' An id without a function class, and a step that throws outside its own Try, fail only
        ' their own script; the unit goes on with the next one.
        Dim host As New ScriptHost()
        Dim unit As ScriptProcessingUnit = Nothing
        Dim unknown = Start(host, NewScript(2, S(IfStep, 1), S(ThenStep, 7, "c:\x")), unit)
        Dim throwing = Start(host, NewScript(3, S(IfStep, 1), S(ThenStep, 9002)), unit)
        Dim fine = Start(host, NewScript(4, S(IfStep, 1), S(ThenStep, 29, "ok")), unit)
        Assert.True(WaitFor(Function() unknown.IsFinished AndAlso throwing.IsFinished AndAlso fine.IsFinished))
        unit.ResetKeepRunningFlag()
        Assert.Equal("Unknown function id 7", unknown.CurrentScriptStateMessage)
        Assert.Equal(ScriptInstance.ScriptStates.FinishedFailed, throwing.CurrentScriptState)
        Assert.Equal("bad parameters", throwing.CurrentScriptStateMessage)
        ' The exception text also reaches the host's log, not only the instance's state message.
        Assert.Contains("bad parameters", host.Log)
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, fine.CurrentScriptState)
    End Sub

    <Fact>
    Public Sub SubscriptSharesVariablesAndReturns()
        Dim host As New ScriptHost()
        ' Script 77 writes to fromsub, and the caller reads @fromsub@ after the call returns, so
        ' the caller and the subscript see the same variables.
        host.AddScript(NewScript(77, S(IfStep, 1), S(ThenStep, 29, "in sub %scriptdepth%"), S(ThenStep, 101, "1", "0", "1", "fromsub")))
        Dim ps = NewScript(10, S(IfStep, 1),
            S(ThenStep, 9001, "999"),
            S(ThenStep, 9001, "77"),
            S(ThenStep, 29, "back %scriptdepth% @fromsub@"))
        Dim unit As ScriptProcessingUnit = Nothing
        ' The debugging information starts with ScriptDepth "10", yet %scriptdepth% reads 2 inside
        ' the call and 1 after it, and the ScriptDepth text is back to "10" when the script ends.
        Dim si = Start(host, ps, unit, setup:=Sub(x) x.DebuggingInformation = New ScriptDebuggingInformation With {.ScriptDepth = "10"})
        Assert.True(WaitFor(Function() si.IsFinished))
        unit.ResetKeepRunningFlag()
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, si.CurrentScriptState)
        Assert.Contains("Start S77", si.ScriptLog)
        Assert.Contains("in sub 2", si.ScriptLog)
        Assert.Contains("back 1 2", si.ScriptLog)
        Assert.Equal("10", si.DebuggingInformation.ScriptDepth)
        Assert.Equal(10, si.DebuggingInformation.CurrentScript)
        Assert.Contains("subscript 77 finished", host.Log)
    End Sub

    <Fact>
    Public Sub SubscriptWithEmptySectionReturnsOnce()
        ' The subscript's check fails and it has no Else steps, so it ends as its section loads.
        Dim host As New ScriptHost()
        ' With x=6 the check of script 78 fails, and it has no Else steps.
        host.AddScript(NewScript(78, S(IfStep, 5, "x", "2", "5"), S(ThenStep, 29, "then in 78")))
        Dim ps = NewScript(11, S(IfStep, 1), S(ThenStep, 9001, "78"), S(ThenStep, 29, "next step"), S(ThenStep, 29, "last step"))
        Dim unit As ScriptProcessingUnit = Nothing
        Dim si = Start(host, ps, unit, New Dictionary(Of String, String) From {{"@x@", "6"}})
        Assert.True(WaitFor(Function() si.IsFinished))
        unit.ResetKeepRunningFlag()
        Assert.Equal(ScriptInstance.ScriptStates.FinishedSucceeded, si.CurrentScriptState)
        Assert.DoesNotContain("then in 78", si.ScriptLog)
        ' Splitting on the text and counting the pieces minus one gives how often it appears; the
        ' step after the call must run exactly once, neither skipped nor repeated.
        Assert.Equal(1, si.ScriptLog.Split({"next step"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("last step", si.ScriptLog)
    End Sub

    <Fact>
    Public Sub VariablesInternalScriptAndGlobal()
        Dim ps = NewScript(1, S(IfStep, 1), S(ThenStep, 29, "@a+b@ %in% @g1@ @g2@"))
        ' g1 is stored with %20 in place of the space, and the log shows it decoded; the caller's
        ' value for @g2@ wins over the global of the same name.
        ps.ScriptGlobals = "g1=hello%20world,g2=global"
        Dim si = Run(ps, New Dictionary(Of String, String) From {{"@a+b@", "sum"}, {"%in%", "internal"}, {"@g2@", "caller"}})
        Assert.Contains("sum internal hello world caller", si.ScriptLog)
        ' A name that starts with % is kept as an internal variable, not as a script variable.
        Assert.False(si.HasScriptVariable("%in%"))
    End Sub

    <Fact>
    Public Sub HostTimeRecorderFillsTicketVariables()
        Dim ps = NewScript(1, S(IfStep, 1), S(ThenStep, 29, "ticket %scriptticketsubject% %scriptticketcategory% %scriptticketemail%"))
        Dim host As New ScriptHost()
        Dim recorder As New ScriptTimeRecorder("T1", 2, "Subject", "Category", "Requestor")
        ' The recorder is keyed by the script's guid, and the instance gets that same object,
        ' which also fills the ticket variables.
        host.AddTimeRecorder(ps.ScriptGuid, recorder)
        Dim si = Run(ps, host:=host)
        Assert.Contains("ticket Subject Category Requestor", si.ScriptLog)
        Assert.Same(recorder, si.TimeRecorder)
    End Sub

    <Fact>
    Public Sub PauseAndKill()
        ' Start below is given an existing unit, so its host argument is Nothing and never used.
        Dim unit As New ScriptProcessingUnit(New ScriptHost())
        unit.PauseScriptMachine()
        Dim paused = Start(Nothing, NewScript(1, S(IfStep, 1), S(ThenStep, 29, "ran")), unit)
        ' After a second and a half the paused unit still has not finished a one-step script;
        ' unpausing lets it finish.
        Threading.Thread.Sleep(1500)
        Assert.False(paused.IsFinished)
        unit.UnPauseScriptMachine()
        Assert.True(WaitFor(Function() paused.IsFinished))

        Dim killed = Start(Nothing, NewScript(2, S(IfStep, 1), S(ThenStep, 21, "1"), S(ThenStep, 29, "after")), unit)
        ' The kill is issued only once the instance reports StillProcessing, so the step after the
        ' 21 step never logs.
        Assert.True(WaitFor(Function() killed.CurrentScriptState = ScriptInstance.ScriptStates.StillProcessing))
        killed.KillInstance = True
        Assert.True(WaitFor(Function() killed.IsFinished))
        unit.FinishAllScripts()
        unit.ResetKeepRunningFlag()
        Assert.Equal("Kill command was issued.", killed.CurrentScriptStateMessage)
        Assert.DoesNotContain("after", killed.ScriptLog)
    End Sub

    <Fact>
    Public Sub NewScriptStartsWhileAnotherLoops()
        Dim unit As ScriptProcessingUnit = Nothing
        Dim host As New ScriptHost()
        Dim looping = Start(host, NewScript(1, S(IfStep, 1), S(ThenStep, 139, ":loop"), S(ThenStep, 101, "@n@", "0", "1", "n"), S(ThenStep, 129, ":loop")), unit,
                            New Dictionary(Of String, String) From {{"@n@", "0"}})
        ' A changed @n@ shows that the endless loop is running before the second script is added
        ' to the same unit.
        Assert.True(WaitFor(Function() Var(looping, "@n@") <> "0"))
        Dim quick = Start(host, NewScript(2, S(IfStep, 1), S(ThenStep, 29, "quick")), unit)
        ' The result is kept and asserted only after the loop is killed and the unit reset, so a
        ' failed check does not leave the loop running.
        Dim started = WaitFor(Function() quick.IsFinished, 5)
        looping.KillInstance = True
        Assert.True(WaitFor(Function() looping.IsFinished))
        unit.ResetKeepRunningFlag()
        Assert.True(started)
    End Sub

    <Fact>
    Public Sub RestoredFinishedStepMovesOn()
        Dim ps = NewScript(1, S(IfStep, 1), S(ThenStep, 29, "first-step"), S(ThenStep, 29, "second-step"))
        Dim si As New ScriptInstance(ps)
        si.LoadBodySteps(PackedScript.FunctionTypes.ThenSection)
        ' Setting a finished async result before the instance is serialized marks its current step
        ' as done, so the restored instance resumes at the next step and never runs first-step.
        si.AsyncScriptStepResult = ScriptFunctionResult.CreateSuccessResult(True)
        Dim restored As New ScriptInstance(si.SerializeInstanceInformation())
        Dim unit As New ScriptProcessingUnit(New ScriptHost())
        unit.AddScriptInstance(restored)
        Assert.True(WaitFor(Function() restored.IsFinished))
        unit.ResetKeepRunningFlag()
        Assert.Contains("second-step", restored.ScriptLog)
        Assert.DoesNotContain("first-step", restored.ScriptLog)
    End Sub

    <Fact>
    Public Sub PackingToleratesMissingTablesAndColumns()
        ' A script without steps has no ScriptSteps table in its XML.
        Dim empty As New PackedScript()
        ' NewScript with no steps gives XML with no ScriptSteps table, and reverting it gives an
        ' empty step list rather than an error.
        empty.RevertFromXmlString(NewScript(1).ConvertToXml())
        Assert.Empty(empty.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection))

        ' Steps stored before the Sort, OsLimit and Indentation columns existed.
        Dim old = "<ScriptData><Scripts><ScriptGuid>g</ScriptGuid></Scripts><ScriptSteps><Action>2</Action><FunctionId>29</FunctionId><Param1>hi</Param1><Continue>0</Continue></ScriptSteps></ScriptData>"
        ' The packed form holds the gzipped script data in sd and the guid in sg.
        Dim xml = "<PackedScript><sd>" & StringUtilities.GzipString(old) & "</sd><sg>g</sg></PackedScript>"
        Dim ps As New PackedScript()
        ps.RevertFromXmlString(xml)
        ' Single shows that the lone step with Action 2 lands in the Then section, and its missing
        ' Indentation column reads back as 0.
        Dim stp = ps.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection).Single()
        Assert.Equal("hi", stp.ParamOne)
        Assert.Equal(0, stp.IndentationCount)
    End Sub

    <Fact>
    Public Sub EncryptionKeyComesFromTheCdKey()
        ' Ten copies of the CdKey, each ended by CR LF, on every platform.
        Dim key = String.Concat(Enumerable.Repeat("ABCDE" & vbCrLf, 10))
        ' The blob is gzipped, then encrypted with the CdKey expanded as described above;
        ' PackedScript decrypts it when given only the bare CdKey.
        Dim blob = EvvaLinHash.Encrypt(StringUtilities.GzipString("<x/>"), "", key, "Thank you for using EvvaLin.")
        Assert.Equal("<x/>", New PackedScript With {.CdKey = "ABCDE"}.RevertScriptEncodedColumn(blob))

        Dim ps = NewScript(1, S(IfStep, 1))
        ps.LicenseType = PackedScript.LicenseTypes.FullyLicensed
        ps.CdKey = "ABCD"
        ' With CdKey "ABCD" the licensed script builds an empty insert statement, while the same
        ' script unlicensed builds a real one.
        Assert.Equal("", ps.BuildLtScriptsInsertStatement())
        ps.LicenseType = PackedScript.LicenseTypes.Unlicensed
        Assert.StartsWith("INSERT INTO LT_Scripts(ScriptId,", ps.BuildLtScriptsInsertStatement())
    End Sub

    <Fact>
    Public Sub StepTexts()
        ' Each array becomes a bare ScriptStep: the function id, then up to four parameters, with
        ' missing ones left empty.
        Dim texts = {S(184, "@v@"), S(171, "17", "abc"), S(171, "21", "abc"), S(1), S(70, "a", "2", "b", ":l")}.
            Select(Function(p) New PackedScript.ScriptStep With {.FunctionId = CInt(p(0)), .ParamOne = If(p.Length > 1, CStr(p(1)), ""),
                .ParamTwo = If(p.Length > 2, CStr(p(2)), ""), .ParamThree = If(p.Length > 3, CStr(p(3)), ""), .ParamFour = If(p.Length > 4, CStr(p(4)), "")}.ToString()).ToArray()
        ' The expected texts are compared exactly, including the two spaces before :l in the
        ' compare text.
        Assert.Equal({"Match On @v@", "Decrypt abc", "Decrypt V2 abc", "If True", "Compare a against b and jump to  :l if true"}, texts)
    End Sub

End Class
