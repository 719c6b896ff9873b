Imports System.Threading

''' <summary>
'''    Class used to track threads and add/store Events
'''    Thread Events are ways to track what happens in the thread for debugging purposes.
'''    It tracks Events in 3 different levels based on their priority: Critical, Significant, and Normal
'''    Critical Events are the most important of the 3 types and should be used for thread state changes that cannot be expected.
'''       I.E. Processed xx records of 0 - Critical Level
'''       I.E. Error Occurred... - Critical Level
''' </summary>
''' <history>
''' 04/07/2013
''' </history>

Public Class TrackableThread


#Region "Member Variables"

    Protected myThreadId As Integer
    Protected myHasThreadEndeded As Boolean = False
    Protected myKeepRunning As Boolean = True
    Protected myThread As Thread = Nothing
    Protected myWatchdogCounter As Integer = 0
    Private myThreadName As String

    Private _threadTask As String = ""
    Private _threadSubTask As String = ""

#End Region 'Member Variables

#Region "Static"
    ''' <summary>
    ''' Shared by every subclass; ids start at 1, only ever go up and are never reused after a
    ''' thread leaves the list.
    ''' </summary>
    Private Shared myThreadAutoCounter As Integer = 1           ' Global counter for my threads
    ''' <summary>
    ''' Provide access to array/list containing every possible thread object instance of the 'TrackableThread' class or subclass
    ''' </summary>
    Private Shared myAllThreadsList As New List(Of TrackableThread)


#End Region

#Region "Properties"
    Public ReadOnly Property ThreadId() As Integer
        Get
            Return Me.myThreadId
        End Get
    End Property
    Public ReadOnly Property HasThreadEnded() As Boolean
        Get
            Return Me.myHasThreadEndeded
        End Get
    End Property
    Public ReadOnly Property KeepRunning() As Boolean
        Get
            Return Me.myKeepRunning
        End Get
    End Property
    Public ReadOnly Property ThreadName() As String
        Get
            Return Me.myThreadName
        End Get
    End Property
    Public ReadOnly Property WatchdogCounter() As Integer
        Get
            Return Me.myWatchdogCounter
        End Get
    End Property
    Public Property ThreadTask() As String
        Get
            Return _threadTask
        End Get
        Set(value As String)
            _threadTask = value
        End Set
    End Property
    Public Property ThreadSubTask() As String
        Get
            ' Always appends a space and the override text, so "Loading" with the base override
            ' reads "Loading " with a trailing space.
            Return _threadSubTask & " " & GetSubtaskAdditionalInformation()
        End Get
        Set(value As String)
            _threadSubTask = value
        End Set
    End Property
    Public ReadOnly Property WinOsThreadId() As Integer
        Get
            If Me.myThread Is Nothing Then
                Return 0
            Else
                ' This is the managed id; it is 0 before a thread exists and after OnThreadExit or
                ' AbortThread clear the reference.
                Return Me.myThread.ManagedThreadId
            End If
        End Get
    End Property

#End Region


    ' ....................................................
    ''' <summary>
    ''' Override with thread-specific logic
    ''' </summary>
    ''' <history>
    ''' 06/07/2012
    ''' </history>
    Public Overridable Function GetSubtaskAdditionalInformation() As String
        '---------------------------------------------
        'Base class (does nothing}
        '---------------------------------------------
        Return ""     ' nothing
    End Function


#Region " * * * E V E N T S   * * * "

    ' Is it true that tho C# .NET Framework, queues do not need to be syncronized when only on thread calls the enueue and a second thread calls dequeue?


    Public queueCriticalEventQueue As New Queue(Of ThreadEvent)
    Public queueSignificantEventQueue As New Queue(Of ThreadEvent)
    Public queueNormalEventQueue As New Queue(Of ThreadEvent)

    ''' <summary>
    ''' One lock per instance guards all three queues, so adding and dumping through the methods
    ''' below never overlap.
    ''' </summary>
    Private _lockObject As New Object

    Private Const MAX_CRITICAL_QUEUE_COUNT As Int32 = 25
    Private Const MAX_SIGNIFICANT_QUEUE_COUNT As Int32 = 25
    Private Const MAX_NORMAL_QUEUE_COUNT As Int32 = 25

