' Expands metric policies fetched from the engine host into effective policies, one per target
' key, and decides when each is due for collection. It then gathers data through the host in two
' batched rounds, converts the results into per-template data stores and hands them back to the
' host for saving. Computer and network-device policies follow parallel paths with separate policy
' lists, time trackers and stores. _lockObject guards the policy lists and data stores. Templates
' must be registered by InitializeMetricsEngine before any calculation, because a policy whose
' template guid is not registered is skipped. DoMetricEngineProcessing drives the cycle,
' recalculating policies at most once per 24 hours unless a sync is forced.
Imports EvvaLin.Interfaces
Imports EvvaLin.Interfaces.Consumers.Metrics

Public Class MetricsEngine
    ''' <summary>
    ''' Starts at tick zero, so the first CheckForServerSync sees far more than 24 hours elapsed and
    ''' recalculates at once.
    ''' </summary>
    Private _lastServerSync As Date = New Date(0)
    ''' <summary>
    ''' Makes the next CheckForServerSync recalculate whatever time has passed; CheckForServerSync
    ''' clears it again before recalculating.
    ''' </summary>
    Private _forceServerSync As Boolean = False
    ''' <summary>
    ''' Guards the raw and effective policy lists and both data store dictionaries; every SyncLock
    ''' in this class uses this one object.
    ''' </summary>
    Private _lockObject As New Object
    ''' <summary>
    ''' Keyed by TemplateGuid; the first template registered for a guid is kept and later ones with
    ''' the same guid are ignored.
    ''' </summary>
    Private _metricTemplates As Dictionary(Of Guid, IMetricTemplate)

    ''' <summary>
    ''' Raw policies from the host's last computer fetch; the contents are replaced on each
    ''' recalculation while the list object stays the same.
    ''' </summary>
    Private _computerMetricPolicies As New List(Of MetricPolicy)
    ''' <summary>
    ''' Persistent effective policies; entries are updated in place or appended across
    ''' recalculations and never removed here, so an entry keeps its object and its time tracker.
    ''' </summary>
    Private _computerEffectivePolicyList As List(Of EffectiveMetricPolicy)
    ''' <summary>
    ''' Keyed by EffectiveMetricId; a tracker is created the first time an id is looked up.
    ''' </summary>
    Private _computerEffectiveMetricTimeTracking As Dictionary(Of Integer, MetricTimeTracking)

    ''' <summary>
    ''' One store per template guid, shared by every computer effective policy that uses that
    ''' template, whatever its target key.
    ''' </summary>
    Private _computerDataStore As Dictionary(Of Guid, IMetricDataStore)

    Private _networkDeviceMetricPolicies As New List(Of MetricPolicy)
    Private _networkDeviceEffectivePolicyList As List(Of EffectiveMetricPolicy)
    Private _networkDeviceEffectiveMetricTimeTracking As Dictionary(Of Integer, MetricTimeTracking)

    ''' <summary>
    ''' Keyed by a (device id, template guid) pair; KeyValuePair is a structure, so lookups compare
    ''' both the id and the guid, not the instance.
    ''' </summary>
    Private _networkDataStore As Dictionary(Of KeyValuePair(Of Integer, Guid), IMetricDataStore)

    Public Property EngineHost As IMetricsEngineHost

    Public Property ComputerId As Integer

    Public Property Logger As ILogger


    ''' <summary>
    ''' Logging is optional; with no Logger set, debug messages are dropped.
    ''' </summary>
    Private Sub SafeLogDebugMessage(ByVal message As String)
        If Me.Logger IsNot Nothing Then
            Me.Logger.Debug(message)
        End If
    End Sub

    ''' <summary>
    ''' Has no Nothing check; CalculateComputerMetricPolicies returns before calling this when the
    ''' host returns Nothing.
    ''' </summary>
    Private Sub SetComputerMetricPolicies(ByVal policyList As List(Of MetricPolicy))
        SyncLock _lockObject
            _computerMetricPolicies.Clear()
            For Each mp As MetricPolicy In policyList
                _computerMetricPolicies.Add(mp)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies entries into a new list under the lock, so a caller can enumerate it while a
    ''' recalculation replaces the stored contents.
    ''' </summary>
    Public Function GetComputerMetricPolicyListClone() As List(Of MetricPolicy)
        Dim returnList As New List(Of MetricPolicy)

        SyncLock _lockObject
            For Each mp As MetricPolicy In _computerMetricPolicies
                returnList.Add(mp)
            Next
        End SyncLock

        Return returnList
    End Function

    ''' <summary>
    ''' Unlike the computer version, a Nothing list is accepted and simply leaves the stored list
    ''' empty.
    ''' </summary>
    Private Sub SetNeworkDeviceMetricPolicies(ByVal policyList As List(Of MetricPolicy))
        SyncLock _lockObject
            _networkDeviceMetricPolicies.Clear()

            If policyList IsNot Nothing Then

                For Each mp As MetricPolicy In policyList
                    _networkDeviceMetricPolicies.Add(mp)
                Next
            End If
        End SyncLock
    End Sub

    Public Function GetNetworkDeviceMetricPolicyListClone() As List(Of MetricPolicy)
        Dim returnList As New List(Of MetricPolicy)

        SyncLock _lockObject
            For Each mp As MetricPolicy In _networkDeviceMetricPolicies
                returnList.Add(mp)
            Next
        End SyncLock

        Return returnList
    End Function

    ''' <summary>
    ''' Returns Nothing for an unregistered guid; callers in the collection paths either check for
    ''' this or have already filtered such policies out.
    ''' </summary>
    Public Function GetMetricTemplate(g As Guid) As IMetricTemplate
        Return If(_metricTemplates.ContainsKey(g), _metricTemplates(g), Nothing)
    End Function

    ''' <summary>
    ''' Get-or-create: the first request for a (device, template) pair creates an empty
    ''' MetricDataStore, and later requests return that same store, so data accumulates across
    ''' collections.
    ''' </summary>
    Public Function GetNetworkDataStore(deviceId As Integer, templateGuid As Guid) As IMetricDataStore
        Dim lookupPair As New KeyValuePair(Of Integer, Guid)(deviceId, templateGuid)
        SyncLock _lockObject
            If Not _networkDataStore.ContainsKey(lookupPair) Then
                _networkDataStore.Add(lookupPair, New MetricDataStore)
            End If
            Return _networkDataStore(lookupPair)
        End SyncLock
    End Function


    ''' <summary>
    ''' Get-or-create on the template guid alone, so every computer policy with the same template
    ''' shares one store.
    ''' </summary>
    Public Function GetComputerDataStore(templateGuid As Guid) As IMetricDataStore
        SyncLock _lockObject
            If Not _computerDataStore.ContainsKey(templateGuid) Then
                _computerDataStore.Add(templateGuid, New MetricDataStore)
            End If
            Return _computerDataStore(templateGuid)
        End SyncLock
    End Function


    ''' <summary>
    ''' Snapshot of the keys taken under the lock, safe to enumerate while stores are being added.
    ''' </summary>
    Public Function GetComputerDataStoreKeys() As List(Of Guid)
        Dim returnList As New List(Of Guid)
        SyncLock _lockObject
            For Each g As Guid In _computerDataStore.Keys
                returnList.Add(g)
            Next
        End SyncLock
        Return returnList
    End Function

    Public Function GetNetworkDeviceDataStoreKeys() As List(Of KeyValuePair(Of Integer, Guid))
        Dim returnList As New List(Of KeyValuePair(Of Integer, Guid))
        SyncLock _lockObject
            For Each kvp As KeyValuePair(Of Integer, Guid) In _networkDataStore.Keys
                returnList.Add(kvp)
            Next
        End SyncLock
        Return returnList
    End Function

    ''' <summary>
    ''' Duplicate guids are skipped rather than throwing, so registering a template twice has no
    ''' effect.
    ''' </summary>
    Private Sub AddAvailableMetricTemplate(template As IMetricTemplate)
        If Not _metricTemplates.ContainsKey(template.TemplateGuid) Then
            _metricTemplates.Add(template.TemplateGuid, template)
        End If
    End Sub

    ''' <summary>
    ''' Merges one calculated policy into the persistent computer list. A match is found by
    ''' IsLogicallyEquivalent. If its configuration differs, the configuration is copied onto the
    ''' existing object and IsSynchronized is cleared so it is registered again. If it is the same,
    ''' the entry is left untouched, keeping its sync state. Only an unmatched policy is appended as
    ''' a new entry.
    ''' </summary>
    Private Sub AddOrUpdateComputerEffectiveMetricPolicyToList(emp As EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each p As EffectiveMetricPolicy In _computerEffectivePolicyList
                If (p.IsLogicallyEquivalent(emp)) Then
                    If Not p.IsConfigurationEquivalent(emp) Then
                        p.SetConfigurationInformation(emp)
                        p.IsSynchronized = False
                    End If
                    Return
                End If
            Next
            _computerEffectivePolicyList.Add(emp)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Snapshot of the persistent computer list, copied under the lock.
    ''' </summary>
    Public Function GetComputerEffectiveMetricClone() As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _computerEffectivePolicyList
                returnList.Add(emp)
            Next
        End SyncLock
        Return returnList
    End Function

    ''' <summary>
    ''' Linear search by EffectiveMetricId; returns Nothing when no entry matches.
    ''' </summary>
    Public Function GetComputerEffectiveMetric(id As Integer) As EffectiveMetricPolicy
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _computerEffectivePolicyList
                If emp.EffectiveMetricId = id Then
                    Return emp
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects every entry not yet synchronized: ones reset by
    ''' AddOrUpdateComputerEffectiveMetricPolicyToList and ones still unsynchronized from earlier
    ''' passes.
    ''' </summary>
    Private Function GetComputerMetricsThatRequireRegistration() As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _computerEffectivePolicyList
                If Not emp.IsSynchronized Then
                    returnList.Add(emp)
                End If
            Next
        End SyncLock

        Return returnList
    End Function


    ''' <summary>
    ''' Same merge rules as the computer version, applied to the network-device list.
    ''' </summary>
    Private Sub AddOrUpdateNetworkDeviceEffectiveMetricPolicyToList(emp As EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each p As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList
                If (p.IsLogicallyEquivalent(emp)) Then
                    If Not p.IsConfigurationEquivalent(emp) Then
                        p.SetConfigurationInformation(emp)
                        p.IsSynchronized = False
                    End If
                    Return
                End If
            Next
            _networkDeviceEffectivePolicyList.Add(emp)
        End SyncLock
    End Sub


    Public Function GetNetworkDeviceEffectiveMetricClone() As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList
                returnList.Add(emp)
            Next
        End SyncLock
        Return returnList
    End Function

    Public Function GetNetworkDeviceEffectiveMetric(id As Integer) As EffectiveMetricPolicy
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList
                If emp.EffectiveMetricId = id Then
                    Return emp
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Same selection as the computer version: every network entry whose IsSynchronized is False.
    ''' </summary>
    Private Function GetNetworkDeviceMetricsThatRequireRegistration() As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList
                If Not emp.IsSynchronized Then
                    returnList.Add(emp)
                End If
            Next
        End SyncLock

        Return returnList
    End Function

    ''' <summary>
    ''' Within one calculation pass, folds logically equivalent policies into the first one seen via
    ''' MergePolicy. For example, two raw policies that expand to the same logical target with
    ''' sample intervals 60 and 300 end as a single entry whose settings MergePolicy decides. The
    ''' debug lines log both intervals before the merge.
    ''' </summary>
    Private Sub AddOrMergePolicy(emp As EffectiveMetricPolicy, tempPolicyList As List(Of EffectiveMetricPolicy))
        For Each p As EffectiveMetricPolicy In tempPolicyList
            If p.IsLogicallyEquivalent(emp) Then
                SafeLogDebugMessage($"Merging Templates")
                SafeLogDebugMessage($"   e sample Interval/Id: {p.SampleIntervalInSeconds}/{p.SampleIntervalId}")
                SafeLogDebugMessage($"   emp sample Interval/Id: {emp.SampleIntervalInSeconds}/{emp.SampleIntervalId}")
                p.MergePolicy(emp)
                Return
            End If
        Next
        tempPolicyList.Add(emp)
    End Sub

    ''' <summary>
    ''' Fetches network-device policies, expands each into effective policies through its template,
    ''' merges duplicates, folds the result into the persistent list and registers anything
    ''' unsynchronized with the host.
    ''' </summary>
    Public Sub CalculateNetworkDeviceEffectiveMetrics()

        Dim metricPolicies = EngineHost.GetAllNetworkDeviceMetricPolicies()

        ' A Nothing result leaves all stored policies as they were; an empty list clears the raw
        ' policies but leaves existing effective policies in place.
        If metricPolicies Is Nothing Then Exit Sub

        SetNeworkDeviceMetricPolicies(metricPolicies)

        Dim template As IMetricTemplate
        Dim emp As EffectiveMetricPolicy
        Dim gatherInstructions As List(Of IDataGatherInstruction)
        Dim gatherInformation As Dictionary(Of String, Object)
        Dim targetKeys As List(Of String)
        Dim tempPolicyList As New List(Of EffectiveMetricPolicy)

        For Each mp As MetricPolicy In metricPolicies
            ' An exception while expanding one policy skips the rest of that policy; effective
            ' policies it already added to tempPolicyList stay, and the loop moves on to the next
            ' policy.
            Try
                ' Policies whose template is not registered are skipped without a log entry.
                If _metricTemplates.ContainsKey(mp.TemplateGuid) Then
                    template = _metricTemplates(mp.TemplateGuid)
                    Select Case template.TargetType

                        Case IMetricTemplate.TemplateTargetTypes.Computer
                            ' A computer-target template has no enumeration step here, so it gets
                            ' the fixed target key "0".
                            emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, "0")
                            AddOrMergePolicy(emp, tempPolicyList)
                        Case IMetricTemplate.TemplateTargetTypes.Network

                            ' Enumeration runs in two steps. Optional pre-array instructions are
                            ' gathered from the device first, and their results, or Nothing, go to
                            ' GetArrayEnumerationInstructions.
                            gatherInstructions = template.GetPreArrayEnumerationInstructions()
                            If gatherInstructions IsNot Nothing Then
                                gatherInformation = EngineHost.GetNetworkInformation(mp.TargetId, gatherInstructions)
                            Else
                                gatherInformation = Nothing
                            End If

                            gatherInstructions = template.GetArrayEnumerationInstructions(gatherInformation)
                            ' If the template returns no array-enumeration instructions, this
                            ' policy yields no effective policies at all.
                            If gatherInstructions IsNot Nothing Then
                                gatherInformation = EngineHost.GetNetworkInformation(mp.TargetId, gatherInstructions)
                                ' Each target key becomes its own effective policy; for example
                                ' three keys produce three entries, each merged separately.
                                targetKeys = template.ConvertArrayEnumerationToTargetKeys(mp.ConfigurationMetdata, gatherInformation)
                                For Each s In targetKeys
                                    emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, s)
                                    AddOrMergePolicy(emp, tempPolicyList)
                                Next
                            End If

                    End Select
                End If
            Catch ex As Exception

            End Try

        Next

        ' Folding into the persistent list happens only after the whole pass, so merged entries
        ' are compared against stored ones only once.
        For Each p As EffectiveMetricPolicy In tempPolicyList
            AddOrUpdateNetworkDeviceEffectiveMetricPolicyToList(p)
        Next

        ' Registers every unsynchronized network entry, including ones left unsynchronized by
        ' earlier passes, not only those changed now.
        tempPolicyList = GetNetworkDeviceMetricsThatRequireRegistration()
        If tempPolicyList.Count > 0 Then
            EngineHost.RegisterEffectiveMetricPolicies(tempPolicyList)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as CalculateNetworkDeviceEffectiveMetrics for this computer's policies, with
    ''' information gathered locally through GetComputerInformation instead of from a device.
    ''' </summary>
    Public Sub CalculateComputerMetricPolicies()

        Dim metricPolicies = EngineHost.GetAllComputerDeviceMetricPolicies()

        If metricPolicies Is Nothing Then Exit Sub

        SetComputerMetricPolicies(metricPolicies)

        Dim template As IMetricTemplate
        Dim gatherInstructions As List(Of IDataGatherInstruction)
        Dim gatherInformation As Dictionary(Of String, Object)
        Dim targetKeys As List(Of String)
        Dim tempPolicyList As New List(Of EffectiveMetricPolicy)
        Dim targetKey As String
        Dim emp As EffectiveMetricPolicy
        For Each mp As MetricPolicy In metricPolicies
            Try
                If _metricTemplates.ContainsKey(mp.TemplateGuid) Then
                    template = _metricTemplates(mp.TemplateGuid)
                    Select Case template.TargetType

                        Case IMetricTemplate.TemplateTargetTypes.Computer

                            If template.IsKeyAutoGenerated Then
                                targetKey = "0"
                            Else
                                targetKey = mp.TargetKey
                            End If
                            emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, targetKey)
                            AddOrMergePolicy(emp, tempPolicyList)
                        Case IMetricTemplate.TemplateTargetTypes.Network

                            ' Network-type templates are enumerated here through
                            ' GetComputerInformation, with the same two-step enumeration as the
                            ' network path.
                            gatherInstructions = template.GetPreArrayEnumerationInstructions()
                            If gatherInstructions IsNot Nothing Then
                                gatherInformation = EngineHost.GetComputerInformation(gatherInstructions)
                            Else
                                gatherInformation = Nothing
                            End If

                            gatherInstructions = template.GetArrayEnumerationInstructions(gatherInformation)
                            If gatherInstructions IsNot Nothing Then
                                gatherInformation = EngineHost.GetComputerInformation(gatherInstructions)
                                targetKeys = template.ConvertArrayEnumerationToTargetKeys(mp.ConfigurationMetdata, gatherInformation)
                                For Each s In targetKeys
                                    SafeLogDebugMessage("Creating Effective Metric Policy for Key: " & s)
                                    emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, s)
                                    AddOrMergePolicy(emp, tempPolicyList)
                                Next
                            End If
                    End Select
                End If
            Catch ex As Exception

            End Try

        Next


        ' Only the merged policies from this pass reach the persistent list, each matched or
        ' appended by AddOrUpdateComputerEffectiveMetricPolicyToList.
        For Each p As EffectiveMetricPolicy In tempPolicyList
            AddOrUpdateComputerEffectiveMetricPolicyToList(p)
        Next

        tempPolicyList = GetComputerMetricsThatRequireRegistration()
        If tempPolicyList.Count > 0 Then
            EngineHost.RegisterEffectiveMetricPolicies(tempPolicyList)
        End If
    End Sub

    ''' <summary>
    ''' Per-effective-policy record of when it was last queued. LastCollection starts at tick zero,
    ''' so a new tracker is due at once in both timing modes.
    ''' </summary>
    Public Class MetricTimeTracking
        Public Property LastCollection As DateTime = New DateTime(0)

        ''' <summary>
        ''' The timestamp is taken when the policy is queued, not when its collection finishes or
        ''' succeeds.
        ''' </summary>
        Public Sub OnQueueForCollection()
            LastCollection = DateTime.UtcNow
        End Sub

        ''' <summary>
        ''' A policy aligned with the clock gets True once per clock slot of its interval (every
        ''' 300 seconds at :00, :05, ...). Otherwise the result is True
        ''' once the elapsed UTC seconds reach the interval. With an interval of 300 and the
        ''' last collection at 10:00:00, it becomes True from 10:05:00 on.
        ''' </summary>
        Public Function ShouldCollectionHappen(emp As EffectiveMetricPolicy) As Boolean
            Dim shouldCollect As Boolean = False

            If Not emp.IsCollectionAlignedWithClock Then
                shouldCollect = (DateTime.UtcNow - LastCollection).TotalSeconds >= emp.SampleIntervalInSeconds

            Else
                ' Math.Max keeps the divisor at least one second, so a zero or negative interval
                ' cannot divide by zero. Slot numbers come from integer division. With a 60-second
                ' interval, 10:00:59 is in slot N and 10:01:00 in slot N+1, so one second later
                ' already counts as due.
                Dim slotTicks As Long = Math.Max(1, emp.SampleIntervalInSeconds) * TimeSpan.TicksPerSecond
                shouldCollect = DateTime.UtcNow.Ticks \ slotTicks > LastCollection.Ticks \ slotTicks
            End If
            Return shouldCollect
        End Function
    End Class

    ''' <summary>
    ''' Creates and stores a tracker on first lookup without taking the lock; if the Add throws, the
    ''' new tracker is still returned but not stored.
    ''' </summary>
    Public Function GetComputerTimeTracker(effectiveMetricPolicyId As Integer) As MetricTimeTracking
        If _computerEffectiveMetricTimeTracking.ContainsKey(effectiveMetricPolicyId) Then
            Return _computerEffectiveMetricTimeTracking(effectiveMetricPolicyId)
        Else
            Dim tracker As New MetricTimeTracking
            Try
                _computerEffectiveMetricTimeTracking.Add(effectiveMetricPolicyId, tracker)
            Catch ex As Exception
            End Try
            Return tracker
        End If
    End Function

    Public Function GetNetworkDeviceTimeTracker(effectiveMetricPolicyId As Integer) As MetricTimeTracking
        If _networkDeviceEffectiveMetricTimeTracking.ContainsKey(effectiveMetricPolicyId) Then
            Return _networkDeviceEffectiveMetricTimeTracking(effectiveMetricPolicyId)
        Else
            Dim tracker As New MetricTimeTracking
            Try
                _networkDeviceEffectiveMetricTimeTracking.Add(effectiveMetricPolicyId, tracker)
            Catch ex As Exception
            End Try
            Return tracker
        End If
    End Function

    ''' <summary>
    ''' Same two timing modes as ShouldCollectionHappen, judged at a given checkTime converted to
    ''' UTC to match LastCollection. The elapsed test here is strictly greater: with an interval of
    ''' 60, 60.0 seconds gives False and 60.5 gives True.
    ''' </summary>
    Private Function ShouldEffectiveMetricCollect(emp As EffectiveMetricPolicy, mtt As MetricTimeTracking, checkTime As DateTime) As Boolean
        Dim shouldCollect As Boolean = False

        If Not emp.IsCollectionAlignedWithClock Then
            Dim elapsedSeconds As Double = (checkTime.ToUniversalTime - mtt.LastCollection).TotalSeconds

            If elapsedSeconds > emp.SampleIntervalInSeconds Then
                Return True
            End If
        Else
            Dim slotTicks As Long = Math.Max(1, emp.SampleIntervalInSeconds) * TimeSpan.TicksPerSecond
            shouldCollect = checkTime.ToUniversalTime.Ticks \ slotTicks > mtt.LastCollection.Ticks \ slotTicks
        End If

        Return shouldCollect
    End Function

    ''' <summary>
    ''' Lists which of a computer's effective policies are due without stamping their trackers, so
    ''' calling it does not change when they are next due. One checkTime is used for the whole list,
    ''' so every entry is judged against the same instant.
    ''' </summary>
    Public Function GetApplicableComputerEffectiveMetricPolicies(computerId As Integer) As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        Dim checkTime As DateTime = DateTime.Now
        Dim mtt As MetricTimeTracking
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _computerEffectivePolicyList

                ' Only computer-type entries for the requested id are considered, and
                ' IsValidForCollection must also pass.
                If emp.TargetType = IMetricTemplate.TemplateTargetTypes.Computer AndAlso emp.TargetId = computerId Then
                    If emp.IsValidForCollection() Then
                        mtt = GetComputerTimeTracker(emp.EffectiveMetricId)

                        If ShouldEffectiveMetricCollect(emp, mtt, checkTime) Then
                            returnList.Add(emp)
                        End If
                    End If
                End If
            Next
        End SyncLock
        Return returnList
    End Function

    ''' <summary>
    ''' Network counterpart of GetApplicableComputerEffectiveMetricPolicies; it also leaves the
    ''' trackers unchanged.
    ''' </summary>
    Public Function GetApplicableNetworkEffectiveMetricPolicies(deviceId As Integer) As List(Of EffectiveMetricPolicy)
        Dim returnList As New List(Of EffectiveMetricPolicy)
        Dim checkTime As DateTime = DateTime.Now
        Dim mtt As MetricTimeTracking
        SyncLock _lockObject
            For Each emp As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList

                If emp.TargetType = IMetricTemplate.TemplateTargetTypes.Network AndAlso emp.TargetId = deviceId Then
                    If emp.IsValidForCollection() Then
                        mtt = GetNetworkDeviceTimeTracker(emp.EffectiveMetricId)

                        If ShouldEffectiveMetricCollect(emp, mtt, checkTime) Then
                            returnList.Add(emp)
                        End If
                    End If
                End If
            Next
        End SyncLock
        Return returnList
    End Function

    ''' <summary>
    ''' Runs one collection for a device. The list may hold policies for other devices, so it is
    ''' filtered by TargetId first. Pre-collection instructions from all policies are batched into
    ''' one host call, then periodic instructions into a second. After that, each policy's records
    ''' are converted, saved and applied, and summaries are updated once per distinct template.
    ''' </summary>
    Public Sub PerformNetworkDeviceCollections(deviceId As Integer,
                                               allEffectiveMetricPolicyList As List(Of EffectiveMetricPolicy))

        Dim template As IMetricTemplate
        Dim store As IMetricDataStore
        Dim allGatherInstructions As List(Of IDataGatherInstruction) = New List(Of IDataGatherInstruction)
        Dim gatherInstructions As List(Of IDataGatherInstruction)
        Dim allGatherResults As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim allGuids As New List(Of Guid)
        Dim effectiveMetricPolicyList As New List(Of EffectiveMetricPolicy)

        For Each emp As EffectiveMetricPolicy In allEffectiveMetricPolicyList
            If emp.TargetId = deviceId Then
                template = GetMetricTemplate(emp.TemplateGuid)
                ' A policy whose template is not registered is logged and left out of every later
                ' step.
                If template Is Nothing Then
                    SafeLogDebugMessage($"PerformNetworkDeviceCollections - unexpected guid: {emp.TemplateGuid}")
                Else
                    effectiveMetricPolicyList.Add(emp)
                    ' allGuids collects each template guid once, so summary values are updated
                    ' once per template even when several keys share it.
                    If Not allGuids.Contains(emp.TemplateGuid) Then
                        allGuids.Add(emp.TemplateGuid)
                    End If
                End If
            End If
        Next

        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            template = GetMetricTemplate(emp.TemplateGuid)
            store = GetNetworkDataStore(deviceId, emp.TemplateGuid)
            ' Each template may contribute pre-collection instructions; Nothing means it needs no
            ' pre-gather step.
            gatherInstructions = template.GetPreCollectionInstructions(emp.TargetKey, emp.ConfigurationMetdata, store)
            If gatherInstructions IsNot Nothing Then
                allGatherInstructions.AddRange(gatherInstructions)
            End If
        Next
        If allGatherInstructions.Count > 0 Then

            SafeLogDebugMessage("Network Metrics - pregather Count: " & allGatherInstructions.Count.ToString())

            ' With no pre-collection instructions, allGatherResults stays an empty dictionary
            ' rather than Nothing.
            allGatherResults = EngineHost.GetNetworkInformation(deviceId, allGatherInstructions)
        End If

        ' The instruction list is reused for the second round; the pre-gather results are passed
        ' to GetPeriodicCollectionInstructions so periodic instructions can depend on them.
        allGatherInstructions.Clear()
        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            template = GetMetricTemplate(emp.TemplateGuid)
            SafeLogDebugMessage($"Network Metrics - Getting instructions for metric template {template.TemplateShortName} ")
            store = GetNetworkDataStore(emp.TargetId, emp.TemplateGuid)
            gatherInstructions = template.GetPeriodicCollectionInstructions(emp.TargetKey, emp.ConfigurationMetdata, store, allGatherResults)
            If gatherInstructions IsNot Nothing Then
                allGatherInstructions.AddRange(gatherInstructions)
            End If
        Next
        If allGatherInstructions.Count > 0 Then

            SafeLogDebugMessage("Network Metrics - allGatherInstruction Count: " & allGatherInstructions.Count.ToString())

            ' Replaces the pre-gather results. With no periodic instructions,
            ' ConvertCollectedDataToRecords sees the pre-gather results, or the empty dictionary,
            ' instead.
            allGatherResults = EngineHost.GetNetworkInformation(deviceId, allGatherInstructions)
            SafeLogDebugMessage($"Gather Results Count: {allGatherResults.Count}")
        Else
            SafeLogDebugMessage($"Network Metrics - no gather instructions for  {deviceId}")
        End If

        ' Every policy shares the one results dictionary. An exception in one policy's convert,
        ' save or update is logged and the remaining policies still run.
        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            Try
                template = GetMetricTemplate(emp.TemplateGuid)
                If template IsNot Nothing Then
                    store = GetNetworkDataStore(deviceId, emp.TemplateGuid)
                    template.ConvertCollectedDataToRecords(emp.TargetKey, allGatherResults, store)
                    EngineHost.SaveNetworkDeviceCollectedData(deviceId, emp, store, template)

                    ' The store is saved by the host before UpdateMetricObjectModelValues runs on
                    ' it.
                    template.UpdateMetricObjectModelValues(emp.TargetKey, emp.ConfigurationMetdata, store)
                End If
            Catch ex As Exception
                SafeLogDebugMessage($"Metric Engine Error Processing Post Collection: {ex.Message}")
            End Try
        Next

        ' Summaries run after all per-key updates, once for each distinct template seen in the
        ' filtered list.
        For Each g As Guid In allGuids
            template = GetMetricTemplate(g)
            store = GetNetworkDataStore(deviceId, g)
            template.UpdateMetricObjectSummaryValues(store)
        Next

    End Sub

    ''' <summary>
    ''' Computer counterpart of PerformNetworkDeviceCollections. Only synchronized policies with a
    ''' registered template are collected, and summaries are updated only for network-type
    ''' templates.
    ''' </summary>
    Public Sub PerformComputerDeviceCollections(computerId As Integer, effectiveMetricPolicyList As List(Of EffectiveMetricPolicy))
        Dim template As IMetricTemplate
        Dim store As IMetricDataStore
        Dim allGatherInstructions As List(Of IDataGatherInstruction) = New List(Of IDataGatherInstruction)
        Dim gatherInstructions As List(Of IDataGatherInstruction)
        Dim allGatherResults As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim allGuids As New List(Of Guid)

        Dim computerValidEmpList As New List(Of EffectiveMetricPolicy)

        ' records queued templates.
        Dim queuedTemplates As New Dictionary(Of Guid, EffectiveMetricPolicy)

        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            If emp.IsSynchronized Then
                ' only collect from metrics that we have templates for.
                template = GetMetricTemplate(emp.TemplateGuid)
                If template IsNot Nothing Then
                    computerValidEmpList.Add(emp)
                End If
            End If
        Next

        ' Reassigns the parameter to the filtered list; the caller's list object is not modified.
        effectiveMetricPolicyList = computerValidEmpList

        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            template = GetMetricTemplate(emp.TemplateGuid)
            If Not allGuids.Contains(emp.TemplateGuid) Then
                allGuids.Add(emp.TemplateGuid)
            End If

            store = GetComputerDataStore(emp.TemplateGuid)
            gatherInstructions = template.GetPreCollectionInstructions(emp.TargetKey, emp.ConfigurationMetdata, store)
            If gatherInstructions IsNot Nothing Then
                allGatherInstructions.AddRange(gatherInstructions)
            End If
        Next

        If allGatherInstructions.Count > 0 Then
            ' With no pre-collection instructions, the periodic step receives an empty results
            ' dictionary.
            allGatherResults = EngineHost.GetComputerInformation(allGatherInstructions)
        End If

        allGatherInstructions.Clear()
        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            template = GetMetricTemplate(emp.TemplateGuid)

            store = GetComputerDataStore(emp.TemplateGuid)
            gatherInstructions = template.GetPeriodicCollectionInstructions(emp.TargetKey, emp.ConfigurationMetdata, store, allGatherResults)
            If gatherInstructions IsNot Nothing Then
                allGatherInstructions.AddRange(gatherInstructions)
            End If
        Next
        If allGatherInstructions.Count > 0 Then
            allGatherResults = EngineHost.GetComputerInformation(allGatherInstructions)
        End If

        For Each emp As EffectiveMetricPolicy In effectiveMetricPolicyList
            Try
                template = GetMetricTemplate(emp.TemplateGuid)
                store = GetComputerDataStore(emp.TemplateGuid)

                template.ConvertCollectedDataToRecords(emp.TargetKey, allGatherResults, store)
                EngineHost.SaveComputerCollectedData(emp, store, template)

                template.UpdateMetricObjectModelValues(emp.TargetKey, emp.ConfigurationMetdata, store)
                ' A template is added here only if the convert, save and update steps above did
                ' not throw for this policy, so its summary depends on at least one successful
                ' pass.
                If template.TargetType = IMetricTemplate.TemplateTargetTypes.Network AndAlso Not queuedTemplates.ContainsKey(emp.TemplateGuid) Then
                    queuedTemplates.Add(emp.TemplateGuid, emp)
                End If

            Catch ex As Exception
                SafeLogDebugMessage($"Metric Engine Error Processing Post Collection: {ex.Message}")
            End Try

        Next

        ' Summary updates run outside any Try, so an exception here ends the method.
        For Each emp As EffectiveMetricPolicy In queuedTemplates.Values
            store = GetComputerDataStore(emp.TemplateGuid)
            template = GetMetricTemplate(emp.TemplateGuid)
            template.UpdateMetricObjectSummaryValues(store)
        Next

    End Sub

    ''' <summary>
    ''' Creates the empty collections; no templates exist until InitializeMetricsEngine runs.
    ''' </summary>
    Public Sub New()
        _metricTemplates = New Dictionary(Of Guid, IMetricTemplate)
        _computerEffectivePolicyList = New List(Of EffectiveMetricPolicy)
        _computerEffectiveMetricTimeTracking = New Dictionary(Of Integer, MetricTimeTracking)
        _computerDataStore = New Dictionary(Of Guid, IMetricDataStore)
        _networkDeviceEffectivePolicyList = New List(Of EffectiveMetricPolicy)
        _networkDeviceEffectiveMetricTimeTracking = New Dictionary(Of Integer, MetricTimeTracking)
        _networkDataStore = New Dictionary(Of KeyValuePair(Of Integer, Guid), IMetricDataStore)
    End Sub

    ''' <summary>
    ''' Registers the built-in templates and must run before any policy calculation, because
    ''' policies without a registered template are skipped; calling it again changes nothing because
    ''' existing guids are skipped.
    ''' </summary>
    Public Sub InitializeMetricsEngine()
        AddAvailableMetricTemplate(New Common.Metrics.Templates.ComputerTemplates.PingMetricTemplate)
        AddAvailableMetricTemplate(New Common.Metrics.Templates.ComputerTemplates.DriveMetricTemplate)
        AddAvailableMetricTemplate(New Common.Metrics.Templates.StandardSNMP.StandardPrinterInkLevels)
        AddAvailableMetricTemplate(New Common.Metrics.Templates.ComputerTemplates.ProcessMetricTemplate)
        AddAvailableMetricTemplate(New Common.Metrics.Templates.StandardSNMP.SystemInformation)
        AddAvailableMetricTemplate(New Common.Metrics.Templates.StandardSNMP.StandardUpsInformationTemplate)

    End Sub

    ''' <summary>
    ''' Recalculates when 24 hours have passed since the last sync or a sync is forced. The
    ''' timestamp is updated and the flag cleared first. Computer policies are recalculated before
    ''' network-device policies.
    ''' </summary>
    Private Sub CheckForServerSync()
        If (DateTime.UtcNow - _lastServerSync).TotalHours >= 24 OrElse _forceServerSync Then
            _lastServerSync = DateTime.UtcNow
            _forceServerSync = False
            CalculateComputerMetricPolicies()
            CalculateNetworkDeviceEffectiveMetrics()

        End If
    End Sub

    ''' <summary>
    ''' One engine tick: optional recalculation, then computer collections, then network-device
    ''' collections, each for the policies whose trackers say they are due.
    ''' </summary>
    Public Sub DoMetricEngineProcessing()
        Dim queueForCollection As New List(Of EffectiveMetricPolicy)

        CheckForServerSync()

        Dim ctt As MetricTimeTracking
        ' Computer entries are queued without an IsSynchronized check. The tracker is stamped on
        ' queueing even though PerformComputerDeviceCollections later drops unsynchronized
        ' entries.
        For Each emp As EffectiveMetricPolicy In _computerEffectivePolicyList
            ctt = GetComputerTimeTracker(emp.EffectiveMetricId)
            If ctt.ShouldCollectionHappen(emp) Then
                queueForCollection.Add(emp)
                ctt.OnQueueForCollection()

            End If
        Next

        If queueForCollection.Count > 0 Then
            ' Collects for the engine's own ComputerId property.
            PerformComputerDeviceCollections(ComputerId, queueForCollection)
            For Each emp As EffectiveMetricPolicy In queueForCollection
                GetMetricTemplate(emp.TemplateGuid)
                GetComputerDataStore(emp.TemplateGuid)
            Next
        End If
        queueForCollection.Clear()

        Dim ntt As MetricTimeTracking
        For Each emp As EffectiveMetricPolicy In _networkDeviceEffectivePolicyList
            ' Network entries must be synchronized before they are queued, so unsynchronized ones
            ' keep their tracker unstamped and stay due.
            If emp.IsSynchronized Then
                ntt = GetNetworkDeviceTimeTracker(emp.EffectiveMetricId)
                If ntt.ShouldCollectionHappen(emp) Then
                    queueForCollection.Add(emp)
                    ntt.OnQueueForCollection()

                End If
            End If
        Next
        If queueForCollection.Count > 0 Then
            ' Builds the distinct device ids in queue order. The whole queue goes to each call,
            ' and PerformNetworkDeviceCollections keeps only the entries whose TargetId matches.
            Dim deviceIdList As New List(Of Integer)
            For Each emp As EffectiveMetricPolicy In queueForCollection
                If Not deviceIdList.Contains(emp.TargetId) Then
                    deviceIdList.Add(emp.TargetId)
                End If
            Next

            For Each deviceId In deviceIdList
                SafeLogDebugMessage("Doing device collection for " & deviceId.ToString())
                PerformNetworkDeviceCollections(deviceId, queueForCollection)
            Next
        End If


    End Sub
End Class
