''' <summary>
''' A window that is never seen subscribes to the Win32 SystemEvents power-mode and session-ending
''' notifications when it loads, and unsubscribes when it closes. On Resume and Suspend it writes a
''' UTC timestamp to the shared ServiceBus instance and re-raises the event. A session ending is
''' re-raised only for a system shutdown. Each handler wraps its work in a routine push/pop pair.
''' Except for Load, each also switches the shared log task id to the service's id and restores the
''' caller's value in Finally.
''' </summary>
Public Class HiddenForm
    Const ModuleName = "HiddenForm"

    Public Event HiddenSessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs)
    Public Event HiddenPowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

    Private Sub HiddenForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Dim MELRADEXProcId As Integer
        ' Saves the caller's log task id so that Finally can restore it whether the Try succeeds
        ' or fails.
        Dim MELRADEXLogTaskId As String = MELRADEXMsgManager4.cMELRADEX.LogTaskId
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId

            ' Finally passes the id returned here to RoutinePop. If the push itself throws, the
            ' variable is still 0, and 0 is what gets popped.
            MELRADEXProcId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("HiddenForm.HiddenForm_FormClosing", -2)

            ' Removes the same delegates that Load added. SystemEvents is static, so without this
            ' step it would keep the form reachable and the handlers would go on firing after the
            ' form closes.
            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf PowerModeChangedEventHandler
            RemoveHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        Catch ex As Exception
            ' The error is attached and not rethrown, so the form still closes.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            Call MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = MELRADEXLogTaskId
        End Try
    End Sub

    Private Sub HiddenForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim MELRADEXProcId As Integer


        Try
            MELRADEXProcId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("HiddenForm.HiddenForm_Load", -2)


            'do an AddHandler so we can trap the power mode changing event
            AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf PowerModeChangedEventHandler
            AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        Catch ex As Exception
            ' A failure to subscribe is reported with vbCritical severity, while the other
            ' handlers only attach their errors. If this happens, no power or session events reach
            ' ServiceBus.
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", vbCritical)
        Finally
            Call MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

    Private Sub PowerModeChangedEventHandler(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

        Dim MELRADEXProcId As Integer = Nothing
        Dim MELRADEXLogTaskId As String = MELRADEXMsgManager4.cMELRADEX.LogTaskId
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId

            ' The numeric PowerModes value goes into the routine name, so the trace shows which
            ' mode arrived even when it is not handled below.
            MELRADEXProcId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("HiddenForm.PowerModeChangedEventHandler Mode=" & CInt(e.Mode), -2)
            Select Case e.Mode
                Case Microsoft.Win32.PowerModes.Resume
                    'remember when we last woke up
                    ServiceBus.cServiceBus.LastWakeTime = System.DateTime.UtcNow

                    'raise an Event so the parent of this class knows what is going on
                    RaiseEvent HiddenPowerModeChanged(e)

                ' StatusChange, such as a switch between battery and AC power, is neither
                ' timestamped nor forwarded.
                Case Microsoft.Win32.PowerModes.StatusChange
                    'do nothing

                Case Microsoft.Win32.PowerModes.Suspend
                    'remember when we last Suspended
                    ServiceBus.cServiceBus.LastSleepTime = System.DateTime.UtcNow

                    'raise an Event so the parent of this class knows what is going on
                    RaiseEvent HiddenPowerModeChanged(e)

            End Select
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            Call MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = MELRADEXLogTaskId
        End Try

    End Sub

    Private Sub SessionEndingEventHandler(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)

        Dim MELRADEXProcId As Integer = Nothing
        Dim MELRADEXLogTaskId As String = MELRADEXMsgManager4.cMELRADEX.LogTaskId
        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId

            MELRADEXProcId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("HiddenForm.SessionEndingEventHandler Reason=" & CInt(e.Reason), -2)
            ' Only SystemShutdown is forwarded. Logoff and any other reason fall through without
            ' raising an event.
            Select Case e.Reason
                Case Microsoft.Win32.SessionEndReasons.SystemShutdown
                    RaiseEvent HiddenSessionEnding(e)
            End Select
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            Call MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = MELRADEXLogTaskId
        End Try
    End Sub
End Class