#End Region

    ' .......................................................
    Public Sub New(ByVal name As String)
        ' The id comes from the counter under the list lock, so concurrent constructors never get
        ' the same id.
        SyncLock myAllThreadsList
            Me.myThreadId = myThreadAutoCounter
            myThreadAutoCounter = myThreadAutoCounter + 1   ' increment counter
        End SyncLock

        ' The instance joins the global list before its name is set, and stays there until
        ' OnThreadExit is called with removal enabled.
        SyncLock myAllThreadsList
            myAllThreadsList.Add(Me)
        End SyncLock

        myThreadName = name

    End Sub

    ''' <summary>
    ''' Increment the trackable thread 'base object's' watchdog
    ''' </summary>
    Public Sub IncrementWatchdog()
        Me.myWatchdogCounter += 1
    End Sub

    ''' <summary>
    '''     Reset watchdog to zero
    ''' </summary>
    Public Sub ResetWatchdog()
        myWatchdogCounter = 0
    End Sub


#Region " * * *  E V E N T O L O G Y   * * * "

#Region " T  H  R  E  A  D    E V E N T    C L  A S S "
    ''' <summary>
    ''' An event with a value outside these three members is dropped silently by AddEvent.
    ''' </summary>
    Public Enum ThreadEventLevels
        Critical
        Significant
        Normal
    End Enum

    ''' <summary>
    ''' Simple class to store the timestamp, message, and level that a thread event should be.  There will be a compiler directive in the future that will
    ''' have the thread ignore events beneath it's assigned level...
    ''' </summary>
    Public Class ThreadEvent
        Public Sub New(ByVal eventMessage As String, ByVal eventLevel As ThreadEventLevels)
            ' Local time taken when the event is created.
            Me.Timestamp = DateTime.Now()
            Me.Message = eventMessage
            Me.Level = eventLevel
        End Sub

        ''' <summary>
        ''' Provides a way to set the timestamp of the event in which something occured in the thread
        ''' </summary>
        ''' <value>Normally this value should be assigned in the _constructor class_, but since this will be most likely used to deserialzied
        ''' from a server, setting this value is crucial when creating the object in the 'Receiving' function.</value>
        ''' <returns>Timestamp that the thread event occured on - other threads watching this thread event will display that local time, so this
        ''' needs to be converted from UTC</returns>
        Public Property Timestamp As DateTime
        ''' <summary>
        ''' Message description of the event
        ''' </summary>
        Public Property Message As String
        Public Property Level As ThreadEventLevels
    End Class

#End Region ' T H R E A D    E V E N T    C L  A S S


    ' .............................................................
    Private Sub AddEventToQueue(ByVal te As ThreadEvent, ByVal q As Queue(Of ThreadEvent), ByVal max_count As Int32)
        ' Trims and enqueues under the same lock as the dump, so a dump never enumerates a queue
        ' while it changes.
        SyncLock _lockObject
            Try
                ' Trimming runs before the enqueue, so a queue settles at max_count + 1 entries,
                ' 26 for a limit of 25, and the oldest go first.
                While q.Count > max_count
                    q.Dequeue()
                End While
                q.Enqueue(te)       ' add event to end of the queue (fifo)
                Return

            Catch ex As Exception
                ' oops..
                Return
            End Try
        End SyncLock
    End Sub

    Public Sub AddEvent(ByVal level As ThreadEventLevels, ByVal message As String)
        '-----------------------------------------------------------------
        ' Adds a new event to the specific event queue based on its level
        '-----------------------------------------------------------------
        Dim te As New ThreadEvent(message, level)

        Select Case te.Level
            Case ThreadEventLevels.Critical
                AddEventToQueue(te, Me.queueCriticalEventQueue, MAX_CRITICAL_QUEUE_COUNT)

            Case ThreadEventLevels.Significant
                AddEventToQueue(te, Me.queueSignificantEventQueue, MAX_SIGNIFICANT_QUEUE_COUNT)

            Case ThreadEventLevels.Normal
                AddEventToQueue(te, Me.queueNormalEventQueue, MAX_NORMAL_QUEUE_COUNT)

            Case Else
                ' EVENT LEVEL NOT SUPPORTED, IGNORE EVENT
        End Select
    End Sub

    Private Sub DumpQueueToStringBuilder(ByVal q As Queue(Of ThreadEvent), ByRef sb As System.Text.StringBuilder)
        SyncLock _lockObject
            Try
                ' Oldest events come first, indented under the three-space headers.
                For Each evt As ThreadEvent In q
                    sb.AppendLine(String.Format("      {0}: {1}", evt.Timestamp.ToString("MM/dd/yyyy hh:mm:ss.fff tt"), evt.Message))
                Next
                Return
            Catch ex As Exception
                Return
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The order is fixed: Critical, Significant, Normal, then any custom text from an override.
    ''' </summary>
    Public Sub DumpEventsToStringBuilder(ByRef sb As System.Text.StringBuilder)
        sb.AppendLine("   Critical Queue Contents:")
        DumpQueueToStringBuilder(Me.queueCriticalEventQueue, sb)
        sb.AppendLine("   Significant Queue Contents:")
        DumpQueueToStringBuilder(Me.queueSignificantEventQueue, sb)
        sb.AppendLine("   Normal Queue Contents:")
        DumpQueueToStringBuilder(Me.queueNormalEventQueue, sb)
        DumpCustomInformationToStringBuilder(sb)
    End Sub

    Public Overridable Sub DumpCustomInformationToStringBuilder(ByVal sb As System.Text.StringBuilder)
        '---------------------------------------------------------------------------
        ' By Default does nothing, but overrides should use this to dump their own
        ' custom information
        '---------------------------------------------------------------------------
    End Sub

