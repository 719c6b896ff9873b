' Base bookkeeping for a worker thread. Each instance takes the next number from a shared counter
' as its id. It carries a name, task and subtask text, a watchdog counter, and keep-running and
' ended flags. Stopping, pausing and watchdog jogging are overridable hooks, and without overrides
' stopping aborts the thread.
Imports System.Threading

Public Class clsThreadBasics
    ''' <summary>
    ''' Exposed read-only through KeeepRunning; nothing in this class sets it to False.
    ''' </summary>
    Protected _keepRunning As Boolean = True
    Protected _threadEnded As Boolean = False
    ''' <summary>
    ''' No code in this class assigns it, so a derived class must set it for AbortThread to act;
    ''' AbortThread and OnThreadExit clear it.
    ''' </summary>
    Protected _runningThread As Thread = Nothing
    Protected _watchdogCounter As Integer = 0

    ''' <summary>
    ''' Shared by all instances: the first instance gets ThreadId 1, the next one 2, and so on.
    ''' </summary>
    Shared _threadIdCounter As Integer = 1
    Protected _threadId As Integer = -1
    Protected _threadName As String = "Unnamed Thread"
    Protected _threadTask As String = "No Task"
    Protected _threadSubTask As String = "No Sub Task"

    Public Sub New(name As String)
        _threadId = _threadIdCounter
        _threadIdCounter += 1
        _threadName = name
    End Sub

    Public ReadOnly Property ThreadId As Integer
        Get
            Return _threadId
        End Get
    End Property
    Public ReadOnly Property KeeepRunning As Boolean
        Get
            Return _keepRunning
        End Get
    End Property

    Public ReadOnly Property ThreadEnded As Boolean
        Get
            Return _threadEnded
        End Get
    End Property

    Public Property ThreadName As String
        Get
            Return _threadName
        End Get
        Set(value As String)
            _threadName = value
        End Set
    End Property

    Public Property ThreadTask As String
        Get
            Return _threadTask
        End Get
        Set(value As String)
            _threadTask = value
        End Set
    End Property

    ''' <summary>
    ''' Reads back the stored subtask, a space, then GetSubtaskAdditionalInformation(); with the
    ''' base empty string, "Scanning" reads as "Scanning ".
    ''' </summary>
    Public Property ThreadSubTask As String
        Get
            Return _threadSubTask & " " & GetSubtaskAdditionalInformation()
        End Get
        Set(value As String)
            _threadSubTask = value
        End Set
    End Property

    Public ReadOnly Property WatchdogCounter As Integer
        Get
            Return _watchdogCounter
        End Get
    End Property

    Protected Sub OnNewSection(task As String, subtask As String)
        ThreadTask = task
        ThreadSubTask = subtask
    End Sub

    Public Sub IncrementWatchdog()
        _watchdogCounter += 1
    End Sub

    Public Sub ResetWatchdog()
        _watchdogCounter = 0
    End Sub

    ''' <summary>
    ''' Marks the thread ended and drops the reference; AbortThread calls this even when no thread
    ''' was set.
    ''' </summary>
    Public Sub OnThreadExit()
        _threadEnded = True
        _runningThread = Nothing
    End Sub

    Public Overridable Sub AbortThread()
        If _runningThread IsNot Nothing Then
            _runningThread.Abort()
            _runningThread = Nothing
        End If
        OnThreadExit()
    End Sub

    Public Overridable Function IsPaused() As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Unless overridden, this aborts the thread outright.
    ''' </summary>
    Public Overridable Sub AttemptToStopThread()
        AbortThread()
    End Sub

    Public Overridable Sub JogWatchdog()
    End Sub

    Public Overridable Function GetSubtaskAdditionalInformation() As String
        Return ""
    End Function
End Class
