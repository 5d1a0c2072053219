' Reports timed progress for backup and restore jobs through events raised from a
' System.Timers.Timer, with each job's length estimated from the last measured run of the same
' kind. After ProgressEventActive is set, JobStart resets the tick counters from JobDuration,
' starts a 250 ms timer and waits up to one second for the first tick to report the start.
' TimerStart switches the ticks to stepping progress. JobEnd, or AsyncJobEnd for async jobs, marks
' completion, so the next tick reports 100% and raises JobCompleted. TimerStop stores the elapsed
' time as the estimate for the next job. The caller's thread and the Elapsed handler share
' _timerState, which is guarded by _stateLock when written.
Imports System.Timers

Friend Class cBackupProgress
    Inherits cJobProgress

    Sub New()
        _jobType = "Backup"
    End Sub
    Protected Overrides Sub UpdateProgress()

    End Sub

    Public Overrides Property JobDuration As TimeSpan
        Get
            Return _estimatedJobDuration
        End Get
        Set(value As TimeSpan)
            _estimatedJobDuration = value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so every cBackupProgress instance reads the duration last stored by any of them,
    ''' while cRestoreProgress keeps its own value.
    ''' </summary>
    Private Shared _estimatedJobDuration As TimeSpan
End Class

Friend Class cRestoreProgress
    Inherits cJobProgress

    Sub New()
        _jobType = "Restore"
    End Sub

    Public Overrides Property JobDuration As TimeSpan
        Get
            Return _estimatedJobDuration
        End Get
        Set(value As TimeSpan)
            _estimatedJobDuration = value
        End Set
    End Property

    Private Shared _estimatedJobDuration As TimeSpan
    Protected Overrides Sub UpdateProgress()

    End Sub
End Class