#End Region


#Region " * * *  T H R E A D   U T I L I T Y   S U B S  * * * "

    ''' <summary>
    ''' Obtain access to the entire list of 'trackable thread' objects instanciated (i.e. running threads)
    ''' </summary>
    ''' <value>Array containing reference to every 'trackable thread' object created thus far</value>
    ''' <returns>List(Of 'Trackable Thread' objects) (works with any subclasses of this object)</returns>
    ''' <remarks>Returns a copy of the list taken under a lock, so the copy can be looped over safely</remarks>
    Public Shared ReadOnly Property AllTrackableThreads() As List(Of TrackableThread)
        Get
            Dim myListCopy As New List(Of TrackableThread)

            ' Add to it ...
            SyncLock myAllThreadsList
                For Each aThread As TrackableThread In myAllThreadsList
                    myListCopy.Add(aThread)
                Next
            End SyncLock

            Return myListCopy
        End Get
    End Property

    Public Sub OnThreadExit(Optional removeFromGlobalList As Boolean = True)
        ' Set flags
        Me.myHasThreadEndeded = True
        ' Clearing the reference makes WinOsThreadId return 0 and stops AbortThread from aborting
        ' again.
        Me.myThread = Nothing
        If (removeFromGlobalList) Then
            SyncLock myAllThreadsList
                Try
                    If (myAllThreadsList.Contains(Me)) Then
                        myAllThreadsList.Remove(Me)
                    End If
                Catch ex As Exception
                    ' oops
                End Try
            End SyncLock
        End If
    End Sub

    Public Overridable Sub AbortThread()
        ' try to kill if still alive
        Dim threadToAbort As Thread = Me.myThread
        If (threadToAbort IsNot Nothing) Then
            ' The injected abort is rethrown past the worker loop's Catch, so the OnThreadExit at
            ' the end of that loop is skipped; the call below sets the ended flag and removes the
            ' instance instead.
            threadToAbort.Abort()
            Me.myThread = Nothing
        End If
        ' Just in case
        OnThreadExit(True)
    End Sub

    Public Overridable Sub AttemptToStopThread(Optional secondsToWait As Integer = 5)
        ' The base version ignores secondsToWait and aborts at once.
        AbortThread()
    End Sub

#End Region ' T H R E A D   X    S U B S


