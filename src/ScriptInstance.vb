' Holds the run-time state of one script execution: which script and step is current, two
' lower-cased variable dictionaries, a text log and the set of scripts loaded so far.
' LoadBodySteps, LoadCurrentStep, MoveToNextStep and JumpToLabel move through the step list of the
' current function type. A subscript call saves the caller's position as XML on ScriptStack, and
' RestoreParentScript brings it back when the subscript finishes or fails. The whole instance can
' be written to XML and rebuilt through the string constructor, which also counts resumes and
' reloads the current step. Methods that take SyncLock on _lockObject share one lock for the
' variables and loaded scripts.
Imports System.Text
Imports System.Xml

Public Class ScriptInstance
    Implements IScriptInstance

    'Private Fields

    Private _internalVariableDictionary As Dictionary(Of String, Object)
    ''' <summary>
    ''' Script variables, with keys lower-cased on every write. This dictionary and the internal one
    ''' are created in InitMe and replaced by nothing else, so ResetInstance only clears them.
    ''' </summary>
    Private _scriptVariableDictionary As Dictionary(Of String, Object)
    ''' <summary>
    ''' One lock shared by every method here that reads or writes the variable dictionaries or
    ''' _knownScripts.
    ''' </summary>
    Private _lockObject As Object = New Object
    ''' <summary>
    ''' Collects AddScriptLogMessage text, the "Start S"/"End S" subscript markers and the resume
    ''' marker. It is saved in the SL node and appended back when deserializing.
    ''' </summary>
    Private _scriptLogger As StringBuilder = New StringBuilder
    Private _isLicensedScript As Boolean = False

    ''' <summary>
    ''' LIFO list of step indexes. Push appends, pop removes the last entry, and the list is saved
    ''' comma-joined in the subscript snapshot.
    ''' </summary>
    Private _scriptCallSteps As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Depth 1 is the master script. OnCallSubscript adds one and RestoreParentScript subtracts
    ''' one. Any value above 1 makes finishing or failing return to a parent instead of ending the
    ''' instance.
    ''' </summary>
    Private _currentScriptDepth As Integer
    ''' <summary>
    ''' Counts LoadCurrentStep calls over the whole instance, subscripts included.
    ''' </summary>
    Private _totalNumberSteps As Integer = 0
    ''' <summary>
    ''' Guid of the script the instance was built from. Unlike CurrentScriptGuid, it does not change
    ''' when subscripts are entered.
    ''' </summary>
    Private _masterScriptGuid As Guid
    ''' <summary>
    ''' Index into _stepList; read it through CurrentStepIndex so the mirrored internal variable
    ''' stays in step.
    ''' </summary>
    Private myCurrentStepIndex As Integer
    Private myThreadId As Integer
    Private myCurrentScriptId As Integer
    Private _currentScriptStateMessage As String
    Private _currentScriptLoggingState As Integer

    ' Constant Strngs for the XML serialization methods
    Const NodeAsyncStepResult As String = "ASSR"
    ''' <summary>
    ''' Short element names used by both the subscript snapshot XML and the full instance XML. The
    ''' readers ignore unknown names, so renaming a value makes older saved XML silently lose that
    ''' field.
    ''' </summary>
    Const NodeCurrentFunctionType As String = "CFT"
    Const NodeCurrentStep As String = "CS"
    Const NodeCurrentScriptDepth As String = "CSD"
    Const NodeCurrentScriptGuid As String = "CSG"
    Const NodeCurrentScriptInforamtion As String = "CSI"
    Const NodeCurrentScriptId As String = "CSID"
    Const NodeCurrentScriptState As String = "CSS"
    Const NodeCurrentToken As String = "CT"
    Const NodeInternalVariables As String = "IV"
    Const NodeMasterScriptGuid As String = "MSG"
    Const NodeMasterScriptId As String = "MSID"
    Const NodeNextStep As String = "NS"
    Const NodeScriptLogger As String = "SL"
    Const NodeScriptVariables As String = "SV"
    Const NodeStartupComputerId As String = "SCI"
    Const NodeThreadId As String = "TI"
    Const NodeTimeRecorder As String = "TR"
    Const NodeTotalNumberSteps As String = "TNS"
    Const NodeScriptInstanceID As String = "SII"
    ''' <summary>
    ''' Used only in the subscript snapshot, never in the full instance XML.
    ''' </summary>
    Const NodeCurrentScriptCall As String = "CSC"


    'Public Enums

    Public Enum ScriptStates
        ''' <summary>
        ''' The two negative values are the finished states that IsFinished tests. States are stored
        ''' as their integer values in the CSS node.
        ''' </summary>
        FinishedSucceeded = -2
        FinishedFailed = -1
        NewStep = 0
        StillProcessing = 1
        WaitingForDownload = 2
        WaitingForCommmand = 3
        WaitingForDatabase = 4
        ProcessingList = 5
        FrozenUntilRestart = 6
    End Enum

    ''' <summary>
    ''' SetLoggingEnum only ever assigns LoggingOn or LoggingOff; NotSet is just the default zero of
    ''' the backing field.
    ''' </summary>
    Public Enum ScriptLoggingState
        NotSet = 0
        LoggingOn = 1
        LoggingOff = 2
    End Enum

    'Properties - Public

    Public Property MasterScriptId As Integer

    ''' <summary>
    ''' Holds saved caller positions pushed by OnCallSubscript and other stack objects pushed
    ''' through PushScriptStackObject. It is created fresh in InitMe.
    ''' </summary>
    Public Property ScriptStack As ScriptStack

    Public Property CurrentFunctionType As PackedScript.FunctionTypes Implements IScriptInstance.CurrentFunctionType

    ''' <summary>
    ''' The setter also writes the value into %scriptstep%, so scripts can read their own position
    ''' through DoVariableReplacements.
    ''' </summary>
    Public Property CurrentStepIndex As Integer Implements IScriptInstance.CurrentStepIndex
        Get
            Return myCurrentStepIndex
        End Get
        Set(value As Integer)
            myCurrentStepIndex = value
            SetInternalVariableValue("%scriptstep%", value)
        End Set
    End Property

    ''' <summary>
    ''' Set by LoadCurrentStep and RestoreParentScript; CurrentFunctionId reads from it.
    ''' </summary>
    Public Property CurrentStepInformation As PackedScript.ScriptStep

    Private _CurrentStepToken As String = String.Empty

    Public Property CurrentToken As String Implements IScriptInstance.CurrentToken
        Get
            Return _CurrentStepToken
        End Get
        Set(value As String)
            _CurrentStepToken = value
        End Set
    End Property

    Public Property CurrentScriptState As ScriptStates

    Public Property CurrentScriptGuid As Guid Implements IScriptInstance.CurrentScriptGuid


    Public Property ProcessingUnit As ScriptProcessingUnit

    ''' <summary>
    ''' Set by IndicateAynchronousStepFinished and saved as the ASSR node. On resume, a
    ''' StepProcessing result is turned back into a wait token.
    ''' </summary>
    Public Property AsyncScriptStepResult As ScriptFunctionResult = Nothing

    Public Property TimeRecorder As ITimeRecorder Implements IScriptInstance.TimeRecorder

    ''' <summary>
    ''' Set to UtcNow in InitMe and not serialized, so a restored instance carries its restore time.
    ''' </summary>
    Public Property ScriptStartTime As DateTime

    Public Property LoggedStepContinuation As Boolean = False

    Public Property KillInstance As Boolean = False

    ''' <summary>
    ''' Starts 100 seconds before construction instead of at construction.
    ''' </summary>
    Public Property LastRUnningScriptsUpdate As DateTime = DateTime.Now.AddSeconds(-100)


    Public Property CurrentScriptLoggingState As Integer
        Get
            Return _currentScriptLoggingState
        End Get
        Set(value As Integer)
            _currentScriptLoggingState = value
        End Set
    End Property

    Public Property CurrentScriptStateMessage As String
        Get
            Return _currentScriptStateMessage
        End Get
        Set(value As String)
            _currentScriptStateMessage = value
        End Set
    End Property

    Public ReadOnly Property MasterScriptGuid As Guid Implements IScriptInstance.MasterScriptGuid
        Get
            Return _masterScriptGuid
        End Get
    End Property

    ''' <summary>
    ''' Looks up _knownScripts by CurrentScriptGuid. A Dictionary indexer throws
    ''' KeyNotFoundException when the guid was never added through SafeAddScript.
    ''' </summary>
    Public ReadOnly Property CurrentScript As PackedScript
        Get
            Return _knownScripts.Item(CurrentScriptGuid)
        End Get
    End Property

    Public ReadOnly Property IsFinished As Boolean
        Get
            ' Both finished states are negative; every other state counts as running or waiting.
            Return Me.CurrentScriptState = ScriptStates.FinishedFailed OrElse Me.CurrentScriptState = ScriptStates.FinishedSucceeded
        End Get
    End Property

    Public ReadOnly Property ScriptLog As String
        Get
            Return _scriptLogger.ToString()
        End Get
    End Property

    Public Property IsLicensed As Boolean Implements IScriptInstance.IsLicensed
        Get
            Return _isLicensedScript
        End Get
        Set(value As Boolean)
            _isLicensedScript = value
        End Set
    End Property

    ''' <summary>
    ''' False only in one case: the instance is waiting on a step (StillProcessing) and no async
    ''' result has arrived yet. For example, StillProcessing with a stored result gives true, and so
    ''' does FrozenUntilRestart.
    ''' </summary>
    Public ReadOnly Property CanBeResumed As Boolean Implements IScriptInstance.CanBeResumed
        Get
            If Me.AsyncScriptStepResult Is Nothing AndAlso Me.CurrentScriptState = ScriptStates.StillProcessing Then
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Read by RegisterStepWait to choose FrozenUntilRestart over StillProcessing.
    ''' </summary>
    Public Property ShutdownInEffect As Boolean Implements IScriptInstance.ShutdownInEffect

    Public Property ScriptTheadId As Integer Implements IScriptInstance.ScriptTheadId
        Get
            Return myThreadId
        End Get
        Set(value As Integer)
            myThreadId = value
        End Set
    End Property

    ''' <summary>
    ''' Preset to CurrentStepIndex + 1 by LoadCurrentStep, moved by JumpToLabel, and committed by
    ''' MoveToNextStep.
    ''' </summary>
    Public Property NextStepIndex As Integer Implements IScriptInstance.NextStepIndex

    ''' <summary>
    ''' Steps of the current function type of the current script. It is replaced by LoadBodySteps
    ''' and by both XML readers.
    ''' </summary>
    Private _stepList As List(Of PackedScript.ScriptStep)
    ''' <summary>
    ''' Every script loaded into this instance, the master and any subscripts, keyed by guid. All of
    ''' them are written into the Scripts node on serialization.
    ''' </summary>
    Private _knownScripts As Dictionary(Of Guid, PackedScript) = New Dictionary(Of Guid, PackedScript)
    Protected myCurrentOperatingSystem As String
    ''' <summary>
    ''' Only read by TargetComputerPassword; it is Protected, so derived classes are the ones that
    ''' can assign it.
    ''' </summary>
    Protected myCurrentComputerPassword As String

    Public ReadOnly Property IsTargetOs64Bit As Boolean Implements IScriptInstance.IsTargetOs64Bit
        Get
            ' Case-sensitive substring match, so "Windows x64" matches and "X64" does not.
            Return Me.TargetOs.IndexOf("x64") >= 0
        End Get
    End Property

    Public ReadOnly Property TargetClientId As String Implements IScriptInstance.TargetClientId
        Get
            ' A script variable @clientid@ overrides the internal %clientid%. With neither
            ' present, the result is the "" that GetInternalVariableValue returns for a missing
            ' name.
            If _scriptVariableDictionary.ContainsKey("@clientid@") Then
                Return GetScriptVariableValue("@clientid@").ToString()
            End If

            Return GetInternalVariableValue("%clientid%").ToString()
        End Get
    End Property

    Public ReadOnly Property TargetComputerId As String Implements IScriptInstance.TargetComputerId
        Get
            ' Same precedence as TargetClientId, but returns "0" when neither variable exists.
            If _scriptVariableDictionary.ContainsKey("@computerid@") Then
                Return GetScriptVariableValue("@computerid@").ToString()
            End If

            If _internalVariableDictionary.ContainsKey("%computerid%") Then
                Return GetInternalVariableValue("%computerid%").ToString()
            End If

            Return "0"
        End Get
    End Property

    Public ReadOnly Property TargetLocationId As String Implements IScriptInstance.TargetLocationId
        Get
            If _scriptVariableDictionary.ContainsKey("@locationid@") Then
                Return GetScriptVariableValue("@locationid@").ToString()
            End If

            Return GetInternalVariableValue("%locationid%").ToString()
        End Get
    End Property

    Public ReadOnly Property CurrentFunctionId As Integer Implements IScriptInstance.CurrentFunctionId
        Get
            ' Reads the step loaded by LoadCurrentStep.
            Return CurrentStepInformation.FunctionId
        End Get
    End Property

    Public Property TargetOs As String Implements IScriptInstance.TargetOs
        Get
            Return myCurrentOperatingSystem
        End Get
        Set(value As String)
            myCurrentOperatingSystem = value
        End Set
    End Property

    Public ReadOnly Property CurrentScriptId As Integer Implements IScriptInstance.CurrentScriptId
        Get
            ' Changes to the subscript's id while one runs, unlike MasterScriptId.
            Return myCurrentScriptId
        End Get
    End Property
    Public Property IsComputerScript As Boolean Implements IScriptInstance.IsComputerScript

    Public ReadOnly Property LoggingScriptId As Integer Implements IScriptInstance.LoggingScriptId
        Get
            ' Returns the master id even while a subscript is running, so all logging goes under
            ' one script id.
            Return MasterScriptId
        End Get
    End Property

    Public ReadOnly Property TargetComputerPassword As String Implements IScriptInstance.TargetComputerPassword
        Get
            Return myCurrentComputerPassword
        End Get
    End Property


    ''' <summary>
    ''' The setter mirrors the depth into %scriptdepth%, the same way CurrentStepIndex mirrors into
    ''' %scriptstep%.
    ''' </summary>
    Public Property CurrentScriptDepth As Integer
        Get
            Return _currentScriptDepth
        End Get

        Set(value As Integer)
            _currentScriptDepth = value
            SetInternalVariableValue("%scriptdepth%", _currentScriptDepth)
        End Set
    End Property

    ''' <summary>
    ''' The setter mirrors the count into %scriptstepcounter%.
    ''' </summary>
    Public Property ScriptStepCounter As Integer
        Get
            Return _totalNumberSteps
        End Get
        Set(value As Integer)
            _totalNumberSteps = value
            SetInternalVariableValue("%scriptstepcounter%", _totalNumberSteps)
        End Set
    End Property

    'Private Subs

    Private Sub InitMe()
        ' Shared setup for both constructors. CurrentStepIndex and NextStepIndex are left at zero
        ' here.
        ScriptStack = New ScriptStack
        CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck
        CurrentScriptState = ScriptStates.NewStep
        _masterScriptGuid = CurrentScriptGuid
        ' The dictionaries must exist before the CurrentScriptDepth and ScriptStepCounter setters
        ' below run, because both setters write internal variables.
        _internalVariableDictionary = New Dictionary(Of String, Object)
        _scriptVariableDictionary = New Dictionary(Of String, Object)
        ScriptStartTime = DateTime.UtcNow
        ShutdownInEffect = False
        CurrentScriptDepth = 1
        ScriptStepCounter = 0
        ' Stored as a string. The deserializing constructor parses it and writes back the
        ' incremented text.
        SetInternalVariableValue("%scriptresumecount%", "0")
    End Sub

    ''' <summary>
    ''' Builds a new run from a packed script. MasterScriptId and the current script id both start
    ''' as that script's id, and the master guid equals the current guid.
    ''' </summary>
    Public Sub New(ps As PackedScript)
        InitMe()
        MasterScriptId = ps.ScriptId

        ' Must follow InitMe, because SafeAddScript copies the script's globals into the script
        ' variable dictionary.
        SafeAddScript(ps)

        Me.CurrentScriptGuid = New Guid(ps.ScriptGuid)
        _masterScriptGuid = CurrentScriptGuid
        myCurrentScriptId = ps.ScriptId
    End Sub


    ''' <summary>
    ''' Rebuilds an instance from SerializeInstanceInformation output.
    ''' DeserializeInstanceInformation clears and refills everything, then the resume counter is
    ''' bumped and the current step is reloaded.
    ''' </summary>
    Public Sub New(searlizedInstance As String)
        InitMe()
        DeserializeInstanceInformation(searlizedInstance)

        Try
            Dim timesResumed As Integer

            ' Example: a saved "2" becomes "3". A value that does not parse as an integer is left
            ' unchanged, and any exception here is swallowed.
            If HasInternalVariable("%scriptresumecount%") Then
                If Integer.TryParse(GetInternalVariableValue("%scriptresumecount%").ToString(), timesResumed) Then
                    timesResumed = timesResumed + 1
                    SetInternalVariableValue("%scriptresumecount%", timesResumed.ToString())
                End If
            End If
        Catch ex As Exception

        End Try
        ' Runs after the counter update so the resume marker and the step reload act on the fully
        ' restored state.
        OnInstanceRestoreFromArchive()
    End Sub

    ''' <summary>
    ''' Clears variables, log, loaded scripts, async result and time recorder. Step position, state,
    ''' depth, ScriptStack and _scriptCallSteps are kept. DeserializeInstanceInformation calls it
    ''' before applying saved nodes.
    ''' </summary>
    Public Sub ResetInstance()
        _scriptVariableDictionary.Clear()
        _internalVariableDictionary.Clear()
        _scriptLogger = New StringBuilder
        _knownScripts.Clear()
        AsyncScriptStepResult = Nothing
        TimeRecorder = Nothing
    End Sub

    Public Sub SetLoggingEnum(value As Integer)
        ' Any value other than 1 or 2, for example 0 or 7, leaves the logging state unchanged.
        Select Case (value)

            Case ScriptLoggingState.LoggingOn
                _currentScriptLoggingState = ScriptLoggingState.LoggingOn
            Case ScriptLoggingState.LoggingOff
                _currentScriptLoggingState = ScriptLoggingState.LoggingOff
        End Select

    End Sub

    Public Function CanSubscriptBeCalled() As Boolean Implements IScriptInstance.CanSubscriptBeCalled
        If HasScriptVariable("@disablerecursioncheck@") Then
            Return True
        End If

        Dim maxScriptDepth As Integer = 15
        If Me.CurrentScriptDepth < maxScriptDepth Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' ScriptGlobals is a list separated by ',' or '|' of name=value pairs. Each value is
    ''' URI-unescaped, so "Path=C%3A%5Ctemp" stores "C:\temp" under the converted name of "path".
    ''' Split on '=' breaks at every '=', and only the text between the first and second is used.
    ''' </summary>
    Private Sub CopyGlobalVariablesIntoScript(loadedScript As PackedScript)

        ' okay so here we go, we need to parse the global variable list

        Try
            Dim listOfvariables = loadedScript.ScriptGlobals.Replace(",", "|").Split("|")

            For Each variableDeclare As String In listOfvariables
                If variableDeclare.Length > 0 Then
                    Dim segments = variableDeclare.Split("=")
                    If segments.Length > 1 Then

                        Try
                            Dim variableName As String = ScriptUtilities.ConvertToScriptVariableName(segments(0).ToLower().Trim())

                            ' Existing variables are never overwritten, so a value already set by
                            ' the caller or an earlier script wins over the global's default.
                            If HasScriptVariable(variableName) = False Then

                                SetScriptVariableValue(variableName, Uri.UnescapeDataString(segments(1).Trim()), Nothing)
                            End If
                        Catch ex As Exception
                            ' A failure on one pair is logged and the loop goes on with the next
                            ' pair.
                            If ProcessingUnit IsNot Nothing Then ProcessingUnit.Host.LogErrorMessage("Script Engine: add global variable error to subscript: " + ex.Message)
                        End Try
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any outer failure, such as a missing ScriptGlobals string, skips every remaining
            ' pair. It is only logged when a ProcessingUnit is attached.
            If ProcessingUnit IsNot Nothing Then ProcessingUnit.Host.LogErrorMessage("Script Engine: Error Loading Global Variables")
        End Try

    End Sub

    ''' <summary>
    ''' Keyed by the guid parsed from ps.ScriptGuid. A second add of the same guid is ignored, so
    ''' globals are copied only on a script's first load. The SyncLock inside SetScriptVariableValue
    ''' re-enters this same lock on the same thread.
    ''' </summary>
    Public Sub SafeAddScript(ps As PackedScript)
        Dim scriptGuid As Guid = New Guid(ps.ScriptGuid)

        SyncLock _lockObject
            If _knownScripts.ContainsKey(scriptGuid) = False Then
                _knownScripts.Add(scriptGuid, ps)
                CopyGlobalVariablesIntoScript(ps)
            End If
        End SyncLock
    End Sub

    Public Sub AddScriptLogMessage(message As String) Implements IScriptInstance.AddScriptLogMessage
        ' Appends without taking _lockObject.
        _scriptLogger.AppendLine(message)
    End Sub

    Public Sub SetVariables(varList As Dictionary(Of String, String))
        For Each key As String In varList.Keys
            If key.StartsWith("%") Then
                SetInternalVariableValue(key, varList(key))
            Else
                SetScriptVariableValue(key, varList(key), Nothing)
            End If
        Next
    End Sub



    ''' <summary>
    ''' Lookup is case-insensitive through lower-casing. A missing name returns "" rather than
    ''' Nothing, so callers can call ToString without a null check; use HasInternalVariable to tell
    ''' a missing name from an empty value.
    ''' </summary>
    Public Function GetInternalVariableValue(variableKey As String) As Object Implements IScriptInstance.GetInternalVariableValue
        variableKey = variableKey.ToLower()

        SyncLock _lockObject
            If _internalVariableDictionary.ContainsKey(variableKey.ToLower()) Then
                Return _internalVariableDictionary.Item(variableKey.ToLower())
            End If
        End SyncLock

        Return ""
    End Function

    ''' <summary>
    ''' Builds a new Hashtable under the lock, so the caller can enumerate it while other threads
    ''' change the dictionary. The values themselves are added as they are.
    ''' </summary>
    Public Function GetInternalVariablesAsHashtable() As Hashtable Implements IScriptInstance.GetInternalVariablesAsHashtable
        Dim myHash As New Hashtable

        SyncLock _lockObject
            For Each key As String In _internalVariableDictionary.Keys
                myHash.Add(key, _internalVariableDictionary.Item(key))
            Next
        End SyncLock


        Return myHash
    End Function
    Public Function GetScriptVariablesAsHashtable() As Hashtable Implements IScriptInstance.GetScriptVariablesAsHashtable
        Dim myHash As New Hashtable

        SyncLock _lockObject
            For Each key As String In _scriptVariableDictionary.Keys
                myHash.Add(key, _scriptVariableDictionary.Item(key))
            Next
        End SyncLock


        Return myHash
    End Function

    ''' <summary>
    ''' Keys are lower-cased by SetInternalVariableValue, and existing entries are overwritten.
    ''' </summary>
    Sub ImportInternalVariables(h As Hashtable) Implements IScriptInstance.ImportInternalVariables
        For Each key As String In h.Keys
            SetInternalVariableValue(key, h(key))
        Next
    End Sub

    Sub ImportScriptVariables(h As Hashtable, host As IScriptProcessingUnitHost) Implements IScriptInstance.ImportScriptVariables
        For Each key As String In h.Keys
            SetScriptVariableValue(key, h(key), host)
        Next
    End Sub

    '  Load variable methods
    Public Function GetScriptVariableValue(variableKey As String) As Object Implements IScriptInstance.GetScriptVariableValue
        ' Same case-insensitive lookup and "" for missing names as GetInternalVariableValue.
        variableKey = variableKey.ToLower()

        SyncLock _lockObject
            If _scriptVariableDictionary.ContainsKey(variableKey.ToLower()) Then
                Return _scriptVariableDictionary.Item(variableKey.ToLower())
            End If
        End SyncLock

        Return ""
    End Function



    ' Save variable methods
    Public Sub SetInternalVariableValue(variableKey As String, variableValue As Object) Implements IScriptInstance.SetInternalVariableValue

        ' Lower-casing makes "%ScriptStep%" and "%scriptstep%" the same entry.
        variableKey = variableKey.ToLower()

        SyncLock _lockObject
            If _internalVariableDictionary.ContainsKey(variableKey.ToLower()) = True Then
                _internalVariableDictionary.Item(variableKey.ToLower()) = variableValue
            Else
                _internalVariableDictionary.Add(variableKey.ToLower(), variableValue)
            End If
        End SyncLock
    End Sub

    Public Sub SetScriptVariableValue(variableKey As String, variableValue As Object, host As IScriptProcessingUnitHost) Implements IScriptInstance.SetScriptVariableValue
        If String.IsNullOrEmpty(variableKey.Trim()) = True OrElse variableKey = "@@" Then
            Return
        End If
        Dim previousComputerId = String.Empty
        variableKey = variableKey.ToLower()

        If Not host Is Nothing AndAlso variableKey = "@computerid@" Then
            'ok now let's make sure the variables that directly change the performance of the system have not changed
            'such as the computer id
            If HasScriptVariable("@computerid@") Then
                previousComputerId = GetScriptVariableValue("@computerid@").ToString()
            End If
        End If
        SyncLock _lockObject
            If _scriptVariableDictionary.ContainsKey(variableKey.ToLower()) = True Then
                _scriptVariableDictionary.Item(variableKey.ToLower()) = variableValue
            Else
                _scriptVariableDictionary.Add(variableKey.ToLower(), variableValue)
            End If
        End SyncLock

        If Not host Is Nothing AndAlso variableKey = "@computerid@" Then
            'ok now let's make sure the variables that directly change the performance of the system have not changed
            'such as the computer id
            If HasScriptVariable("@computerid@") Then
                Dim currentComputerID As String = GetScriptVariableValue("@computerid@").ToString()
                ' The comparison is on text, so "012" replacing "12" counts as a change.
                If previousComputerId <> currentComputerID Then

                    Try
                        Dim newComputerClientid = CInt(currentComputerID)
                        Me.OnTargetComputerChanged(host, newComputerClientid)
                    Catch ex As Exception
                        host.LogErrorMessage("Script Engine: Error processing new computer id: " + ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub
    Public Function HasInternalVariable(variableName As String) As Boolean Implements IScriptInstance.HasInternalVariable

        ' No lock is taken; the name is lower-cased to match how keys are stored.
        Return _internalVariableDictionary.ContainsKey(variableName.ToLower())
    End Function

    Public Function HasScriptVariable(variableName As String) As Boolean Implements IScriptInstance.HasScriptVariable
        Return _scriptVariableDictionary.ContainsKey(variableName.ToLower())
    End Function

    ''' <summary>
    ''' For each variable whose key occurs in the input, ignoring case, every occurrence is
    ''' replaced, internal variables first and then script variables. Keys are regex-escaped and "$"
    ''' in values is doubled, so both are matched and inserted literally. Example: with %scriptstep%
    ''' = 4, "Step %ScriptStep%" becomes "Step 4".
    ''' </summary>
    Public Function DoVariableReplacements(originalString As String) As String Implements IScriptInstance.DoVariableReplacements

        If String.IsNullOrEmpty(originalString) Then
            Return ""
        End If

        ' The presence test uses this lower-cased copy of the original input, so a key that only
        ' appears through an earlier replacement is not expanded.
        Dim clowercased As String = originalString.ToLower()

        SyncLock _lockObject
            For Each key As String In _internalVariableDictionary.Keys

                If clowercased.Contains(key) Then
                    Try

                        ' If reading or replacing a value throws, for example on a Nothing value,
                        ' that key is left unreplaced and the loop continues.
                        originalString = System.Text.RegularExpressions.Regex.Replace(originalString, System.Text.RegularExpressions.Regex.Escape(key), _internalVariableDictionary.Item(key).ToString().Replace("$", "$$"), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Catch ex As Exception

                    End Try
                End If
            Next

            For Each key As String In _scriptVariableDictionary.Keys

                If clowercased.Contains(key) Then
                    Try
                        originalString = System.Text.RegularExpressions.Regex.Replace(originalString, System.Text.RegularExpressions.Regex.Escape(key), _scriptVariableDictionary.Item(key).ToString().Replace("$", "$$"), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                    Catch ex As Exception

                    End Try
                End If
            Next
        End SyncLock
        Return originalString

    End Function

    ''' <summary>
    ''' Returns a copy of the names so callers such as SerializeInstanceInformation can iterate
    ''' without holding the lock.
    ''' </summary>
    Public Function GetAllInternalVariableNames() As List(Of String) Implements IScriptInstance.GetAllInternalVariableNames
        Dim ret As List(Of String) = New List(Of String)

        SyncLock _lockObject
            For Each key As String In _internalVariableDictionary.Keys
                ret.Add(key)
            Next
        End SyncLock


        Return ret
    End Function

    ''' <summary>
    ''' Same copy-under-lock pattern as GetAllInternalVariableNames, for script variables.
    ''' </summary>
    Public Function GetAllScriptVariableNames() As List(Of String) Implements IScriptInstance.GetAllScriptVariableNames
        Dim ret As List(Of String) = New List(Of String)

        SyncLock _lockObject
            For Each key As String In _scriptVariableDictionary.Keys
                ret.Add(key)

            Next
        End SyncLock

        Return ret
    End Function

    Public Sub LoadCurrentStep()

        ' While in InitialCheck, the step comes from the script's InitialCheck block, independent
        ' of _stepList and CurrentStepIndex.
        If CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
            Dim l = CurrentScript.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.InitialCheck)
            ' The InitialCheck block always runs only its first step. An empty block counts as If True.
            CurrentStepInformation = If(l.Count > 0, l(0), New PackedScript.ScriptStep With {.FunctionType = PackedScript.FunctionTypes.InitialCheck, .FunctionId = PackedScript.FunctionIdentifiers.InitialIfTrue})
        Else
            ' Example: with five body steps, CurrentStepIndex 5 is past the end, so the script is
            ' marked finished. Inside a subscript, that means returning to the parent. Otherwise
            ' NextStepIndex is preset to the following step, and JumpToLabel adjusts it from
            ' there.
            If _stepList Is Nothing OrElse CurrentStepIndex >= _stepList.Count Then
                Me.MarkScriptAsFinished()
            Else
                CurrentStepInformation = _stepList.Item(CurrentStepIndex)
                Me.NextStepIndex = Me.CurrentStepIndex + 1
            End If
        End If

        ' Runs on every call, including the call that ends the script.
        Me.ScriptStepCounter = Me.ScriptStepCounter + 1
    End Sub
    ''' <summary>
    ''' Commits NextStepIndex, which may have been changed by JumpToLabel. It then either finishes
    ''' or resets the state to NewStep. This requires _stepList to be loaded.
    ''' </summary>
    Public Sub MoveToNextStep()

        Me.CurrentStepIndex = Me.NextStepIndex

        If Me.CurrentStepIndex >= _stepList.Count Then
            Me.MarkScriptAsFinished()
        Else
            Me.CurrentScriptState = ScriptStates.NewStep
        End If
    End Sub

    ' Script flow methods, two main sets.
    ' These set what to do when an istruction is finished.

    Public Sub RegisterStepWait(token As String)
        ' The token is stored in both cases and saved in the CT node, so a frozen step can be
        ' resumed with the same token later.
        If ShutdownInEffect = True Then
            Me.CurrentScriptState = ScriptStates.FrozenUntilRestart
        Else
            Me.CurrentScriptState = ScriptStates.StillProcessing
        End If

        Me.CurrentToken = token

    End Sub
    ''' <summary>
    ''' Switches from the initial check to a body block of the current script. Index 0 and NewStep
    ''' mean the next LoadCurrentStep reads the first step of that block.
    ''' </summary>
    Public Sub LoadBodySteps(ft As PackedScript.FunctionTypes)
        Me._stepList = Me.CurrentScript.GetScriptStepsForFunctionType(ft)
        Me.CurrentFunctionType = ft
        Me.CurrentStepIndex = 0
        Me.CurrentScriptState = ScriptStates.NewStep

    End Sub

    Public Function RestoreParentScript() As Boolean

        ' Returns false without changing anything when the stack is empty. It also returns false
        ' when the top object is not a saved caller, such as a different object pushed through
        ' PushScriptStackObject.
        If ScriptStack.StackCount = 0 Then
            Return False
        End If

        AddScriptLogMessage(String.Format("End S{0} ", myCurrentScriptId))
        Dim backInfo As ScriptStackObject = ScriptStack.Peek

        If backInfo.ObjectType <> ScriptStackObject.StackObjectTypes.CallingScriptInformation Then
            Return False
        End If
        ' The popped snapshot restores the caller's step, next step, function type, token, guid,
        ' state, id and call-step list, and reloads _stepList for it.
        backInfo = ScriptStack.Pop()

        ' Okay let's restore the script.


        If RevertCurrentScriptInformationFromXml(backInfo.ObjectData) = False Then
            Return False
        End If

        ' Decremented only after a successful revert. If the revert fails, the snapshot has
        ' already been popped and false is returned.
        CurrentScriptDepth -= 1

        If Me.DebuggingInformation IsNot Nothing Then
            ' The debugging trail is a comma-separated list of script ids; dropping the last
            ' segment turns "10,22,37" into "10,22".
            Dim i = Me.DebuggingInformation.ScriptDepth.LastIndexOf(",")
            If i > -1 Then
                Me.DebuggingInformation.ScriptDepth = Me.DebuggingInformation.ScriptDepth.Substring(0, i)
            End If


            Me.DebuggingInformation.CurrentScript = Me.CurrentScriptId
        End If

        ' An empty token means the caller's call step had completed, so the caller moves past it.
        ' A token means the caller was waiting, so it stays StillProcessing on the same step.
        If String.IsNullOrEmpty(CurrentToken) Then
            Me.MoveToNextStep()
        Else
            CurrentScriptState = ScriptStates.StillProcessing
        End If

        ' Refreshes the step details for the now-current index. When the index is past the end,
        ' MoveToNextStep has already finished the script.
        If CurrentStepIndex < _stepList.Count Then
            CurrentStepInformation = _stepList.Item(CurrentStepIndex)

        End If
        Return True
    End Function

    ''' <summary>
    ''' In a subscript, failure returns control to the caller and yields true, unless KillInstance
    ''' is set, which marks the whole instance FinishedFailed. At depth 1 it ends the instance as
    ''' failed and returns false. False is also returned when the parent cannot be restored.
    ''' </summary>
    Public Function FailScript() As Boolean Implements IScriptInstance.FailScript

        If CurrentScriptDepth > 1 Then
            If Not RestoreParentScript() Then
                Return False
            End If

            If Me.KillInstance = True Then
                Me.CurrentScriptState = ScriptStates.FinishedFailed

            End If

            Return True
        End If

        Me.CurrentScriptState = ScriptStates.FinishedFailed
        Return False
    End Function

    ''' <summary>
    ''' Same shape as FailScript. In a subscript, the host records the subscript's time before the
    ''' caller is restored, so ProcessingUnit must be set there. At depth 1 the instance ends as
    ''' succeeded and false is returned.
    ''' </summary>
    Public Function MarkScriptAsFinished() As Boolean Implements IScriptInstance.MarkScriptAsFinished

        If CurrentScriptDepth > 1 Then
            Me.ProcessingUnit.Host.RecordScriptTime(Me)

            If Not RestoreParentScript() Then
                Return False
            End If


            Return True
        End If

        Me.CurrentScriptState = ScriptStates.FinishedSucceeded
        Return False
    End Function

    ''' <summary>
    ''' A label is a ScriptNote step whose ParamOne starts with ":". The comparison ignores case and
    ''' includes the colon, so ":Retry" matches ":retry" and "retry" matches nothing. The first
    ''' match wins, and -1 means none.
    ''' </summary>
    Public Function FindLabelIndex(label As String) As Integer Implements IScriptInstance.FindLabelIndex
        For n As Integer = 0 To _stepList.Count() - 1
            If _stepList(n).FunctionId = PackedScript.FunctionIdentifiers.ScriptNote Then
                If _stepList(n).ParamOne.StartsWith(":") Then
                    If _stepList(n).ParamOne.ToLower() = label.ToLower() Then
                        Return n
                    End If
                End If
            End If
        Next
        Return -1
    End Function


    Public Function GetCurrentTargetComputerId(Optional checkInternalVariables As Boolean = True, Optional computerIdOnError As Integer = -9999) As Integer
        Dim returnComputerId As Integer = computerIdOnError
        If _scriptVariableDictionary.ContainsKey("@computerid@") = True Then

            If Integer.TryParse(_scriptVariableDictionary.Item("@computerid@").ToString(), returnComputerId) = False Then
                Return computerIdOnError
            End If

        ElseIf _internalVariableDictionary.ContainsKey("%computerid%") = True Then
            If checkInternalVariables Then
                If Integer.TryParse(_internalVariableDictionary("%computerid%").ToString(), returnComputerId) = False Then
                    Return computerIdOnError
                End If
            End If
        End If

        Return returnComputerId
    End Function


    Public Function GetScriptVerbosity() As Integer


        Dim verbosityLevel As Integer = 0


        ' Missing or unparseable values give 0, and the rest are clamped to 0..2; for example, "5"
        ' gives 2 and "-3" gives 0.
        If _internalVariableDictionary.ContainsKey("%scriptverbosity%") = True Then

            If Integer.TryParse(_internalVariableDictionary("%scriptverbosity%").ToString(), verbosityLevel) = False Then
                Return 0
            End If

            If verbosityLevel < 0 Then
                verbosityLevel = 0
            End If
            If verbosityLevel > 2 Then
                verbosityLevel = 2

            End If
        End If

        Return verbosityLevel
    End Function

    Protected Function JumpToLabel(jumpInformation As String) As Boolean Implements IScriptInstance.JumpToLabel
        ' "0" or an empty string ends the current script and returns false, so a relative jump of
        ' zero never happens.
        If jumpInformation = "0" OrElse jumpInformation = "" Then
            Me.MarkScriptAsFinished()
            Return False
        End If

        Dim jumpDistance As Integer

        ' A number is a relative jump from NextStepIndex, which is already one past the current
        ' step. Example: at step 4, NextStepIndex is 5, so "3" gives 8 and "-2" gives 3.
        ' MoveToNextStep then applies it.
        If Integer.TryParse(jumpInformation, jumpDistance) = True Then

            Me.NextStepIndex = Me.NextStepIndex + jumpDistance
            Return True
        End If


        ' Anything else is treated as a label and becomes an absolute index; an unknown label
        ' throws.
        jumpDistance = FindLabelIndex(jumpInformation)

        If jumpDistance >= 0 Then
            Me.NextStepIndex = jumpDistance
            Return True
        End If

        Throw New Exception("Label not found: " + jumpInformation)
    End Function

    Public Sub IndicateLongProcessFinished() Implements IScriptInstance.IndicateLongProcessFinished
        ' Puts the instance back on the processing unit's queue; it does nothing when no unit is
        ' attached.
        If Not ProcessingUnit Is Nothing Then
            ProcessingUnit.EnqueueInstance(Me, True)

        End If

    End Sub

    Public Sub IndicateAynchronousStepFinished(result As ScriptFunctionResult) Implements IScriptInstance.IndicateAynchronousStepFinished
        If Not ProcessingUnit Is Nothing Then
            ' The result is stored only when a unit is attached, so the queued instance finds it
            ' when it runs again.
            Me.AsyncScriptStepResult = result
            ProcessingUnit.EnqueueInstance(Me, True)
        End If
    End Sub


    ' Script Call Stack
    Public Function PopScriptCallStepIndex() As Integer Implements IScriptInstance.PopScriptCallStepIndex

        ' Returns -1 when no index has been pushed.
        Dim ret As Integer = (-1)
        If (_scriptCallSteps.Count > 0) Then
            ret = _scriptCallSteps.Item(_scriptCallSteps.Count - 1)
            _scriptCallSteps.RemoveAt(_scriptCallSteps.Count - 1)
        End If

        Return ret
    End Function


    Public Sub PushScriptCallStepIndex(stepIndex As Integer) Implements IScriptInstance.PushScriptCallStepIndex
        _scriptCallSteps.Add(stepIndex)
    End Sub

    ''' <summary>
    ''' Order matters here. The script is added first so the CurrentScript lookup for the new guid
    ''' succeeds. The caller's position is saved before any field changes, and depth rises only
    ''' after the push. _stepList still holds the caller's steps until LoadBodySteps runs for the
    ''' subscript.
    ''' </summary>
    Public Sub OnCallSubscript(ps As PackedScript)
        SafeAddScript(ps)
        Me.ScriptStack.PushCurrentScriptInformation(StoreCurrentScriptInformationInXml())
        CurrentScriptDepth += 1
        Me.CurrentScriptGuid = New Guid(ps.ScriptGuid)
        Me.CurrentToken = ""
        Me.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck
        Me.CurrentScriptState = ScriptStates.NewStep
        myCurrentScriptId = ps.ScriptId
        AddScriptLogMessage(String.Format("Start S{0} ", myCurrentScriptId))


        If Me.DebuggingInformation IsNot Nothing Then
            ' Extends the id trail, so "10,22" becomes "10,22,37"; RestoreParentScript removes the
            ' last segment again.
            Me.DebuggingInformation.ScriptDepth = String.Format("{0},{1}", Me.DebuggingInformation.ScriptDepth, ps.ScriptId)
            Me.DebuggingInformation.CurrentScript = ps.ScriptId
        End If
    End Sub

    ''' <summary>
    ''' Setting InnerText escapes XML markup characters, so any text round-trips through the
    ''' document.
    ''' </summary>
    Private Sub AddNodeAndValue(ByVal doc As XmlDocument, ByVal parentNode As XmlElement, ByVal nodeName As String, nodeValue As String)
        Dim thisNode As XmlElement = doc.CreateElement(nodeName)
        thisNode.InnerText = nodeValue
        parentNode.AppendChild(thisNode)
    End Sub

    ''' <summary>
    ''' Writes a VN element and then a value element as siblings, not nested;
    ''' GetVariablesFromXmlNode depends on this pairing by position.
    ''' </summary>
    Private Sub StoreVariableValue(ByVal doc As XmlDocument, ByVal parentNode As XmlElement, variableName As String, variable As Object)

        Dim vn = doc.CreateElement("VN")
        vn.InnerText = variableName
        parentNode.AppendChild(vn)

        Dim varType As XmlElement


        ' A DataSet is written with WriteXml into a DS element and read back with ReadXml.
        If TypeOf (variable) Is DataSet Then

            Dim tDataSet = CType(variable, DataSet)
            varType = doc.CreateElement("DS")
            Using E1 As New System.IO.StringWriter()
                tDataSet.WriteXml(E1)
                E1.Flush()
                varType.InnerText = E1.ToString
            End Using
        Else
            ' Every other value is stored as its ToString text and comes back as a String, so an
            ' Integer 5 is restored as "5".
            varType = doc.CreateElement("ST")
            varType.InnerText = variable.ToString()
        End If


        parentNode.AppendChild(varType)

    End Sub

    ''' <summary>
    ''' A smaller snapshot used when entering a subscript: position, token, guid, state, id and call
    ''' steps only. Variables are not saved, so values a subscript sets are still visible to the
    ''' caller after it returns.
    ''' </summary>
    Private Function StoreCurrentScriptInformationInXml() As String
        Dim myDoc As XmlDocument
        myDoc = New XmlDocument()
        Dim rootNode As XmlElement = myDoc.CreateElement(NodeCurrentScriptInforamtion)

        myDoc.AppendChild(rootNode)

        AddNodeAndValue(myDoc, rootNode, NodeCurrentStep, Me.CurrentStepIndex.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeNextStep, Me.NextStepIndex.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentFunctionType, CInt(Me.CurrentFunctionType).ToString())

        Dim tokenNode As XmlElement = myDoc.CreateElement(NodeCurrentToken)

        ' The CT element is written even without a token, so reverting always overwrites
        ' CurrentToken.
        If String.IsNullOrEmpty(Me.CurrentToken) = False Then
            tokenNode.InnerText = Me.CurrentToken
        End If

        rootNode.AppendChild(tokenNode)
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptGuid, Me.CurrentScriptGuid.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptState, CInt(Me.CurrentScriptState).ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptId, Me.CurrentScriptId.ToString())
        ' Example: call steps [3, 7] are saved as "3,7". Without this node, reverting leaves
        ' _scriptCallSteps as it is.
        If _scriptCallSteps.Count > 0 Then

            AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptCall, String.Join(",", _scriptCallSteps.ConvertAll(Of String)(Function(i) i.ToString()).ToArray()))
        End If
        Return myDoc.OuterXml
    End Function

    ''' <summary>
    ''' Applies each child by element name and ignores unknown names. The property setters are used,
    ''' so mirrored internal variables are updated. A bad value throws partway through; fields
    ''' already applied stay changed, the error is logged if a unit is attached, and false is
    ''' returned.
    ''' </summary>
    Private Function RevertCurrentScriptInformationFromXml(xmlString As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument

            xmlDoc.LoadXml(xmlString)
            Dim node As XmlNode
            node = xmlDoc.DocumentElement.FirstChild

            Do While Not node Is Nothing
                Dim name As String = node.Name


                Select Case name
                    Case NodeCurrentStep
                        CurrentStepIndex = CType(node.InnerText, Integer)
                    Case NodeNextStep
                        NextStepIndex = CType(node.InnerText, Integer)
                    Case NodeCurrentFunctionType
                        ' The integer text is converted to the enum through CType.
                        CurrentFunctionType = CType(node.InnerText, Integer)
                    Case NodeCurrentToken
                        CurrentToken = node.InnerText
                    Case NodeCurrentScriptGuid
                        CurrentScriptGuid = New Guid(node.InnerText)
                    Case NodeCurrentScriptState
                        CurrentScriptState = CType(node.InnerText, Integer)
                    Case NodeCurrentScriptId
                        myCurrentScriptId = CType(node.InnerText, Integer)
                    Case NodeCurrentScriptCall

                        ' The list is cleared before refilling; empty or non-numeric parts are
                        ' skipped.
                        Dim sp = node.InnerText.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        _scriptCallSteps.Clear()
                        For Each part As String In sp
                            Dim parsedInt As Integer = (0)
                            If System.Int32.TryParse(part, parsedInt) = True Then
                                _scriptCallSteps.Add(parsedInt)
                            End If
                        Next


                End Select

                node = node.NextSibling
            Loop

            ' Must follow the loop because it depends on both the restored guid and the restored
            ' function type.
            _stepList = Me.CurrentScript.GetScriptStepsForFunctionType(CurrentFunctionType)

            Return True
        Catch ex As Exception
            If ProcessingUnit IsNot Nothing Then ProcessingUnit.Host.LogErrorMessage("Script Engine: Error reverting script information from XML:" + ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the full instance: the position fields, master guid and id, thread id, startup
    ''' computer id, log, depth, step counter, instance id, both variable sets, async result, time
    ''' recorder and every loaded script. The string constructor reads this format back.
    ''' </summary>
    Public Function SerializeInstanceInformation() As String
        Dim myDoc As XmlDocument
        myDoc = New XmlDocument()
        Dim rootNode As XmlElement = myDoc.CreateElement(NodeCurrentScriptInforamtion)
        myDoc.AppendChild(rootNode)

        AddNodeAndValue(myDoc, rootNode, NodeCurrentStep, Me.CurrentStepIndex.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeNextStep, Me.NextStepIndex.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentFunctionType, CInt(Me.CurrentFunctionType).ToString())

        Dim tokenNode As XmlElement = myDoc.CreateElement(NodeCurrentToken)

        If String.IsNullOrEmpty(Me.CurrentToken) = False Then
            tokenNode.InnerText = Me.CurrentToken
        End If

        rootNode.AppendChild(tokenNode)
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptState, CInt(Me.CurrentScriptState).ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptGuid, Me.CurrentScriptGuid.ToString())


        AddNodeAndValue(myDoc, rootNode, NodeMasterScriptGuid, _masterScriptGuid.ToString())

        AddNodeAndValue(myDoc, rootNode, NodeThreadId, myThreadId.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptId, myCurrentScriptId.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeMasterScriptId, Me.MasterScriptId.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeStartupComputerId, Me.StartupComputerId.ToString())

        AddNodeAndValue(myDoc, rootNode, NodeScriptLogger, _scriptLogger.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeCurrentScriptDepth, Me.CurrentScriptDepth.ToString())


        AddNodeAndValue(myDoc, rootNode, NodeTotalNumberSteps, Me.ScriptStepCounter.ToString())
        AddNodeAndValue(myDoc, rootNode, NodeScriptInstanceID, Me.ScriptInstanceID.ToString())

        '*************************************************************************************
        ' ok now let's do the damn variable serialization
        '*************************************************************************************
        Dim internalVariablesNode As XmlElement
        internalVariablesNode = myDoc.CreateElement(NodeInternalVariables)
        rootNode.AppendChild(internalVariablesNode)

        ' Names are copied first; each value is then read with its own lock.
        For Each vName As String In Me.GetAllInternalVariableNames()

            StoreVariableValue(myDoc, internalVariablesNode, vName, GetInternalVariableValue(vName))

        Next

        ' script variables
        Dim scriptVariablesNode As XmlElement
        scriptVariablesNode = myDoc.CreateElement(NodeScriptVariables)
        rootNode.AppendChild(scriptVariablesNode)

        For Each vName As String In Me.GetAllScriptVariableNames()
            StoreVariableValue(myDoc, scriptVariablesNode, vName, GetScriptVariableValue(vName))
        Next

        ' Async step result
        If Not AsyncScriptStepResult Is Nothing Then
            ' Stored as the text produced by the result's own PipeSerialize, and read back with
            ' PipeDeserialize.
            AddNodeAndValue(myDoc, rootNode, NodeAsyncStepResult, AsyncScriptStepResult.PipeSerialize())
        End If

        ' Time recorder
        If Not TimeRecorder Is Nothing Then
            AddNodeAndValue(myDoc, rootNode, NodeTimeRecorder, TimeRecorder.PipeSerialize())
        End If

        Dim knownScriptsNode As XmlElement
        ' Each Script element holds Guid and Xml children. On load, only Xml is used, and the guid
        ' is taken again from the rebuilt script.
        knownScriptsNode = myDoc.CreateElement("Scripts")
        rootNode.AppendChild(knownScriptsNode)

        For Each scriptGuid As Guid In _knownScripts.Keys

            Dim thisScriptNode As XmlElement = myDoc.CreateElement("Script")
            knownScriptsNode.AppendChild(thisScriptNode)
            AddNodeAndValue(myDoc, thisScriptNode, "Guid", scriptGuid.ToString())
            AddNodeAndValue(myDoc, thisScriptNode, "Xml", _knownScripts(scriptGuid).ConvertToXml())
        Next

        Return myDoc.OuterXml


    End Function

    ''' <summary>
    ''' Reads name/value pairs: the name is taken from one node and the value from its next sibling.
    ''' A DS node is rebuilt as a DataSet and anything else as text. A trailing name without a value
    ''' is ignored. Script variables are set without a host, so no computer-change hook fires. Any
    ''' exception silently stops the rest of the group, and pairs already read are kept.
    ''' </summary>
    Private Sub GetVariablesFromXmlNode(parentNode As XmlNode, isInternalVariable As Boolean)
        Try

            Dim node As XmlNode = parentNode.FirstChild

            Do While Not node Is Nothing
                ' Only position decides the pairing; the element name of the name node is not
                ' checked.
                Dim variableName As String = node.InnerText
                node = node.NextSibling
                If Not node Is Nothing Then


                    Dim variableDataSet As DataSet
                    Dim variableValue As Object


                    If node.Name = "DS" Then

                        variableDataSet = New DataSet

                        Using E3 As New System.IO.StringReader(node.InnerText)
                            variableDataSet.ReadXml(E3)
                        End Using

                        variableValue = variableDataSet

                    Else
                        variableValue = node.InnerText
                    End If
                    If isInternalVariable Then
                        SetInternalVariableValue(variableName, variableValue)
                    Else
                        SetScriptVariableValue(variableName, variableValue, Nothing)
                    End If
                    node = node.NextSibling
                End If
            Loop

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only the Xml child of each Script element is parsed. SafeAddScript copies globals only into
    ''' variables that do not exist yet. SerializeInstanceInformation writes Scripts after both
    ''' variable groups, so restored values take precedence over the global defaults.
    ''' </summary>
    Private Sub GetScriptsFromXmlNode(node As XmlNode)

        Dim scriptNodes As XmlNode = node.FirstChild

        Do While Not scriptNodes Is Nothing
            Dim nodeLevelOne As XmlNode = scriptNodes.FirstChild

            Do While Not nodeLevelOne Is Nothing

                Dim name As String = nodeLevelOne.Name

                If name = "Xml" Then
                    Dim ps As PackedScript = New PackedScript
                    ps.RevertFromXmlString(nodeLevelOne.InnerText)
                    SafeAddScript(ps)
                End If

                nodeLevelOne = nodeLevelOne.NextSibling
            Loop


            scriptNodes = scriptNodes.NextSibling
        Loop

    End Sub

    Private Function DeserializeInstanceInformation(xmlString As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument

            ' ResetInstance runs only after the XML has parsed, so malformed input leaves the
            ' InitMe state in place.
            xmlDoc.LoadXml(xmlString)
            ' This also removes the %scriptresumecount% set by InitMe, so afterwards it exists
            ' only if the saved variables contained it.
            ResetInstance()
            Dim node As XmlNode
            node = xmlDoc.DocumentElement.FirstChild


            Do While Not node Is Nothing
                Dim name As String = node.Name


                Select Case name
                    Case NodeCurrentStep
                        ' The step, depth and counter setters write mirrored internal variables; a
                        ' later IV node then overwrites them with the saved values.
                        CurrentStepIndex = CType(node.InnerText, Integer)
                    Case NodeScriptInstanceID
                        ScriptInstanceID = CType(node.InnerText, Integer)
                    Case NodeNextStep
                        NextStepIndex = CType(node.InnerText, Integer)
                    Case NodeCurrentFunctionType
                        CurrentFunctionType = CType(node.InnerText, Integer)
                    Case NodeCurrentToken
                        CurrentToken = node.InnerText
                    Case NodeCurrentScriptState
                        CurrentScriptState = CType(node.InnerText, Integer)
                    Case NodeCurrentScriptGuid
                        CurrentScriptGuid = New Guid(node.InnerText)
                    Case NodeMasterScriptGuid
                        _masterScriptGuid = New Guid(node.InnerText)
                    Case NodeThreadId
                        myThreadId = CType(node.InnerText, Integer)
                    Case NodeCurrentScriptId
                        myCurrentScriptId = CType(node.InnerText, Integer)
                    Case NodeMasterScriptId
                        Me.MasterScriptId = CType(node.InnerText, Integer)
                    Case NodeStartupComputerId
                        Me.StartupComputerId = CType(node.InnerText, Integer)
                    Case NodeScriptLogger
                        ' Appending is enough because ResetInstance has just replaced the builder.
                        _scriptLogger.Append(node.InnerText)
                    Case NodeCurrentScriptDepth
                        CurrentScriptDepth = CType(node.InnerText, Integer)
                    Case NodeTotalNumberSteps
                        ScriptStepCounter = CType(node.InnerText, Integer)
                    Case NodeInternalVariables
                        GetVariablesFromXmlNode(node, True)
                    Case NodeScriptVariables
                        GetVariablesFromXmlNode(node, False)
                    Case NodeAsyncStepResult
                        AsyncScriptStepResult = New ScriptFunctionResult
                        AsyncScriptStepResult.PipeDeserialize(node.InnerText)
                    Case NodeTimeRecorder
                        ' ResetInstance has cleared the recorder, so a ScriptTimeRecorder is
                        ' created to read into.
                        If TimeRecorder Is Nothing Then
                            TimeRecorder = New ScriptTimeRecorder
                        End If

                        TimeRecorder.PipeDeserialize(node.InnerText)

                    Case "Scripts"
                        GetScriptsFromXmlNode(node)

                End Select

                node = node.NextSibling
            Loop

            ' Needs the Scripts node to have loaded the current guid; otherwise CurrentScript
            ' throws, the error is caught, and false is returned. The constructor does not look at
            ' this result.
            _stepList = Me.CurrentScript.GetScriptStepsForFunctionType(CurrentFunctionType)

            Return True
        Catch ex As Exception
            If ProcessingUnit IsNot Nothing Then ProcessingUnit.Host.LogErrorMessage("Script Engine: Error reverting script information from XML:" + ex.Message)
        End Try
        Return False
    End Function

    Public Sub OnInstanceRestoreFromArchive()

        ' Marks in the log where a resumed run continues.
        _scriptLogger.AppendLine("--- RESUMING SCRIPT ---")

        ' An async result still in StepProcessing is converted back into a wait: its ResultData
        ' becomes the token, and the result is dropped, so CanBeResumed is false until a new
        ' result arrives.
        If Not Me.AsyncScriptStepResult Is Nothing AndAlso Me.AsyncScriptStepResult.ResultCode = ScriptFunctionResult.ResultCodes.StepProcessing Then
            Me.CurrentScriptState = ScriptStates.StillProcessing
            Me.CurrentToken = Me.AsyncScriptStepResult.ResultData
            Me.AsyncScriptStepResult = Nothing
        End If
        ' Reloads CurrentStepInformation, which is not serialized. For a body step this also
        ' resets NextStepIndex to CurrentStepIndex + 1 and adds one to ScriptStepCounter.
        LoadCurrentStep()
    End Sub

    ''' <summary>
    ''' Overridable hooks with empty bodies here.
    ''' </summary>
    Public Overridable Sub OnBeforeInstanceStart(host As IScriptProcessingUnitHost)
    End Sub

    Public Overridable Sub OnTargetComputerChanged(host As IScriptProcessingUnitHost, computerId As Integer)
    End Sub

    Public Overridable Sub OnScriptTrulyFinished(host As IScriptProcessingUnitHost)
    End Sub

    Public Overridable Function OnActuateLoadNewStep(host As IScriptProcessingUnitHost) As Boolean
        ' Returns false in this class.
        Return False
    End Function

    Public Property ActuateNewStepOverrideResult As Boolean
    Public Property StartupClientId As Integer Implements IScriptInstance.StartupClientId

    Public Property StartupComputerId As Integer Implements IScriptInstance.StartupComputerId

    Public Property StartupIsComputerScript As Integer Implements IScriptInstance.StartupIsComputerScript

    Public Property StartupIsMasterScript As Integer Implements IScriptInstance.StartupIsMasterScript

    Public Property StartupParams As String Implements IScriptInstance.StartupParams

    Public Property StartupPendingScriptId As Integer Implements IScriptInstance.StartupPendingScriptId

    Public Property StartupScriptId As Integer Implements IScriptInstance.StartupScriptId


    Public Property LastSnaphost As String

    Public Sub TakeSnapshot() Implements IScriptInstance.TakeSnapshot

        ' The stored text is the same format the string constructor accepts, so a snapshot can
        ' rebuild an instance.
        Me.LastSnaphost = SerializeInstanceInformation()
    End Sub


    Public Property DebuggingInformation As ScriptDebuggingInformation Implements IScriptInstance.DebuggingInformation

    Public Function PeekScriptStack() As ScriptStackObject Implements IScriptInstance.PeekScriptStack
        ' These members pass straight through to ScriptStack; RestoreParentScript uses the same
        ' stack.
        Return ScriptStack.Peek()

    End Function

    Public Function PopScriptStack() As ScriptStackObject Implements IScriptInstance.PopScriptStack
        Return ScriptStack.Pop()
    End Function

    Public Sub PushScriptStackObject(so As ScriptStackObject) Implements IScriptInstance.PushScriptStackObject

        ScriptStack.PushScriptStackObject(so)
    End Sub

    Public ReadOnly Property ScriptStackCount As Integer Implements IScriptInstance.ScriptStackCount
        Get
            Return ScriptStack.StackCount

        End Get
    End Property

    ''' <summary>
    ''' Saved as the SII node and restored by DeserializeInstanceInformation.
    ''' </summary>
    Public Property ScriptInstanceID As Integer Implements IScriptInstance.ScriptInstanceID


End Class
