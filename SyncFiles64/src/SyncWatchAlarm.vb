Imports System.Threading
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncCommonLib.SyncCommon
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib.MFTEnums
Imports DorleTra
Imports SyncDBLib
Imports ZendaTec
Imports SyncObjSecurityLib
Imports DorleTra.MELRADEXException
Imports DorleTra.MELRADEXException.MELRADEXExceptionTypes
Imports MELRADEXWPFLib
Imports SyncUtilLib

#Region "SPITimer Class"

''' <summary>
''' Wrapper class for timers used for progress notifications and for the SyncWatch class
''' </summary>
''' <remarks>The entire class MUST remain within this file</remarks>
Friend Class MELRADEXTimer
    Implements IDisposable

    Private Const ModuleName As String = "SPITimer"

    ''' <summary>
    ''' SyncWatchAlarm is 0, the default of m_TimerType, so the constructor only has to store
    ''' non-alarm types.
    ''' </summary>
    Enum TimerTypes
        SyncWatchAlarm
        SyncProgressTimer = 2
    End Enum

    ''' <summary>
    ''' Created with the instance and set to Nothing only by Dispose, hence the null checks in
    ''' the members.
    ''' </summary>
    Private m_Timer As New System.Timers.Timer
    Private m_AlarmType As SyncWatch.EnumTimerAlarms
    Private m_EventType As Progress.EnumTimers
    Private m_TimerType As TimerTypes
    ''' <summary>
    ''' Set by StopTimer and cleared each time a handler fires. TimerFired restarts only while
    ''' it is still False.
    ''' </summary>
    Private m_CancelTimer As Boolean
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
#End Region
#Region "Methods"

    ''' <summary>
    ''' Set up the timer.
    ''' </summary>
    ''' <param name="Interval">Desired number of milliseconds between events</param>
    Public Sub New(Optional Interval As Double = 0, Optional TimerType As TimerTypes = TimerTypes.SyncWatchAlarm)
        Dim StkKey As Integer
        Try
            StkKey = cMELRADEX.MELRADEX_RoutinePush(String.Format("{0}.New Interval={1}, TimerType={2}", ModuleName, Interval, TimerType.ToString), -2)
            m_Timer.Enabled = False 'When created make sure the timer does not run
            ' One-shot: each handler decides whether the timer runs again.
            m_Timer.AutoReset = False 'Wants to be triggered just once
            If TimerType = TimerTypes.SyncWatchAlarm Then
                AddHandler m_Timer.Elapsed, AddressOf AlarmFired
            Else
                m_TimerType = TimerType
                m_Timer.AutoReset = False 'ElapsedHandler will decide when to restart the timer depending on if there is further work to do
                AddHandler m_Timer.Elapsed, AddressOf TimerFired
            End If
            If Interval > 0 Then
                ' AutoReset is True only while Interval is assigned. With both Enabled and
                ' AutoReset False on a timer that has run before, assigning Interval raises
                ' Elapsed once. AutoReset is back to False before any Start.
                m_Timer.AutoReset = True
                m_Timer.Interval = Interval
                m_Timer.AutoReset = False
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StkKey)
        End Try
    End Sub

    Public Property AlarmType As SyncWatch.EnumTimerAlarms
        Get
            Return m_AlarmType
        End Get
        Set(value As SyncWatch.EnumTimerAlarms)
            m_Timer.AutoReset = False
            m_AlarmType = value
            cMELRADEX.cMELRADEXLog.InsertMsg("SPITimer AlarmType set to " & value.ToString, True, True)
        End Set
    End Property

    Public Property EventType As Progress.EnumTimers
        Get
            Return m_EventType
        End Get
        Set(value As Progress.EnumTimers)
            m_EventType = value
            cMELRADEX.cMELRADEXLog.InsertMsg("SPITimer EventType set to " & value.ToString, True, True)
        End Set
    End Property

    Public Property Interval As Double
        Get
            If m_Timer Is Nothing Then Return 0
            Return m_Timer.Interval
        End Get
        Set(value As Double)
            If Not m_Timer Is Nothing Then
                ' Floor of 15 ms, e.g. 5 becomes 15.
                If value < 15 Then value = 15 'never smaller than 15 milliseconds
                ' Same AutoReset toggle as in the constructor, to avoid an unwanted Elapsed.
                m_Timer.AutoReset = True
                m_Timer.Interval = value
                m_Timer.AutoReset = False
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & String.Format(" EventType={0}, AlarmType={1}, Interval set to {2}", m_EventType.ToString, m_AlarmType.ToString, value), True, True)
            End If
        End Set
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            If m_Timer Is Nothing Then Return False
            Return m_Timer.Enabled
        End Get
    End Property


    ''' <summary>
    ''' Set the wait time for the timer and start the timer
    ''' </summary>
    ''' <param name="Interval">Number of milliseconds to wait before firing (0 or omitted = use previous wait time)</param>
    ''' <remarks>Immediately sets the timer values when called</remarks>
    Public Sub StartTimer(Optional Interval As Double = 0)
        ' Stopping first makes a restart count the full interval from now.
        If Not m_Timer Is Nothing AndAlso m_Timer.Enabled Then m_Timer.Stop() 'Shut off the existing timer because we're about to start up its value again
        ' During shutdown, or without cProgress, the timer stays stopped.
        If cMELRADEX.MELRADEX_TerminateProgram OrElse cProgress Is Nothing Then Return
        If Interval > 0 Then
            ' Bounded to 15 ms through Integer.MaxValue ms (about 24.8 days), a timer's longest.
            If Interval < 15 Then Interval = 15 'cannot go lower than 15 milliseconds
            If Interval > Integer.MaxValue Then Interval = Integer.MaxValue
            m_Timer.AutoReset = True
            m_Timer.Interval = Interval
            m_Timer.AutoReset = False
        Else
            ' Only used for the log line; Start reuses the timer's current interval.
            Interval = m_Timer.Interval
        End If
        m_Timer.Start()
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & String.Format("Timer Started for EventType={0}, AlarmType={1}" & vbCrLf & "Interval={2:n0}, ExpireTime.ToLocalTime={3:HH:mm:ss.fff}", m_EventType.ToString, m_AlarmType.ToString, Interval, Now.AddMilliseconds(Interval)), True, True)
    End Sub

    Public Sub StopTimer()
        ' Also while TimerFired runs, the timer already stopped, so that it does not start again.
        m_CancelTimer = True
        If Not m_Timer Is Nothing AndAlso m_Timer.Enabled Then
            If Not m_Timer Is Nothing Then m_Timer.Stop()
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & String.Format(" Timer Stopped for EventType={0}, AlarmType={1}", m_EventType.ToString, m_AlarmType.ToString), True, True)
        End If
    End Sub

    ''' <summary>
    ''' Separate thread entry point that Runs when the alarm time interval ends
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>AutoReset is off, so this won't fire again until we enable it again.</remarks>
    Private Sub AlarmFired(sender As Object, e As Timers.ElapsedEventArgs)
        ' Cleared on entry, so only a cancel made during this run counts.
        m_CancelTimer = False
        If m_Timer Is Nothing OrElse cMELRADEX.MELRADEX_TerminateProgram OrElse cProgress Is Nothing Then Return
        m_Timer.Enabled = False 'Don't allow it to run again while we are processing it.
        ' A thread's Name can only be set once, so only unnamed pool threads are named.
        If Thread.CurrentThread.Name Is Nothing Then Thread.CurrentThread.Name = m_AlarmType.ToString()
        'SPIAlarm_Alarm will reset the alarm when appropriate
        If cSyncWatch IsNot Nothing Then cSyncWatch.MELRADEXAlarm_Alarm(Me, m_AlarmType)
        cMELRADEX.cMELRADEXLog.FlushBufferedLines()
        cMELRADEX.ThreadRelease()
    End Sub

    ''' <summary>
    ''' Separate thread entry point that Runs when the timer interval expires
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>AutoRESET is set to false, so the timer is turned off when it expires and needs to be re-enabled as long as a time is returned</remarks>
    Private Sub TimerFired(sender As Object, e As Timers.ElapsedEventArgs)
        m_CancelTimer = False
        If m_Timer Is Nothing OrElse cMELRADEX.MELRADEX_TerminateProgram OrElse cProgress Is Nothing Then Return
        If m_Timer.Enabled Then m_Timer.Stop()
        If cProgress IsNot Nothing Then
            If Thread.CurrentThread.Name Is Nothing Then Thread.CurrentThread.Name = "SPITimer for Progress"
            ' The restart after this call is skipped once m_CancelTimer is set or shutdown has
            ' begun.
            cProgress.StatusTimer_Elapsed(Me)
            'Start the Timer again if it has been requested to happen
            If Not m_CancelTimer AndAlso Not cMELRADEX.MELRADEX_TerminateProgram AndAlso Not cProgress Is Nothing Then m_Timer.Start()
        End If
        cMELRADEX.cMELRADEXLog.FlushBufferedLines()
        cMELRADEX.ThreadRelease()
    End Sub

#End Region
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim StkKey As Integer
                Try
                    StkKey = cMELRADEX.MELRADEX_RoutinePush("SPITimer.Dispose", -2)
                    If Not m_Timer Is Nothing Then
                        m_Timer.Stop()
                        ' Detaches the handler that the constructor attached for this timer
                        ' type.
                        If m_TimerType = TimerTypes.SyncWatchAlarm Then
                            RemoveHandler m_Timer.Elapsed, AddressOf AlarmFired
                        Else
                            AddHandler m_Timer.Elapsed, AddressOf TimerFired
                            RemoveHandler m_Timer.Elapsed, AddressOf TimerFired
                        End If
                        m_Timer.Dispose()
                        ' After disposal, Interval reads 0 and Enabled reads False.
                        m_Timer = Nothing
                    End If
                Catch ex As Exception
                    MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(StkKey)
                End Try
            End If
        End If
        ' Set on both dispose paths, so repeated calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

#End Region