#Region " * * * W A T C H D O G   R E L A T E D * * *"
    ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . .
    'WATCHDOG-RELATED
    ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . .
    ''' <summary>
    ''' Derived Watchdog classes will override to achieve specific behaviours, such a TCP Connect
    ''' </summary>
    ''' <remarks>Derived classes will use this function to know how/when to reset their internal watchdogs</remarks>
    Public Overridable Sub JogWatchdog()
        '----------------------------------------------------------------------------------------------------
        ' By default, does nothing.
        ' At minimum, thread logic will want to perform a WaitOne on it's EventKickStartTask object
        ' within the BackgroundThreadLoop() function, if not more logic.  At a minimum, a process should
        ' kick the event task object at least once every 1/3 (one-third) second in order to offer a 
        ' watchdog style reset so that the loop will not repeat until it again calls WaitOne.
        '----------------------------------------------------------------------------------------------------
    End Sub
#End Region

    ''' <summary>
    ''' To be called by the control module when the user wants to close out the application
    ''' </summary>
    Public Sub ResetKeepRunningFlag()
        '-----------------------------------------------------------------------------------------------
        'For Hard Close (TRUE by default)
        '-----------------------------------------------------------------------------------------------
        myKeepRunning = False
    End Sub

End Class


Public Class TrackableWorkerThread : Inherits TrackableThread
    Public Delegate Sub WorkerThreadDelegate()

    ''' <summary>
    ''' Repeated Set calls before the worker wakes merge into a single release.
    ''' </summary>
    Private _eventStartTask As New AutoResetEvent(False)        ' executing the 'Set' function will set this event to signaled state until a WaitOne() is called (for one thread only) (auto-resets)
    Private _workerThreadReadyForActivation As Boolean = True
    Private _methodToRun As WorkerThreadDelegate

    ' ... ... ... ... ... ... ... ... ... ... ... . 
    Public Sub New(Name As String, Method As WorkerThreadDelegate)
        MyBase.New(Name)
        _methodToRun = Method
        ' The loop thread starts before this constructor returns and before any subclass
        ' constructor runs.
        myThread = New Thread(AddressOf BackgroundThreadLoop)
        myThread.Priority = ThreadPriority.Normal
        ' A background thread does not keep the process alive at shutdown.
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    ' . . . . . . . . . . . . . . . . . . . . . . . . . 
    Public Sub BackgroundThreadLoop()
        '-------------------------------------------------------------------------
        ' This is our actual 'background thread loop' and reacts to requests
        '-------------------------------------------------------------------------
        While (KeepRunning)
            Try
                ' True only while blocked waiting, so AttemptToStartThread drops a request made
                ' during a run instead of queuing it.
                _workerThreadReadyForActivation = True
                _eventStartTask.WaitOne()                   ' this will block until later the event task is 'releasedd' by executing the 'set' function.
                _workerThreadReadyForActivation = False

                ' Check for rudimentary exit condition
                If Not KeepRunning Then
                    ' exit the background thread
                    Exit While
                End If

                ' Super basic/simple thread execution - runs the function when the event gets set
                _methodToRun.Invoke()
            Catch ex As Exception
                ' Oh well
                AddEvent(ThreadEventLevels.Critical, "Error Occurred: " & ex.Message)
            End Try

        End While

        ' Thread ending ...
        OnThreadExit()  ' set flags
    End Sub


    ' …………………………………………………………
    ''' <summary>
    ''' Call to tell this thread that it should try to run
    ''' </summary>
    Public Sub AttemptToStartThread()
        '-------------------------------------------------------------------
        ' Make sure that the thread wants to get kicked off
        If (_workerThreadReadyForActivation) Then
            ' Start it
            Me._eventStartTask.Set()
        End If
    End Sub

    ''' <summary>
    ''' Parent should first set the 'keep running' flag to false with the hopes that this will cause the thread
    ''' to exit on it's own.  If the thread does not exit cleanly, then go for the abort...
    ''' </summary>
    Public Overrides Sub AttemptToStopThread(Optional ByVal secondsToWait As Integer = 5)
        ' The flag must be cleared before the Set below, or the woken thread would run the method
        ' again instead of exiting.
        myKeepRunning = False
        ' Break the thread out of its 'sleep/wait' condition
        _eventStartTask.Set()
        ' Always blocks the full wait, 5000 ms for the default 5, even if the thread ends sooner;
        ' a run still in progress after that is aborted.
        System.Threading.Thread.Sleep(secondsToWait * 1000)
        If Not myHasThreadEndeded Then
            ' Now abort then
            AbortThread()
        End If
    End Sub


End Class