Friend MustInherit Class cJobProgress

    Public Event ProgressChanged(ByVal percentage As Integer, ByVal description As String)
    Public Event JobCompleted(ByVal rc As Integer)

    Public ProgressEventActive As Boolean = False
    ''' <summary>
    ''' Tick length in milliseconds, also used as the divisor that turns JobDuration into a tick
    ''' count.
    ''' </summary>
    Private Const _defaultProgressInterval = 250
    Private WithEvents _timer As Timers.Timer = Nothing
    Private Enum eTimerState
        eNotSet = 0
        eReportStart = 1
        eReportStartCompleted
        eReportProgress
        eReportCompleted
    End Enum
    Private _timerState As eTimerState = eTimerState.eNotSet
    Protected _jobType As String = "(unknown)"
    Private _jobDescription As String = ""
    Private _jobRc As Integer = -1
    Private _jobStartTime As Date = Nothing
    Private _initialized As Boolean = False
    Private _timerLock As New Object
    Private _stateLock As New Object
    Private _timerWaitFlag As Boolean = False
    Private _manResetEvent As Threading.ManualResetEvent
    Private _asyncJob As Boolean = False
    Private _jobCnt As Integer = 0
    Private _jobCntMax As Integer = 0
    Private _oldProgress As Integer = -1

    Public MustOverride Property JobDuration() As TimeSpan

    Public Sub JobStart()

        ' When disabled, _initialized stays False, so every other public method returns at once.
        If Not ProgressEventActive Then Return

        _initialized = True

        ClearProgress()
        If IsNothing(_timer) Then _timer = New Timers.Timer
        _timer.Enabled = False
        _timer.AutoReset = True
        _timer.Interval = _defaultProgressInterval
        setTimerState(eTimerState.eReportStart)
        _timer.Enabled = True
        ' Blocks the caller until the first tick has reported the start, or for at most one
        ' second.
        wait4Timer()
    End Sub

    Public Sub JobEnd(ByVal rc As Integer)

        If Not _initialized Then Return
        ' While an async job is pending, JobEnd does nothing; AsyncJobEnd clears the flag first
        ' and then calls JobEnd.
        If _asyncJob Then Return

        _jobRc = rc
        FinishProgress()
        setTimerState(eTimerState.eReportCompleted)
    End Sub

    Public Sub TimerStart(ByVal description As String)

        If Not _initialized Then Return

        _jobDescription = description
        _jobStartTime = Date.Now
        setTimerState(eTimerState.eReportProgress)
    End Sub
    Public Sub TimerStop()

        If Not _initialized Then Return

        ' The setter writes the subclass's shared estimate, which the next ClearProgress turns
        ' into a tick count.
        JobDuration = Date.Now - _jobStartTime
    End Sub
    Private Sub clearTimer()

        setTimerState(eTimerState.eNotSet)
        If Not IsNothing(_timer) Then _timer.Enabled = False
    End Sub
    Private Sub setTimerState(ByVal state As eTimerState)

        SyncLock _stateLock
            _timerState = state
        End SyncLock
    End Sub
    Private Sub wait4Timer()

        ' If the first tick runs before _timerWaitFlag is set, signalTimer skips Set, and the wait
        ' ends through the one-second timeout.
        If _timerState = eTimerState.eNotSet Then Return

        SyncLock _timerLock
            _timerWaitFlag = True
            If IsNothing(_manResetEvent) Then _manResetEvent = New Threading.ManualResetEvent(False)
            _manResetEvent.Reset()
        End SyncLock

        ' czekaj na event z timera max 1 sek.
        _manResetEvent.WaitOne(1000, True)

        SyncLock _timerLock
            _timerWaitFlag = False
        End SyncLock
    End Sub
    Private Sub signalTimer()

        SyncLock _timerLock
            If _timerWaitFlag Then
                _manResetEvent.Set()
            End If

        End SyncLock
    End Sub

    Public Function AsyncJobStart() As Integer
        ' Returns -1 when disabled; otherwise the function ends without a Return and so returns 0.
        If Not ProgressEventActive Then Return -1

        _asyncJob = True
    End Function
    Public Sub AsyncJobEnd(ByVal rc As Integer)

        If Not _initialized Then Return

        _asyncJob = False
        JobEnd(rc)
    End Sub
    Friend ReadOnly Property StatusDescription() As String
        Get
            Dim retVal As String = _jobType & ":"
            retVal &= vbCrLf & "duration=" & JobDuration.TotalMilliseconds
            Return retVal
        End Get
    End Property

    Private Sub _timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _timer.Elapsed
        ' The state is copied once, so a change from another thread during this tick does not
        ' switch branches partway through.
        Dim state As eTimerState = _timerState

        Select Case state
            Case eTimerState.eReportStart
                ' Moving on before the report makes later ticks idle until TimerStart or JobEnd
                ' sets a new state.
                setTimerState(eTimerState.eReportStartCompleted)
                OnProgressReport(state)
                signalTimer()
            Case eTimerState.eReportStartCompleted
                ' nic nie rob
            Case eTimerState.eReportProgress
                CalculateProgress()
                OnProgressReport(state)
            Case eTimerState.eReportCompleted
                ' Setting eNotSet first sends the next tick to Case Else, which disables the
                ' timer.
                setTimerState(eTimerState.eNotSet)
                FinishProgress()
                OnProgressReport(state)
                OnJobCompleted()
            Case Else
                clearTimer()
        End Select
    End Sub

    Private Sub ClearProgress()
        _jobCnt = 0
        ' Example: a last run of 5000 ms gives 5000 / 250 = 20 ticks. With no stored duration the
        ' result is 0, which is raised to 1 so OnProgressReport never divides by zero.
        _jobCntMax = JobDuration.TotalMilliseconds / _defaultProgressInterval
        If _jobCntMax = 0 Then _jobCntMax = 1
    End Sub
    Private Sub FinishProgress()
        _jobCnt = _jobCntMax
    End Sub
    Private Sub CalculateProgress()
        _jobCnt += 1
        ' Capped one tick short of the maximum, so with 20 ticks the progress stops at 95% until
        ' FinishProgress sets it to the full count.
        If _jobCnt > _jobCntMax - 1 Then _jobCnt = _jobCntMax - 1
    End Sub
    Protected Overridable Sub UpdateProgress()

    End Sub
    Private Sub OnProgressReport(ByVal state As eTimerState)

        ' Example: 10 * 100 / 20 = 50%. The Double result is rounded into the Integer.
        Dim progress As Integer = _jobCnt * 100 / _jobCntMax
        Dim changed As Boolean = False

        ' Only a changed percentage raises ProgressChanged, so repeated ticks at the cap stay
        ' silent.
        If _oldProgress <> progress Then
            changed = True
            _oldProgress = progress
        End If

        If Not changed Then Return

        Dim description As String = ""
        Select Case state
            Case eTimerState.eReportStart
                description = "Oczekiwanie na połączenie..."
            Case eTimerState.eReportProgress
                description = _jobDescription
            Case eTimerState.eReportCompleted
                description = "Zakończenie..."
            Case Else
                description = "(" & state.ToString & ")"
        End Select

        RaiseEvent ProgressChanged(progress, description)
    End Sub

    Private Sub OnJobCompleted()
        RaiseEvent JobCompleted(_jobRc)
    End Sub
End Class
