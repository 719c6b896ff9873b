Imports System.Threading
Imports System.IO
Imports System.Text

''' <summary>
''' Runs script instances on one background thread. Each pass runs one step of an instance and
''' requeues it while ActuateScriptInstance returns True.
''' </summary>
Public Class ScriptProcessingUnit
  Inherits TrackableThread

  ''' <summary>
  ''' Shared across all units because the function registry is shared. Without it, two units built
  ''' at once could both see zero functions and register everything twice.
  ''' </summary>
  Private Shared _functionGatherLockObject As Object = New Object
  Private _newInstances As List(Of ScriptInstance)
  Private _newInstanceLockObject As Object = New Object
  Private _allRunningInstances As List(Of ScriptInstance)
  Private _allRunningInstanceLockObject As Object = New Object

  Private _eventStartTask As AutoResetEvent = New AutoResetEvent(False)
  Private _myHost As IScriptProcessingUnitHost

  Private _currentlyActiveInstances As Queue(Of ScriptInstance)
  Private _currentlyActiveLockObject As Object = New Object
  Private _finishedInstances As List(Of ScriptInstance)
  Private _finishedInstancesLockObject As Object = New Object
  Private _isPaused As Boolean
  Private Shared _lastThreadId As Integer = 0
  Private Shared _threadIdLockObject As Object = New Object

  ''' <summary>
  ''' Loads the various Function Classes from the various assemblies
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub InitMe()
    ' This is a static, read-only-one-time-set list that just needs to be loaded once.
    SyncLock _functionGatherLockObject
      ' The registry is filled only once per process. A unit created later never rescans, so
      ' functions must live in this assembly or the entry assembly.
      If ScriptFunctionBase.NumberFunctions = 0 Then
        Dim parentClass As Type = GetType(ScriptFunctionBase)
        Dim myAssembly = GetType(ScriptFunctionBase).Assembly
        For Each typ In myAssembly.GetTypes
          ' Only public, concrete subclasses are created. Activator.CreateInstance needs a
          ' parameterless constructor, and if one is missing the exception escapes the
          ' constructor.
          If typ.IsClass AndAlso typ.IsPublic AndAlso Not typ.IsAbstract AndAlso typ.IsSubclassOf(parentClass) Then
            ScriptFunctionBase.RegisterScriptFunctionInstance(Activator.CreateInstance(typ))
          End If
        Next
        Dim entryAssembly = System.Reflection.Assembly.GetEntryAssembly()
        ' The entry assembly is skipped when it is this assembly, to avoid registering twice, or
        ' when it is Nothing, as happens under unmanaged hosts.
        If (myAssembly IsNot entryAssembly) AndAlso (entryAssembly IsNot Nothing) Then
          For Each typ In entryAssembly.GetTypes
            If typ.IsClass AndAlso typ.IsPublic AndAlso Not typ.IsAbstract AndAlso typ.IsSubclassOf(parentClass) Then
              ScriptFunctionBase.RegisterScriptFunctionInstance(Activator.CreateInstance(typ))
            End If
          Next
        End If
      End If
    End SyncLock
    ' The lists must exist before the thread starts, because BackgroundThreadLoop reads them
    ' straight away.
    _newInstances = New List(Of ScriptInstance)
    _allRunningInstances = New List(Of ScriptInstance)
    _currentlyActiveInstances = New Queue(Of ScriptInstance)
    _finishedInstances = New List(Of ScriptInstance)
    ' Create and start the background thread itself...
    myThread = New Thread(AddressOf Me.BackgroundThreadLoop)
    myThread.Priority = ThreadPriority.Normal
    ' As a background thread it does not keep the process alive on exit.
    myThread.IsBackground = True
    myThread.Start()
  End Sub

  ''' <summary>
  ''' Creates a new ScriptProcessingUnit.
  ''' </summary>
  ''' <param name="host"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal host As IScriptProcessingUnitHost)
    ' Create the base trackable thread
    MyBase.New("Script Processing Unit")
    ' Must be set before InitMe, which starts the thread that uses the host.
    _myHost = host
    ' label out the class-specific initialization items
    InitMe()
  End Sub
  ''' <summary>
  ''' Gets the ScriptHost that parents this ScriptProcessingUnit
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Host As IScriptProcessingUnitHost
    Get
      Return _myHost
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of ScriptInstances that this ScriptProcessingUnit is currently processing.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property RunningInstanceCount As Integer
    Get
      Return _allRunningInstances.Count
    End Get
  End Property

  Public Property ShuttingDown As Boolean

  ''' <summary>
  ''' Adds a new ScriptInstance to the ScriptProcessingUnit.
  ''' </summary>
  ''' <param name="newInstance"></param>
  ''' <remarks></remarks>
  Private Sub AddNewScriptInstance(newInstance As ScriptInstance)
    newInstance.AddScriptLogMessage(String.Format("Script: S{0} - Starting at Server Time: {1} {2}", newInstance.CurrentScript.ScriptId, DateTime.Now.ToLongDateString, DateTime.Now.ToLongTimeString))
    ' A restored instance keeps its saved id, and later new ids start past it.
    SyncLock _threadIdLockObject
      If newInstance.ScriptTheadId = 0 Then newInstance.ScriptTheadId = _lastThreadId + 1
      _lastThreadId = Math.Max(_lastThreadId, newInstance.ScriptTheadId)
    End SyncLock
    SyncLock _newInstanceLockObject
      _newInstances.Add(newInstance)
    End SyncLock
    _eventStartTask.Set()
  End Sub

  ''' <summary>
  ''' Processes all newly added ScriptInstances.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ProcessNewInstances()
    ' Checked without the lock. An instance added just after this check is picked up on a later
    ' pass.
    If _newInstances.Count = 0 Then Exit Sub
    Dim myInstances As New List(Of ScriptInstance)
    ' Copies under the lock and works outside it, so adding instances is not blocked while the
    ' host looks up time recorders.
    SyncLock _newInstanceLockObject
      For Each si In _newInstances
        myInstances.Add(si)
      Next
      _newInstances.Clear()
    End SyncLock

    For Each newInstance In myInstances
      ' Check to see if this instance has an associated ScriptTimeRecorder...
      If newInstance.TimeRecorder Is Nothing Then
        ' Load it (or attempt to load it)
        newInstance.TimeRecorder = _myHost.GetScriptTimeRecorder(newInstance.MasterScriptGuid.ToString)
        ' Set some special variables for the new TimeEntry (if any) related to this script instance
        If newInstance.TimeRecorder IsNot Nothing Then
          ' These ticket variables are set only when the host returns a recorder.
          newInstance.SetInternalVariableValue("%scriptticketsubject%", newInstance.TimeRecorder.Subject)
          newInstance.SetInternalVariableValue("%scriptticketcategory%", newInstance.TimeRecorder.Category)
          newInstance.SetInternalVariableValue("%scriptticketemail%", newInstance.TimeRecorder.Requestor)
        End If
      End If
      ' Listed as running before being queued, so lookups and shutdown reach it before its first
      ' step.
      SyncLock _allRunningInstanceLockObject
        _allRunningInstances.Add(newInstance)
      End SyncLock
      ' Schedule its initial run
      EnqueueInstance(newInstance)
    Next
  End Sub

  ''' <summary>
  ''' The worker passes False when requeuing, because its inner loop keeps dequeuing without
  ''' needing a wake-up.
  ''' </summary>
  Public Sub EnqueueInstance(ByVal si As ScriptInstance, Optional ByVal signalProcessor As Boolean = True)
    SyncLock _currentlyActiveLockObject
      _currentlyActiveInstances.Enqueue(si)
    End SyncLock
    If signalProcessor Then _eventStartTask.Set()
  End Sub

  Public Function DequeueActiveInstance() As ScriptInstance
    ' A fast path with no lock. The count is checked again under the lock because another thread
    ' may dequeue in between.
    If _currentlyActiveInstances.Count = 0 Then Return Nothing
    SyncLock _currentlyActiveLockObject
      If _currentlyActiveInstances.Count > 0 Then Return _currentlyActiveInstances.Dequeue()
    End SyncLock
    Return Nothing
  End Function

  ''' <summary>
  ''' Wrapper around Int32.Parse to avoid failures due to error conditions (param not being set, etc)
  ''' </summary>
  ''' <param name="param"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function SafeConvertParamToNumber(ByVal param As String) As Integer
    ' Null, empty, non-numeric and out-of-range input all give 0. For example, "abc" and
    ' "3000000000" both return 0.
    If String.IsNullOrEmpty(param) Then Return 0
    Dim newVal As Integer
    If Not Int32.TryParse(param, newVal) Then Return 0

    Return newVal
  End Function

  Public Sub TellInstancesToShutdown()
    SyncLock _allRunningInstanceLockObject
      For Each si In _allRunningInstances
        ' Only sets a flag; each instance acts on it itself.
        si.ShutdownInEffect = True
      Next
    End SyncLock
  End Sub

  Public Function UnresumableIntanceCount() As Integer
    Dim myCount As Integer = 0
    SyncLock _allRunningInstanceLockObject
      For Each si In _allRunningInstances
        If Not si.CanBeResumed Then myCount += 1
      Next
    End SyncLock
    Return myCount
  End Function


  Public Function FindInstanceByThreadId(ByVal threadId As Integer) As ScriptInstance
    SyncLock _allRunningInstanceLockObject
      For Each si In _allRunningInstances
        If si.ScriptTheadId = threadId Then Return si
      Next
    End SyncLock
    Return Nothing
  End Function

  Public Sub ArchiveInstancesToDisk()
    SyncLock _allRunningInstanceLockObject
      For Each si In _allRunningInstances
        Try
          ' One file per thread id, overwritten each time. Thread 12 writes
          ' ScriptInstance_12.xml in the temp folder.
          Dim fileMame = Path.Combine(Path.GetTempPath(), String.Format("ScriptInstance_{0}.xml", si.ScriptTheadId))
          fileMame = Environment.ExpandEnvironmentVariables(fileMame)
          Using sw As StreamWriter = New StreamWriter(Environment.ExpandEnvironmentVariables(fileMame), False)
            sw.WriteLine(si.SerializeInstanceInformation)
            sw.Close()
          End Using
        Catch ex As Exception
          ' A failed archive is logged and the loop moves on to the next instance.
          Host.LogErrorMessage(String.Format("Script Engine: Error archiving {0} - {1}", si.ScriptTheadId, ex.Message))
        End Try
      Next
    End SyncLock
  End Sub

  Public Function ListOfAllRunningInstances() As List(Of ScriptInstance)
    ' Returns a copy so callers can iterate without holding the lock.
    Dim myList As New List(Of ScriptInstance)
    SyncLock _allRunningInstanceLockObject
      For Each si In _allRunningInstances
        myList.Add(si)
      Next
    End SyncLock
    Return myList
  End Function

  Public Function GetAndRemoveFinishedInstances() As List(Of ScriptInstance)
    Dim myList As New List(Of ScriptInstance)
    SyncLock _finishedInstancesLockObject
      For Each si In _finishedInstances
        ' Detached from this unit before being handed to the caller. The finished list is
        ' emptied, so each instance is returned once.
        si.ProcessingUnit = Nothing
        myList.Add(si)
      Next
      _finishedInstances.Clear()
    End SyncLock
    Return myList
  End Function

  Public Sub AddInstancesThatNeedRunningScriptsUpdate(myList As List(Of ScriptInstance))
    Dim currentTime As DateTime = DateTime.Now
    SyncLock _allRunningInstanceLockObject
      ' An update last made at 10:00:00 qualifies again once it is after 10:02:00.
      For Each si In _allRunningInstances
        ' Every 2 minutes
        If si.LastRUnningScriptsUpdate.AddSeconds(120) < currentTime Then myList.Add(si)
      Next
    End SyncLock
  End Sub

  Public Function CreateRunningScript(ByVal ps As PackedScript) As ScriptInstance
    Dim myScriptInstance As New ScriptInstance(ps)
    myScriptInstance.ProcessingUnit = Me
    AddNewScriptInstance(myScriptInstance)
    Return myScriptInstance
  End Function

  Public Sub AddScriptInstance(ByVal si As ScriptInstance)
    si.ProcessingUnit = Me
    AddNewScriptInstance(si)
  End Sub

  Public Sub PauseScriptMachine()
    ' Takes effect between instances. A step already running completes first.
    _isPaused = True
  End Sub
  Public Sub UnPauseScriptMachine()
    _isPaused = False
    ' Wakes the loop now instead of after the 1.5-second wait.
    _eventStartTask.Set()
  End Sub

  ''' <summary>
  ''' Logs the current time and step through the ScriptInstance's logger including token, parameters, function name, etc.
  ''' </summary>
  ''' <param name="si">The target ScriptInstance</param>
  ''' <remarks></remarks>
  Private Sub LogCurrentStep(ByVal si As ScriptInstance, ByVal host As IScriptProcessingUnitHost, ByVal sp As ScriptParameters, ByVal sfb As ScriptFunctionBase, ByVal currentToken As String)
    ' Get the current state of the logging:
    ' Is it on?
    Dim isLoggingEnabled As Boolean = False
    ' Is it enabled by default?
    Try
      ' A missing variable leaves logging off. A value that cannot be converted to Boolean also
      ' counts as off.
      If si.HasScriptVariable("@scriptengineenablelogger@") Then
        ' If the script variable tells it to log, switch it to On so that it matches the default
        isLoggingEnabled = CType(si.GetScriptVariableValue("@scriptengineenablelogger@"), Boolean)
      End If
    Catch ex As Exception
      isLoggingEnabled = False
    End Try

    ' Do we need to change the logging state?
    If si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingState.NotSet Then
      ' If the current state hasn't been establish, either set it to the state of the enable function or set it to disabled
      If isLoggingEnabled Then
        ' If it the default is to have it enabled, set the state to on
        si.SetLoggingEnum(ScriptInstance.ScriptLoggingState.LoggingOn)
      Else
        ' Otherwise set it to off and log that it was disabled
        si.SetLoggingEnum(ScriptInstance.ScriptLoggingState.LoggingOff)
        ' The disabled notice is written only on a change of state, not on every step.
        si.AddScriptLogMessage("Script step logging has been disabled. Please set @ScriptEngineEnableLogger@ = True in your script to enable function logging.")
        Exit Sub
      End If
    ElseIf si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingState.LoggingOff Then
      If isLoggingEnabled Then
        ' If enabled, turn it on
        si.SetLoggingEnum(ScriptInstance.ScriptLoggingState.LoggingOn)
        si.AddScriptLogMessage("Script logging has been enabled.")
      Else
        ' Otherwise skip logging for now
        Exit Sub
      End If
    ElseIf si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingState.LoggingOn Then ' The current state is LoggingState.On so turn it off if requested to disable
      If Not isLoggingEnabled Then
        ' If switching off, set the state to off and log that it was disabled
        si.SetLoggingEnum(ScriptInstance.ScriptLoggingState.LoggingOff)
        si.AddScriptLogMessage("Script step logging has been disabled. Please set @ScriptEngineEnableLogger@ = True in your script to enable function logging.")
        Exit Sub
      End If
    End If

    ' Do we need to skip this portion of the line (multi-sub steps print out as one log line)
    If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck OrElse si.CurrentScriptState = ScriptInstance.ScriptStates.NewStep Then
      ' A check or a freshly loaded step clears the flag and is logged. Later passes over the
      ' same step log once, then stay quiet until the flag is cleared.
      si.LoggedStepContinuation = False
    Else
      ' OK so, this isn't the first step in a sub section or the very first step. So see if it already has been logged and skip.
      If Not si.LoggedStepContinuation Then
        ' Flag that this should be logged
        si.LoggedStepContinuation = True
      Else
        ' Otherwise, don't log this step. It will be lumped in with previous steps.
        Exit Sub
      End If
    End If

    ' All covered, so prepare the Logging line and log this step
    Dim sb As New StringBuilder
    If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
      sb.Append("IF ")
    Else
      ' Shown 1-based: step index 0 prints as "L1".
      sb.Append(String.Format("L{0} ", si.CurrentStepIndex + 1))
    End If
    sb.Append(String.Format("F{0} ", si.CurrentFunctionId))
    sb.Append(sfb.DescribeScriptParameters(host, si, sp))
    If Not String.IsNullOrEmpty(currentToken) Then
      sb.Append(String.Format("   Token: {0}", currentToken))
    End If
    sb.Append(" ")
    ' Measured against UtcNow, so ScriptStartTime must be in UTC for the elapsed seconds to be
    ' right.
    Dim tempTime = DateTime.UtcNow - si.ScriptStartTime
    sb.Append(String.Format("T: {0}", tempTime.TotalSeconds))
    si.AddScriptLogMessage(sb.ToString)
  End Sub

  ''' <summary>
  ''' Runs a ScriptInstance for a bit. Returns True if the ScriptInstance should be re-queued to allow for another run attempt.
  ''' </summary>
  ''' <param name="si"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ActuateScriptInstance(si As ScriptInstance) As Boolean
    ' Returns True to requeue the instance and False to drop it from the queue.
    Dim stepToken As String = String.Empty
    Dim functionResult As ScriptFunctionResult
    Dim myParams As New List(Of String)

    ThreadTask = "Call to ActuateScriptInstance"
    ' If the step is still running asyncronously, don't actually run the script itself.
    If si.AsyncScriptStepResult Is Nothing Then
      ThreadSubTask = "Checking if NewStep"
      If si.CurrentScriptState = ScriptInstance.ScriptStates.NewStep Then
        ' Do pre-processing checks
        ' Kill is honoured only at a step boundary, when no step is in progress.
        If si.KillInstance Then
          si.FailScript()
          si.CurrentScriptStateMessage = "Kill command was issued."
          Return False
        Else

          ' Do we need to add a new step or are we in the processing of running a step?
          ' If there is a NewScript override processor, run that
          If si.OnActuateLoadNewStep(_myHost) Then
            ' That function handles all call subscript and step progression. It only sets a new step CurrentStepInformation (if it returns True)
            ' and returns whether to exit or to repass this script (to see if there is another step to process)
            Return si.ActuateNewStepOverrideResult
          Else
            ' Cleared so the token comes only from LoadCurrentStep.
            si.CurrentToken = String.Empty
            Dim depth = si.CurrentScriptDepth
            si.LoadCurrentStep()
            stepToken = si.CurrentToken
            If si.IsFinished Then
              Return False
            ElseIf si.CurrentScriptDepth < depth Then
              ' A subscript ended here and its parent was restored; the parent's step loads on
              ' the next pass.
              Return True
            Else
              ' Is the step applicable to this OS?
              If Not si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
                ' The OS filter is not applied to checks. A non-matching step is skipped and the
                ' instance requeued straight away.
                If Not ScriptUtilities.TestOperatingSystemFilter(si.CurrentStepInformation.OsLimit, si) Then
                  ' If the step is not applicable to this OS, move it to the next step and requeue
                  si.MoveToNextStep()
                  Return True
                End If
              End If
            End If
          End If
        End If
      Else
        ' A step still in progress keeps its token from the earlier pass.
        stepToken = si.CurrentToken
      End If

      AddEvent(ThreadEventLevels.Normal, $"Running Script Function: {si.CurrentStepInformation.FunctionId}")
      Dim sf As ScriptFunctionBase = ScriptFunctionBase.GetScriptFunction(si.CurrentStepInformation.FunctionId)
      ' If no function object exists, fail the script
      If sf Is Nothing Then
        si.CurrentScriptStateMessage = String.Format("Unknown function id {0}", si.CurrentStepInformation.FunctionId)
        Return si.FailScript()
      Else
        ' Build up the parameters
        Dim mySPs As New ScriptParameters
        ' All five slots are always filled in order, even when empty, so parameter functions can
        ' rely on indices 0 to 4.
        mySPs.OriginalParameters.Add(si.CurrentStepInformation.ParamOne)
        mySPs.OriginalParameters.Add(si.CurrentStepInformation.ParamTwo)
        mySPs.OriginalParameters.Add(si.CurrentStepInformation.ParamThree)
        mySPs.OriginalParameters.Add(si.CurrentStepInformation.ParamFour)
        mySPs.OriginalParameters.Add(si.CurrentStepInformation.ParamFive)

        ' Allow that Scriptfunction to handle the processing of script parameters (usually just DoVariableReplacements)
        sf.ProcessScriptParameters(_myHost, si, mySPs)
        ' Log this step
        LogCurrentStep(si, _myHost, mySPs, sf, stepToken)

        ' Now execute the function itself
        Try
          ' Logging happens after ProcessScriptParameters, so the log shows replaced values.
          functionResult = sf.ExecuteScriptFunction(_myHost, si, mySPs, stepToken)
          If functionResult.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed Then
            ' The %errorlevel%, %lastfailfunc% and %lastfailparam% variables are set before the
            ' result is handled. An exception skips these assignments, so %errorlevel% keeps its
            ' earlier value.
            si.SetInternalVariableValue("%errorlevel%", "1")
            si.SetInternalVariableValue("%lastfailfunc%", sf.FunctionIdentifier.ToString)
            si.SetInternalVariableValue("%lastfailparam%", sf.DescribeScriptParameters(_myHost, si, mySPs))
          Else
            si.SetInternalVariableValue("%errorlevel%", "0")
          End If
        Catch ex As Exception
          ' A thrown exception becomes an ordinary failure, so ContinueOnFailure and the Else
          ' section still apply.
          functionResult = ScriptFunctionResult.CreateFailureResult(ex.Message)
        End Try
        ' If there was any cleanup necessary or the like, the appropriate function should have been called (to assume from here)
        If si.IsFinished Then Return False
      End If
    Else
      functionResult = si.AsyncScriptStepResult
      ' Cleared so the async result is used only once.
      si.AsyncScriptStepResult = Nothing
    End If

    ThreadSubTask = "Processing result"
    AddEvent(ThreadEventLevels.Normal, $"Processing step result code: {functionResult.ResultCode}  ThreadID: {si.ScriptTheadId}   Current ScriptId: {si.CurrentScriptId} Current FunctionId:{si.CurrentFunctionId}")
    Select Case functionResult.ResultCode
      Case ScriptFunctionResult.ResultCodes.StepProcessing
        ' Register the Async timer
        si.RegisterStepWait(functionResult.ResultData)
        ' Not requeued here; the instance leaves the queue while the step waits.
        Return False
      Case ScriptFunctionResult.ResultCodes.StepSucceeded
        If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
          ' A passing check loads the Then section and a failing one loads the Else section.
          ' Both requeue to run the section's first step.
          si.LoadBodySteps(PackedScript.FunctionTypes.ThenSection)
          Return True
        Else
          ' When AdvanceScript is False, the same step runs again on the next pass.
          If functionResult.AdvanceScript Then si.MoveToNextStep()
          Return Not si.IsFinished
        End If
      Case ScriptFunctionResult.ResultCodes.StepFailed
        If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
          si.LoadBodySteps(PackedScript.FunctionTypes.ElseSection)
          Return True
        Else
          If si.CurrentStepInformation.ContinueOnFailure Then
            si.MoveToNextStep()
            Return Not si.IsFinished
          Else
            si.CurrentScriptStateMessage = functionResult.ResultData
            ' FailScript's return value decides whether the instance is requeued.
            Return si.FailScript()
          End If
        End If
      Case ScriptFunctionResult.ResultCodes.StepCallingScript
        ' Load that script, push it onto the stack, and then set new values
        Dim nextScript As PackedScript = _myHost.LoadScript(functionResult.ResultIdentier)
        If nextScript Is Nothing Then
          ' A missing sub-script either fails the script, which then falls through to return
          ' False, or skips the step.
          If functionResult.FailStepOnProblem Then
            ' Failure..., when there is no result data and you know it's one of the system errors because it would be set otherwise
            si.FailScript()
          Else
            ' We are here because the script was not found but next step is assumed. i.e. Start Script
            si.MoveToNextStep()
            Return Not si.IsFinished
          End If
        Else
          ' Do we have a script?
          ' If so, push the current step and the next script information onto the stack
          ' Set the tokens appropriately
          si.CurrentToken = functionResult.ResultData
          ' Call the script
          si.OnCallSubscript(nextScript)
          Return True
        End If
    End Select

    Return False
  End Function

  Public Sub BackgroundThreadLoop()
    While KeepRunning
      'The background loop should wait to be signaled as new steps come in but shouldn't wait the full time.  If the status
      'of the script is Paused a wait interval of say 15 seconds would mean the script only lets a Pause command get processed
      'after 5 loops taking 15 seconds.  While the current interval of 1.5 seconds is in effect it is processed every 1.5 seconds, when
      'it gets updated to 60 seconds, then it takes up to 1 minute before and over processed Pause, Resume, Step or Self command gets
      'processed.
      Me._eventStartTask.WaitOne(1500)

      ' This check and the Sleep below give a paused wake-up about every 2.5 seconds, or sooner
      ' when the event is set.
      If Not _isPaused Then
        ' Get the next script instance and actuate it
        Dim currentScript = DequeueActiveInstance()
        ' Before looping within the instances being processed, see if the collection
        ' has any new instances that need to be processed
        ProcessNewInstances()
        While (Not currentScript Is Nothing) AndAlso KeepRunning
          ' Basically we just want to get the next function to run
          If Not currentScript.IsFinished Then
            ' On each actuation, the script returns whether it's worth running again or not
            Try
              If ActuateScriptInstance(currentScript) Then
                ' If it's still active (i.e. waiting to finish, see if the system is shutting down, and if not requeue additional actuations)
                If Not ShuttingDown Then EnqueueInstance(currentScript, False)
                ' Now, we won't requeue it, only for now it's finished.
              End If
            Catch ex As Exception
              currentScript.CurrentScriptStateMessage = ex.Message
              currentScript.CurrentScriptState = ScriptInstance.ScriptStates.FinishedFailed
              If _myHost IsNot Nothing Then _myHost.LogErrorMessage("Script Engine: step error - " & ex.Message)
            End Try
          End If
          ThreadTask = "Checking for finished instances"
          ' Now, if the script is finished, remove it from the list of running instances
          If currentScript.IsFinished Then
            SyncLock _allRunningInstanceLockObject
              _allRunningInstances.Remove(currentScript)
            End SyncLock
            ' ...and record it in the aptly named list of complete scripts
            SyncLock _finishedInstancesLockObject
              _finishedInstances.Add(currentScript)
            End SyncLock
          End If
          ' If we have been paused by the calling thread, stop pulling new instances
          If _isPaused Then Exit While
          ProcessNewInstances()
          currentScript = DequeueActiveInstance()
        End While
      Else
        Thread.Sleep(1000)
      End If
    End While
    ' Reached only after KeepRunning turns False.
    OnThreadExit(True)
  End Sub

  ''' <summary>
  ''' Wait until there are no more instances.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub FinishAllScripts()
    ' Polls every 50 ms with no timeout. It never returns while any instance, including a paused
    ' or waiting one, is still in the list.
    Do
      Thread.Sleep(50)
    Loop While _allRunningInstances.Count <> 0 OrElse _newInstances.Count <> 0
  End Sub

  Public Overrides Sub DumpCustomInformationToStringBuilder(ByVal sb As System.Text.StringBuilder)
    ' The host may be Nothing here.
    If _myHost IsNot Nothing Then
      _myHost.DumpEventsToStringBuilder(sb)
    End If
  End Sub
End Class
