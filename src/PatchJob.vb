' Holds the state of one patch job, identified by a Guid, and converts it to and from a single
' "!"-separated string. The enum values are stored as plain Integer properties, and the display
' helpers and HasRun compare them against the enums. A Stopwatch adds the time spent in actions
' into ActionTime across any number of StartActionTime/StopActionTime pairs. StartDate, CloseJob's
' FinishDate and GetJobDuration give the wall-clock span instead. Serialize and Deserialize share
' SerializationVersion, and a string whose first field differs from it is rejected.
Imports System.Text

Public Class PatchJob
    Public Enum PatchJobType
        Unknown = 0
        Manual = 1
        Automatic = 2
        DaytimePatching = 3
    End Enum

    Public Enum PatchJobScriptType
        Unknown = 0
        PrePatch = 1
        PostPatch = 2
        PreReboot = 3
        PostReboot = 4
    End Enum

    Public Enum PatchJobOperationType
        Unknown = 0
        Installation = 1
        Uninstallation = 2
        Both = 3
    End Enum

    Public Enum PatchJobPolicyType
        Unknown = 0
        Microsoft = 1
        ThirdParty = 2
        MicrosoftThirdParty = 3
    End Enum
    ''' <summary>
    ''' Custom format with no fractional seconds or offset, so serialized dates lose milliseconds
    ''' and DateTimeKind on a round trip.
    ''' </summary>
    Public Const MySQLDateFormat As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Only measures the interval currently running; each finished interval is added into
    ''' ActionTime, which is the value that gets serialized.
    ''' </summary>
    Private ReadOnly _stopWatch As New Stopwatch()

    Private ReadOnly _patchJobGUID As Guid
    Public ReadOnly Property PatchJobGUID() As Guid
        Get
            Return Me._patchJobGUID
        End Get
    End Property

#Region "Properties" 'and properties backend fields

    Public Property StartDate() As DateTime
    Public Property FinishDate() As DateTime
    Public Property JobType() As Integer 'As PatchJobType.... All business logic will be done through enum type
    Public Property PolicyType() As Integer
    Public Property OperationType() As Integer
    Public Property RequiresReboot() As Boolean
    ''' <summary>
    ''' Mirrors whether the stopwatch is running; Serialize writes the flag, but Deserialize
    ''' restores only the flag and not a running stopwatch.
    ''' </summary>
    Public Property Executing() As Boolean
    Public Property InstallHasRun() As Boolean
    Public Property UninstallHasRun() As Boolean
    ''' <summary>
    ''' Total action time in milliseconds, summed over every completed
    ''' StartActionTime/StopActionTime pair.
    ''' </summary>
    Public Property ActionTime() As Long
    Public Property Aborted() As Boolean
    Public Property Closed() As Boolean
    Public Property Sent() As Boolean
#End Region


#Region "Constructors & Overloads"

    ''' <summary>
    ''' Leaves StartDate and FinishDate at the default DateTime; only the constructors that take a
    ''' job type set StartDate, and they use local time.
    ''' </summary>
    Public Sub New()
        Me._patchJobGUID = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Used by Deserialize to keep the serialized identity instead of generating a new Guid.
    ''' </summary>
    Public Sub New(patchJobGuid As Guid)
        Me._patchJobGUID = patchJobGuid
    End Sub

    ''' <summary>
    ''' The enum is stored in the Integer JobType property through its underlying value, so
    ''' Automatic becomes 2.
    ''' </summary>
    Public Sub New(jobType As PatchJobType)
        Me._patchJobGUID = Guid.NewGuid()
        Me.StartDate = DateTime.Now
        Me.JobType = jobType
    End Sub

    Public Sub New(jobType As PatchJobType, policyType As PatchJobPolicyType)
        Me._patchJobGUID = Guid.NewGuid()
        Me.StartDate = DateTime.Now
        Me.JobType = jobType
        Me.PolicyType = policyType
    End Sub

    Public Sub New(patchJobGuid As Guid, jobType As PatchJobType)
        Me._patchJobGUID = patchJobGuid
        Me.StartDate = DateTime.Now
        Me.JobType = jobType
    End Sub
#End Region

#Region "Stopwatches"
    ''' <summary>
    ''' Calling again while running changes nothing, so the interval keeps its first start time.
    ''' </summary>
    Public Sub StartActionTime()
        If Not Me._stopWatch.IsRunning Then
            Me.Executing = True
            Me._stopWatch.Start()
        End If
    End Sub

    ''' <summary>
    ''' Adds the finished interval's milliseconds to ActionTime and resets the stopwatch, so runs of
    ''' 1500 ms and 500 ms leave ActionTime at 2000. Does nothing when the stopwatch is not running.
    ''' </summary>
    Public Sub StopActionTime()
        If Me._stopWatch.IsRunning Then
            Me._stopWatch.Stop()
            Me.ActionTime += Me._stopWatch.ElapsedMilliseconds
            Me._stopWatch.Reset()
            Me.Executing = False
        End If
    End Sub


    Public Function GetActionTime() As TimeSpan
        Return TimeSpan.FromMilliseconds(Me.ActionTime)
    End Function
