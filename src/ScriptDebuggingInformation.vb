' Holds the debugging setup and runtime snapshot of a script run, and converts both to and from
' XML strings. Per-step breakpoints and command overrides live in a dictionary keyed by script id
' and then by a (section, step) pair; GetDebuggingInformationStringForDatabase writes that
' dictionary out and SetDebuggingInformationFromDatabase rebuilds it. Runtime status fields and
' two Hashtables of variable values, each locked on itself while written or serialized, pass
' through GetRuntimeInformationForDatabase and SetRuntimeInformationFromDatabase. The Do* setters
' keep the control requests consistent with each other, a separate pending table queues variable
' edits until GetVariableChanges drains it, and shared helpers pack script start arguments into a
' pipe-delimited string.
Imports System.Xml
Imports VelbeNor.StringUtilities

Public Class ScriptDebuggingInformation

    ''' <summary>
    ''' Serialized by name through ToString and read back with Enum.Parse, so renaming a member
    ''' changes the stored text and makes older stored text fail to parse.
    ''' </summary>
    Public Enum CurrentDebuggingState
        Unknown = 0
        WaitingOnTrigger = 1
        DoNextStep = 2
        GoToNextBreakPoint = 3
        FinishingScript = 4
        KillingScript = 5
        FinishedNormally = 6
        FinishedOnError = 7
    End Enum


    ''' <summary>
    ''' Per-step settings; a new instance means no breakpoint and no override, which is also what
    ''' lookups of unknown steps return.
    ''' </summary>
    Class StepDebuggingInformation
        Public Property IsBreakPoint() As Boolean
        Public Property CommandOverrideCode() As Integer
        Public Property CommandOverrideOutput() As String
        ''' <summary>
        ''' True for any code other than CommandOverrideNone, so both CommandOverrideSuccess (1) and
        ''' CommandOverrideFailure (2) count as an override.
        ''' </summary>
        Public ReadOnly Property IsCommandOverride() As Boolean
            Get
                Return CommandOverrideCode <> CommandOverrideNone
            End Get
        End Property
        Public Sub New()
            IsBreakPoint = False
            CommandOverrideCode = CommandOverrideNone
        End Sub
    End Class


    Private Class ScriptDebugInfo
        ''' <summary>
        ''' KeyValuePair is a structure, so two keys built from the same section and step compare
        ''' equal and find the same entry.
        ''' </summary>
        Property StepDebuggingInfo As New Dictionary(Of KeyValuePair(Of Integer, Integer), StepDebuggingInformation)
        Property ScriptId As Integer
    End Class


    Public Class ScriptStartInformation
        Property ScriptId As Integer
        Property UserId As Integer
        Property TargetType As Integer
        Property TargetId As Integer
        ''' <summary>
        ''' GroupId and Parameters start at 0 and an empty string, so a freshly constructed instance
        ''' has defined values for both.
        ''' </summary>
        Property GroupId As Integer = 0
        Property Parameters As String = ""
    End Class


    Public Const CommandOverrideNone As Integer = 0
    Public Const CommandOverrideSuccess As Integer = 1
    Public Const CommandOverrideFailure As Integer = 2

    ''' <summary>
    ''' Section codes used as the first half of a step key; for ScriptSectionIfStatement,
    ''' SetStepDebuggingInformation stores every step under number 1.
    ''' </summary>
    Public Const ScriptSectionIfStatement As Integer = 1
    Public Const ScriptSectionThen As Integer = 2
    Public Const ScriptSectionElse As Integer = 3

    Public Const DebuggingRootNode As String = "DebuggingInformation"
    Public Const DebuggingScriptsNode As String = "Scripts"
    Public Const DebuggingScriptNode As String = "Script"
    Public Const DebuggingScriptIdNode As String = "ScriptId"
    Public Const DebuggingStepsNode As String = "Steps"
    Public Const DebuggingStepNode As String = "Step"
    Public Const DebuggingStepNodeSection As String = "Section"
    Public Const DebuggingStepNodeNumber As String = "Number"
    Public Const DebuggingStepNodeBreakPoint As String = "BreakPoint"
    Public Const DebuggingStepNodeCommandOverride As String = "CommandOverride"
    Public Const DebuggingStepNodeCommandOutput As String = "CommandOutput"

    Public Const RuntimeRootNode As String = "RuntimeInformation"
    Public Const RuntimeStatusNode As String = "Status"
    Public Const RuntimeCurrentStateNode As String = "CurrentState"
    Public Const RuntimeThreadIdNode As String = "ThreadId"
    Public Const RuntimeCurrentScript As String = "CurrentScript"
    Public Const RuntimeCurrentSection As String = "CurrentSection"
    Public Const RuntimeCurrentStep As String = "CurrentStep"
    Public Const RuntimeInternalVariablesNode As String = "InternalVariables"
    Public Const RuntimeScriptVariablesNode As String = "ScriptVariables"
    Public Const RuntimeVariableNode As String = "Variable"
    Public Const RuntimeVariableNameNode As String = "VariableName"
    ''' <summary>
    ''' The element names below are matched by name when status fields are read back, so changing a
    ''' value breaks reading of strings that were already stored.
    ''' </summary>
    Public Const RuntimeVariableValueNode As String = "VariableName"
    Public Const RuntimeVarableValueCanChange As String = "CanChange"
    Public Const RuntimeScriptDepth As String = "ScriptDepth"
    Public Const RuntimeLastDebugInforCounter As String = "LastDebugCounter"

    ''' <summary>
    ''' Value of one variable as shown while debugging; CanChange is False for values that cannot be
    ''' shown as text, such as a DataSet.
    ''' </summary>
    Class ScriptVariableValue
        Property VariableValue As String
        Property CanChange As Boolean = True
        Public Sub New()
        End Sub
        Public Sub New(v As String, cc As Boolean)
            VariableValue = v
            CanChange = cc
        End Sub
        ''' <summary>
        ''' Returns the stored text, so code that formats the object directly sees the variable
        ''' value.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return VariableValue
        End Function
    End Class

    Private _scriptId As Integer
    Private _userId As Integer
    Private _threadId As Integer

    Private _currentScript As Integer
    Private _currentSection As Integer
    Private _currentStep As Integer

    ''' <summary>
    ''' Script id to that script's step table; entries are created on demand by
    ''' SetStepDebuggingInformation.
    ''' </summary>
    Private _scriptDeguggingInfo As New Dictionary(Of Integer, ScriptDebugInfo)

    Private _doNextStep As Boolean = False
    Private _doNextBreakpoint As Boolean = False
    Private _doFinishScript As Boolean = False
    Private _doKillScript As Boolean = False

    ''' <summary>
    ''' Both tables map a variable name to a ScriptVariableValue; writers and the serializer lock on
    ''' the table object itself.
    ''' </summary>
    Private _internalVariables As New Hashtable
    Private _scriptVarables As New Hashtable

    ''' <summary>
    ''' Queued edits keyed by variable name, holding the raw object values, not ScriptVariableValue
    ''' wrappers.
    ''' </summary>
    Private _pendingVariableChanges As New Hashtable

    Private _currentDebuggingState As CurrentDebuggingState
    ''' <summary>
    ''' Kept as text and written with ToString, so the runtime XML carries whatever string the
    ''' caller stored here.
    ''' </summary>
    Private _scriptDepth As String

    Private _lastDebugCounter As Integer = 0

#Region "Public Properties"

    Property ScriptId() As Integer
        Get
            Return _scriptId
        End Get
        Set(value As Integer)
            _scriptId = value
        End Set
    End Property

    Property UserId() As Integer
        Get
            Return _userId
        End Get
        Set(value As Integer)
            _userId = value
        End Set
    End Property

    Property ThreadId() As Integer
        Get
            Return _threadId
        End Get
        Set(value As Integer)
            _threadId = value
        End Set
    End Property

    Property CurrentScript() As Integer
        Get
            Return _currentScript
        End Get
        Set(value As Integer)
            _currentScript = value
        End Set
    End Property

    Property CurrentSection() As Integer
        Get
            Return _currentSection
        End Get
        Set(value As Integer)
            _currentSection = value
        End Set
    End Property

    Property CurrentStep() As Integer
        Get
            Return _currentStep
        End Get
        Set(value As Integer)
            _currentStep = value
        End Set
    End Property

    Property DoNextStep() As Boolean
        Get
            Return _doNextStep
        End Get
        Set(value As Boolean)
            ' A single-step request is ignored while a run to the next breakpoint is pending; for
            ' example, with DoNextBreakpoint True, setting DoNextStep = True leaves it False,
            ' while setting it False always goes through.
            If value AndAlso DoNextBreakpoint Then Return
            _doNextStep = value
        End Set
    End Property

    Property DoKillScript() As Boolean
        Get
            Return _doKillScript
        End Get
        Set(value As Boolean)
            _doKillScript = value
            ' A kill request cancels every other pending request; setting the other flags
            ' afterwards does not clear the kill flag.
            If value Then
                DoNextBreakpoint = False
                DoNextStep = False
                DoFinishScript = False
            End If
        End Set
    End Property

    Property DoNextBreakpoint() As Boolean
        Get
            Return _doNextBreakpoint
        End Get
        Set(value As Boolean)
            _doNextBreakpoint = value
            ' Setting this True clears any single-step request, so together with the DoNextStep
            ' setter the two requests are never both True through these setters.
            If _doNextBreakpoint Then
                DoNextStep = False
            End If
        End Set
    End Property

    Property DoFinishScript() As Boolean
        Get
            Return _doFinishScript
        End Get
        Set(value As Boolean)
            _doFinishScript = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps a raw value for display: an existing ScriptVariableValue is returned as is, a DataSet
    ''' becomes "&lt;N/A&gt;" marked read-only, and anything else is stored as its ToString text. A
    ''' Nothing value reaches o.ToString() and throws.
    ''' </summary>
    Private Function ConvertToScriptVariableValue(o As Object) As ScriptVariableValue
        If TypeOf o Is ScriptVariableValue Then
            Return DirectCast(o, ScriptVariableValue)
        Else
            Dim svv As New ScriptVariableValue
            If TypeOf o Is DataSet Then
                svv.VariableValue = "<N/A>"
                svv.CanChange = False
            Else
                svv.VariableValue = o.ToString()
            End If
            Return svv
        End If
    End Function

    Public Sub SetInternalVariable(variableName As String, variableValue As Object)
        ' Conversion and insertion happen under the table lock so the serializer never sees a
        ' half-updated table; an existing name is overwritten, so the last value set wins.
        SyncLock _internalVariables
            Dim svv As ScriptVariableValue = ConvertToScriptVariableValue(variableValue)
            If _internalVariables.ContainsKey(variableName) Then
                _internalVariables.Item(variableName) = svv
            Else
                _internalVariables.Add(variableName, svv)
            End If
        End SyncLock
    End Sub

    Public Sub SetScriptVariable(variableName As String, variableValue As Object)
        SyncLock _scriptVarables
            Dim svv As ScriptVariableValue = ConvertToScriptVariableValue(variableValue)
            If _scriptVarables.ContainsKey(variableName) Then
                _scriptVarables.Item(variableName) = svv
            Else
                _scriptVarables.Add(variableName, svv)
            End If
        End SyncLock
    End Sub

    Public Sub ClearInternalVariables()
        SyncLock _internalVariables
            _internalVariables.Clear()
        End SyncLock
    End Sub

    Public Sub ClearScriptVariables()
        SyncLock _scriptVarables
            _scriptVarables.Clear()
        End SyncLock
    End Sub

    Public Sub ClearDebugInfo()
        SyncLock _scriptDeguggingInfo
            _scriptDeguggingInfo.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies each entry through SetInternalVariable, merging into the current contents rather than
    ''' replacing them; a Nothing table does nothing.
    ''' </summary>
    Public Sub FillInternalVariables(ht As Hashtable)
        If ht IsNot Nothing Then
            For Each k As String In ht.Keys
                SetInternalVariable(k, ht(k))
            Next
        End If
    End Sub

    Public Sub FillScriptVariables(ht As Hashtable)
        If ht IsNot Nothing Then
            For Each k As String In ht.Keys
                SetScriptVariable(k, ht(k))
            Next
        End If
    End Sub

    Property DebuggingState() As CurrentDebuggingState
        Get
            Return _currentDebuggingState
        End Get
        Set(value As CurrentDebuggingState)
            _currentDebuggingState = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live table, not a copy; code that enumerates it while other threads write should
    ''' lock on it as the serializer does.
    ''' </summary>
    ReadOnly Property InternalVariables() As Hashtable
        Get
            Return _internalVariables
        End Get
    End Property

    ReadOnly Property ScriptVariables() As Hashtable
        Get
            Return _scriptVarables
        End Get
    End Property

    Property ScriptDepth() As String
        Get
            Return _scriptDepth
        End Get
        Set(value As String)
            _scriptDepth = value
        End Set
    End Property

    Property LastDebugCounter() As Integer
        Get
            Return _lastDebugCounter
        End Get
        Set(value As Integer)
            _lastDebugCounter = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Creates the script entry and step entry when missing, then overwrites all three fields, so a
    ''' call without the optional arguments also resets any earlier override to none and its text to
    ''' empty. Example: section 1 (if statement) with step 7 is stored under key (1, 1).
    ''' </summary>
    Public Sub SetStepDebuggingInformation(scriptId As Integer, scriptSection As Integer, scriptStep As Integer, isBreakPoint As Boolean, Optional commandOverride As Integer = CommandOverrideNone, Optional commandText As String = "")
        If scriptSection = ScriptSectionIfStatement Then
            scriptStep = 1
        End If

        If Not _scriptDeguggingInfo.ContainsKey(scriptId) Then
            _scriptDeguggingInfo.Add(scriptId, New ScriptDebugInfo)
            _scriptDeguggingInfo.Item(scriptId).ScriptId = scriptId
        End If

        Dim sk As New KeyValuePair(Of Integer, Integer)(scriptSection, scriptStep)

        If Not _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.ContainsKey(sk) Then
            _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Add(sk, New StepDebuggingInformation)
        End If

        _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).IsBreakPoint = isBreakPoint
        _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).CommandOverrideCode = commandOverride
        _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).CommandOverrideOutput = commandText

    End Sub

    ''' <summary>
    ''' Looks up by the section and step as given and falls back to a fresh default instance, so
    ''' callers never receive Nothing; the returned object for a known step is the stored one, so
    ''' changing it changes the table.
    ''' </summary>
    Public Function GetStepDebuggingInformation(scriptId As Integer, scriptSection As Integer, scriptStep As Integer) As StepDebuggingInformation
        Dim sk As New KeyValuePair(Of Integer, Integer)(scriptSection, scriptStep)
        Dim sv As New StepDebuggingInformation
        If _scriptDeguggingInfo.ContainsKey(scriptId) AndAlso _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.ContainsKey(sk) Then
            Return _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk)
        End If

        Return New StepDebuggingInformation

    End Function

    ''' <summary>
    ''' Produces DebuggingInformation/Scripts with one Script element per id, holding a ScriptId
    ''' element first and then one Step element per key with Section, Number, BreakPoint,
    ''' CommandOverride and CommandOutput. The reader depends on ScriptId coming before the steps of
    ''' its script.
    ''' </summary>
    Public Function GetDebuggingInformationStringForDatabase() As String
        Dim doc As New XmlDocument

        Dim stepEl As XmlElement
        Dim scriptEl As XmlElement
        Dim eleTemp As XmlElement

        Dim scriptIdNode As XmlElement

        Dim debuggingRoot As XmlElement = doc.CreateElement(DebuggingRootNode)
        doc.AppendChild(debuggingRoot)

        Dim scriptsNode As XmlElement = doc.CreateElement(DebuggingScriptsNode)
        debuggingRoot.AppendChild(scriptsNode)

        For Each scriptId As Integer In _scriptDeguggingInfo.Keys
            scriptEl = doc.CreateElement(DebuggingScriptNode)
            scriptsNode.AppendChild(scriptEl)
            scriptIdNode = doc.CreateElement(DebuggingScriptIdNode)
            scriptIdNode.InnerText = scriptId.ToString()
            scriptEl.AppendChild(scriptIdNode)

            For Each sk As KeyValuePair(Of Integer, Integer) In _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Keys
                stepEl = doc.CreateElement(DebuggingStepNode)
                scriptEl.AppendChild(stepEl)

                eleTemp = doc.CreateElement(DebuggingStepNodeSection)
                eleTemp.InnerText = sk.Key.ToString()
                stepEl.AppendChild(eleTemp)

                eleTemp = doc.CreateElement(DebuggingStepNodeNumber)
                eleTemp.InnerText = sk.Value.ToString()
                stepEl.AppendChild(eleTemp)

                eleTemp = doc.CreateElement(DebuggingStepNodeBreakPoint)
                ' Boolean.ToString gives "True" or "False", which CBool accepts when reading back.
                eleTemp.InnerText = _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).IsBreakPoint.ToString()
                stepEl.AppendChild(eleTemp)

                eleTemp = doc.CreateElement(DebuggingStepNodeCommandOverride)
                eleTemp.InnerText = _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).CommandOverrideCode.ToString()
                stepEl.AppendChild(eleTemp)

                eleTemp = doc.CreateElement(DebuggingStepNodeCommandOutput)
                eleTemp.InnerText = _scriptDeguggingInfo.Item(scriptId).StepDebuggingInfo.Item(sk).CommandOverrideOutput
                stepEl.AppendChild(eleTemp)

            Next
        Next

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Rebuilds the step tables from XML made by GetDebuggingInformationStringForDatabase; elements
    ''' with other names are skipped at every level.
    ''' </summary>
    Public Sub SetDebuggingInformationFromDatabase(debuggingInfo As String)
        Dim doc As New XmlDocument
        Dim stepSection As Integer
        Dim stepNumber As Integer
        Dim stepIsBreakpoint As Boolean
        Dim stepCommandOverride As Integer
        Dim stepCommandOutput As String
        Dim scriptId As Integer = 0

        ' The table is emptied before parsing, so a string that LoadXml rejects leaves no step
        ' information behind.
        _scriptDeguggingInfo.Clear()

        doc.LoadXml(debuggingInfo)

        For Each n As XmlNode In doc.DocumentElement.ChildNodes
            Select Case n.Name
                Case DebuggingScriptsNode
                    For Each s As XmlNode In n.ChildNodes
                        For Each c As XmlNode In s.ChildNodes
                            Select Case c.Name
                                Case DebuggingScriptIdNode
                                    ' The id stays in effect for the Step elements that follow it
                                    ' within this script, which is why ScriptId must come before
                                    ' them.
                                    scriptId = CInt(c.InnerText)
                                Case DebuggingStepNode
                                    ' These step fields are reset for each Step element, so a step
                                    ' missing one of them gets 0, False or an empty string.
                                    stepSection = 0
                                    stepNumber = 0
                                    stepIsBreakpoint = False
                                    stepCommandOutput = ""
                                    For Each cc As XmlNode In c.ChildNodes
                                        Select Case cc.Name
                                            Case DebuggingStepNodeSection
                                                stepSection = CInt(cc.InnerText)
                                            Case DebuggingStepNodeNumber
                                                stepNumber = CInt(cc.InnerText)
                                            Case DebuggingStepNodeBreakPoint
                                                stepIsBreakpoint = CBool(cc.InnerText)
                                            Case DebuggingStepNodeCommandOverride
                                                stepCommandOverride = CInt(cc.InnerText)
                                            Case DebuggingStepNodeCommandOutput
                                                stepCommandOutput = cc.InnerText
                                        End Select
                                    Next
                                    ' Goes through the normal setter, so if-statement steps are
                                    ' again stored under step number 1.
                                    SetStepDebuggingInformation(scriptId, stepSection, stepNumber, stepIsBreakpoint, stepCommandOverride, stepCommandOutput)
                            End Select
                        Next
                    Next
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Writes a Status element with the state name and scalar fields, then one Variable element per
    ''' entry of each table holding name, value and CanChange in that order; the reader picks
    ''' variable fields by position, so this order matters.
    ''' </summary>
    Public Function GetRuntimeInformationForDatabase() As String
        Dim doc As New XmlDocument
        Dim ele As XmlElement
        Dim svv As ScriptVariableValue
        Dim varName As String

        Dim rootNode As XmlElement = doc.CreateElement(RuntimeRootNode)
        doc.AppendChild(rootNode)

        Dim statusNode As XmlElement = doc.CreateElement(RuntimeStatusNode)
        rootNode.AppendChild(statusNode)

        Dim varEle As XmlElement

        ele = doc.CreateElement(RuntimeCurrentStateNode)
        ' Writes the enum member name, for example "WaitingOnTrigger" rather than 1, which
        ' Enum.Parse turns back into the value.
        ele.InnerText = _currentDebuggingState.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeScriptDepth)
        ele.InnerText = _scriptDepth.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeLastDebugInforCounter)
        ele.InnerText = _lastDebugCounter.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeThreadIdNode)
        ele.InnerText = _threadId.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeCurrentScript)
        ele.InnerText = _currentScript.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeCurrentSection)
        ele.InnerText = _currentSection.ToString()
        statusNode.AppendChild(ele)

        ele = doc.CreateElement(RuntimeCurrentStep)
        ele.InnerText = _currentStep.ToString()
        statusNode.AppendChild(ele)

        Dim internalVariablesNode As XmlElement = doc.CreateElement(RuntimeInternalVariablesNode)
        rootNode.AppendChild(internalVariablesNode)
        ' Held across the whole loop so the table cannot change while it is enumerated.
        SyncLock _internalVariables
            For Each varName In _internalVariables.Keys
                svv = DirectCast(_internalVariables.Item(varName), ScriptVariableValue)
                varEle = doc.CreateElement(RuntimeVariableNode)
                internalVariablesNode.AppendChild(varEle)
                ele = doc.CreateElement(RuntimeVariableNameNode)
                ele.InnerText = varName
                varEle.AppendChild(ele)
                ele = doc.CreateElement(RuntimeVariableValueNode)
                ele.InnerText = svv.VariableValue
                varEle.AppendChild(ele)
                ele = doc.CreateElement(RuntimeVarableValueCanChange)
                ele.InnerText = svv.CanChange.ToString()
                varEle.AppendChild(ele)
            Next
        End SyncLock '  _internalVariables

        Dim scriptVariablesNode As XmlElement = doc.CreateElement(RuntimeScriptVariablesNode)
        rootNode.AppendChild(scriptVariablesNode)
        SyncLock _scriptVarables
            For Each k As String In _scriptVarables.Keys
                svv = DirectCast(_scriptVarables.Item(k), ScriptVariableValue)
                varEle = doc.CreateElement(RuntimeVariableNode)
                scriptVariablesNode.AppendChild(varEle)
                ele = doc.CreateElement(RuntimeVariableNameNode)
                ele.InnerText = k
                varEle.AppendChild(ele)
                ele = doc.CreateElement(RuntimeVariableValueNode)
                ele.InnerText = svv.VariableValue
                varEle.AppendChild(ele)
                ele = doc.CreateElement(RuntimeVarableValueCanChange)
                ele.InnerText = svv.CanChange.ToString()
                varEle.AppendChild(ele)
            Next
        End SyncLock '_scriptVarables

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Clears both variable tables, then fills status fields and variables from XML made by
    ''' GetRuntimeInformationForDatabase. Status fields absent from the string keep their current
    ''' values, and the pending-change queue and step tables are left alone.
    ''' </summary>
    Public Sub SetRuntimeInformationFromDatabase(runtimeInfo As String)
        Dim doc As New XmlDocument
        ClearInternalVariables()
        ClearScriptVariables()

        doc.LoadXml(runtimeInfo)

        For Each n As XmlNode In doc.DocumentElement.ChildNodes
            Select Case n.Name
                Case RuntimeStatusNode
                    For Each s As XmlNode In n.ChildNodes
                        Select Case s.Name
                            Case RuntimeCurrentStateNode
                                ' Enum.Parse accepts a member name such as "FinishedOnError" or a
                                ' numeric string, and throws for text that is neither.
                                _currentDebuggingState = CType([Enum].Parse(GetType(CurrentDebuggingState), s.InnerText), CurrentDebuggingState)
                            Case RuntimeThreadIdNode
                                _threadId = CInt(s.InnerText)
                            Case RuntimeCurrentScript
                                _currentScript = CInt(s.InnerText)
                            Case RuntimeCurrentSection
                                _currentSection = CInt(s.InnerText)
                            Case RuntimeCurrentStep
                                _currentStep = CInt(s.InnerText)
                            Case RuntimeScriptDepth
                                _scriptDepth = s.InnerText
                            Case RuntimeLastDebugInforCounter
                                _lastDebugCounter = CInt(s.InnerText)
                        End Select
                    Next
                Case RuntimeInternalVariablesNode
                    For Each ivar As XmlNode In n.ChildNodes
                        ' Fields are taken by position: child 0 is the name, 1 the value and 2 the
                        ' CanChange flag; a Variable element with fewer than three children is
                        ' skipped.
                        If ivar.ChildNodes.Count > 2 Then
                            ' The value is already a ScriptVariableValue, so
                            ' ConvertToScriptVariableValue keeps its CanChange flag instead of
                            ' resetting it.
                            SetInternalVariable(ivar.ChildNodes(0).InnerText, New ScriptVariableValue(ivar.ChildNodes(1).InnerText, CBool(ivar.ChildNodes(2).InnerText)))
                        End If
                    Next
                Case RuntimeScriptVariablesNode
                    For Each ivar As XmlNode In n.ChildNodes
                        If ivar.ChildNodes.Count > 2 Then
                            SetScriptVariable(ivar.ChildNodes(0).InnerText, New ScriptVariableValue(ivar.ChildNodes(1).InnerText, CBool(ivar.ChildNodes(2).InnerText)))
                        End If
                    Next
            End Select
        Next

    End Sub


    ''' <summary>
    ''' Pipe-delimited with a leading format version of 1; for example scriptId 12, userId 3,
    ''' targetType 2, targetId 40 and groupId 0 give "1|12|3|2|40|0|" followed by parameters passed
    ''' through EvvaLinStringEncode.
    ''' </summary>
    Public Shared Function EncodeScriptStartInformation(scriptId As Integer, userId As Integer, targetType As Integer, targetId As Integer, groupId As Integer, parameters As String) As String
        Return String.Format("1|{0}|{1}|{2}|{3}|{4}|{5}", scriptId, userId, targetType, targetId, groupId, EvvaLinStringEncode(parameters))
    End Function

    ''' <summary>
    ''' Splits on "|" and parses by position after checking the version field; a version other than
    ''' 1 throws, and CInt throws on any field that is not a number.
    ''' </summary>
    Public Shared Function DecodeScriptStartInformation(encodedString As String) As ScriptStartInformation
        Dim sp() As String = encodedString.Split(New Char() {"|"c})
        Dim ssi As New ScriptStartInformation
        Dim version As Integer
        If sp.Length < 5 Then Throw New Exception("Script start information doesn't have enough parameters")
        version = CInt(sp(0))
        Select Case version
            Case 1
                ssi.ScriptId = CInt(sp(1))
                ssi.UserId = CInt(sp(2))
                ssi.TargetType = CInt(sp(3))
                ssi.TargetId = CInt(sp(4))
                ssi.GroupId = CInt(sp(5))
                ' The parameters field is passed through EvvaLinStringDecode, the counterpart used
                ' with the encoder above.
                ssi.Parameters = EvvaLinStringDecode(sp(6))
                Return ssi
            Case Else
                Throw New Exception("Invalid version for parsing")
        End Select
    End Function

    ''' <summary>
    ''' Queues an edit; a second edit to the same name replaces the first, so only the latest value
    ''' is delivered.
    ''' </summary>
    Public Sub AddVariableToChange(varName As String, varValue As Object)
        SyncLock _pendingVariableChanges
            If _pendingVariableChanges.ContainsKey(varName) Then
                _pendingVariableChanges.Item(varName) = varValue
            Else
                _pendingVariableChanges.Add(varName, varValue)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the count without taking the lock, so the answer can change before GetVariableChanges
    ''' runs.
    ''' </summary>
    Public Function HavePendingVariables() As Boolean
        Return _pendingVariableChanges.Count > 0
    End Function

    ''' <summary>
    ''' Copies and clears the queue inside one lock, so each queued edit is handed out exactly once
    ''' even when edits arrive concurrently.
    ''' </summary>
    Public Function GetVariableChanges() As Dictionary(Of String, Object)
        Dim answer As New Dictionary(Of String, Object)
        SyncLock _pendingVariableChanges
            For Each s As String In _pendingVariableChanges.Keys
                answer.Add(s, _pendingVariableChanges.Item(s))
            Next
            _pendingVariableChanges.Clear()
        End SyncLock
        Return answer
    End Function

#Region "Actuation Commands"
    ''' <summary>
    ''' Integer command codes for the debugging requests, from single step (1) to kill (6).
    ''' </summary>
    Public Const ActuateCommandNextStep As Integer = 1
    Public Const ActuateCommandNextBreakPoint As Integer = 2
    Public Const ActuateCommandReloadDebugging As Integer = 3
    Public Const ActuateCommandVariableChange As Integer = 4
    Public Const ActuateCommandFinishScript As Integer = 5
    Public Const ActuateCommandKillScript As Integer = 6
#End Region

End Class