#End Region

    ''' <summary>
    ''' Returns zero until FinishDate is later than StartDate. That covers a job not yet closed,
    ''' whose FinishDate is still the default, and clock values that go backwards.
    ''' </summary>
    Public Function GetJobDuration() As TimeSpan
        If Me.FinishDate > Me.StartDate Then
            Return Me.FinishDate.Subtract(Me.StartDate)
        End If
        Return TimeSpan.Zero
    End Function

    ''' <summary>
    ''' Picks the largest whole unit the duration reaches and lists it with every smaller unit. For
    ''' 3725 seconds, the total is not under 60, so seconds becomes 5 and minutes the truncated 62.
    ''' That is not under 60, so minutes becomes 2 and hours the truncated 1, giving "1 hour 2
    ''' minutes 5 seconds".
    ''' </summary>
    Public Function FormatDuration(duration As TimeSpan) As String
        Dim seconds As Double = duration.TotalSeconds
        If seconds < 60 Then
            ' The unit is plural unless the value is exactly 1, so 1 gives "1.00 second" and 1.5
            ' gives "1.50 seconds"; a negative duration also lands here.
            Return String.Format("{0:0.00} second{1}", seconds, (If((seconds <> 1), "s", "")))
        End If

        ' From here on, each smaller unit uses its component (0-59), while the largest unit uses
        ' the truncated total.
        seconds = duration.Seconds
        Dim minutes As Double = Math.Truncate(duration.TotalMinutes)
        If minutes < 60 Then
            Return String.Format("{0:0} minute{1} {2:0} second{3}", minutes, (If((minutes <> 1), "s", "")),
                                 seconds, (If((seconds <> 1), "s", "")))
        End If

        minutes = duration.Minutes
        Dim hours As Double = Math.Truncate(duration.TotalHours)
        If hours < 24 Then
            Return String.Format("{0:0} hour{1} {2:0} minute{3} {4:0} second{5}", hours, (If((hours <> 1), "s", "")),
                                 minutes, (If((minutes <> 1), "s", "")), seconds, (If((seconds <> 1), "s", "")))
        End If

        hours = duration.Hours
        Dim days As Double = Math.Truncate(duration.TotalDays)
        Return String.Format("{0:0} day{1} {2:0} hour{3} {4:0} minute{5} {6:0} second{7}", days,
                             (If((days <> 1), "s", "")), hours, (If((hours <> 1), "s", "")), minutes,
                             (If((minutes <> 1), "s", "")), seconds, (If((seconds <> 1), "s", "")))

    End Function

#Region "Serialization - De-serialization / Patching Process"
    ''' <summary>
    ''' Written as the first field and compared as text on read; changing it makes every string
    ''' written with the old value deserialize to Nothing.
    ''' </summary>
    Public Shared SerializationVersion As Integer = 1

    ''' <summary>
    ''' Writes 14 fields separated by "!" with no trailing separator, so Split yields exactly 14
    ''' parts. Booleans are written as True or False, which Convert.ToBoolean reads back, and the
    ''' Guid uses its default hyphenated form.
    ''' </summary>
    Public Function Serialize() As String
        Dim sb = New StringBuilder(5000)
        sb.AppendFormat("{0}!", SerializationVersion)
        sb.AppendFormat("{0}!", Me.PatchJobGUID)
        sb.AppendFormat("{0}!", Me.JobType)
        sb.AppendFormat("{0}!", Me.PolicyType)
        sb.AppendFormat("{0}!", Me.OperationType)
        sb.AppendFormat("{0}!", Me.RequiresReboot)
        sb.AppendFormat("{0}!", Me.Executing)
        sb.AppendFormat("{0}!", Me.InstallHasRun)
        sb.AppendFormat("{0}!", Me.UninstallHasRun)
        sb.AppendFormat("{0}!", Me.ActionTime)
        sb.AppendFormat("{0}!", Me.Sent)
        sb.AppendFormat("{0}!", Me.Closed)
        sb.AppendFormat("{0}!", Me.StartDate.ToString(MySQLDateFormat, Globalization.CultureInfo.InvariantCulture))
        sb.AppendFormat("{0}", Me.FinishDate.ToString(MySQLDateFormat, Globalization.CultureInfo.InvariantCulture))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty string or a version mismatch. Other malformed input is
    ''' not caught: fewer than 14 parts raises IndexOutOfRangeException, and an unparsable Guid,
    ''' number, Boolean or date raises the conversion's exception.
    ''' </summary>
    Public Shared Function Deserialize(serializedPatchJob As String) As PatchJob
        If String.IsNullOrEmpty(serializedPatchJob) Then Return Nothing
        Dim splitted = serializedPatchJob.Split("!"c)

        ' Need to check version
        If splitted(0) <> SerializationVersion.ToString() Then
            Return Nothing
        End If

        ' Fields are read back by position, in the order Serialize writes them, so any new field
        ' must take the same index in both methods.
        Return New PatchJob(New Guid(splitted(1))) With {
                .JobType = Convert.ToInt32(splitted(2)),
                .PolicyType = Convert.ToInt32(splitted(3)),
                .OperationType = Convert.ToInt32(splitted(4)),
                .RequiresReboot = Convert.ToBoolean(splitted(5)),
                .Executing = Convert.ToBoolean(splitted(6)),
                .InstallHasRun = Convert.ToBoolean(splitted(7)),
                .UninstallHasRun = Convert.ToBoolean(splitted(8)),
                .ActionTime = Convert.ToInt64(splitted(9)),
                .Sent = Convert.ToBoolean(splitted(10)),
                .Closed = Convert.ToBoolean(splitted(11)),
                .StartDate = Convert.ToDateTime(splitted(12), Globalization.CultureInfo.InvariantCulture),
                .FinishDate = Convert.ToDateTime(splitted(13), Globalization.CultureInfo.InvariantCulture)
            }
    End Function
#End Region

#Region "Evvalin Display Functions"
    Public Function GetOperationTypeDisplayText() As String
        Select Case Me.OperationType
            Case PatchJobOperationType.Both
                Return "Install/Uninstall"
            Case PatchJobOperationType.Installation
                Return "Install"
            Case PatchJobOperationType.Uninstallation
                Return "Uninstall"
            Case Else
                Return "N/A"
        End Select
    End Function

    ''' <summary>
    ''' Automatic is shown as "Policy", while Unknown and any value outside the enum give "Error".
    ''' </summary>
    Public Function GetPatchJobTypeDisplayText() As String
        Select Case Me.JobType
            Case PatchJobType.Manual
                Return "Manual"
            Case PatchJobType.Automatic
                Return "Policy"
            Case PatchJobType.DaytimePatching
                Return "Policy (Daytime Patching)"
            Case Else ' Unknown
                Return "Error"
        End Select
    End Function


    ''' <summary>
    ''' Shared because it works on a script type passed in rather than on any field of the job.
    ''' </summary>
    Public Shared Function GetPatchJobScriptTypeDisplayText(scriptType As Integer) As String
        Select Case scriptType
            Case PatchJobScriptType.PrePatch
                Return "Pre-Patch"
            Case PatchJobScriptType.PostPatch
                Return "Post-Patch"
            Case PatchJobScriptType.PreReboot
                Return "Pre-Reboot"
            Case PatchJobScriptType.PostReboot
                Return "Post-Reboot"
        End Select

        Return "Unknown"
    End Function

    ''' <summary>
    ''' Any other value, including MicrosoftThirdParty and Unknown, gives "N/A".
    ''' </summary>
    Public Function GetPatchJobPolicyTypeDisplayText() As String
        Select Case Me.PolicyType
            Case PatchJobPolicyType.Microsoft
                Return "Microsoft"
            Case PatchJobPolicyType.ThirdParty
                Return "Third Party"
            Case Else
                Return "N/A"
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Sets FinishDate to local time, matching the local StartDate that the typed constructors set,
    ''' so GetJobDuration compares times of the same kind.
    ''' </summary>
    Public Sub CloseJob()
        Me.Closed = True
        Me.FinishDate = DateTime.Now
    End Sub

    ''' <summary>
    ''' Reports whether the operation this job covers has run, and Both needs both flags. An
    ''' OperationType outside the enum gives False, and no path here returns Nothing.
    ''' </summary>
    Public Function HasRun() As Boolean?
        Select Case Me.OperationType
            Case PatchJobOperationType.Installation
                Return Me.InstallHasRun
            Case PatchJobOperationType.Uninstallation
                Return Me.UninstallHasRun
            Case PatchJobOperationType.Both
                Return Me.InstallHasRun AndAlso Me.UninstallHasRun
        End Select
        Return False
    End Function
End Class
