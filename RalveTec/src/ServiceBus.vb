''' <summary>
''' A ServiceBus owns a hidden form that listens for system power and session events and re-raises
''' them as its own PowerModeChanged and SessionEnding events. The constructor stores the supplied
''' object for the message manager and records its log task id as ServiceLogTaskId. It then
''' publishes itself through the shared cServiceBus property before it creates the form. The form's
''' handlers read that property, so the instance must already be set when they run.
''' </summary>
Public Class ServiceBus
    Const ModuleName = "ServiceBus"

    Public Event SessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs)
    Public Event PowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

    ''' <summary>
    ''' Both times stay at 1/1/1900 until the hidden form writes UtcNow on the first Suspend or
    ''' Resume.
    ''' </summary>
    Public LastSleepTime As System.DateTime = #1/1/1900#
    Public LastWakeTime As System.DateTime = #1/1/1900#

    Public Property ServiceLogTaskId As String

    Private WithEvents m_Hidden As HiddenForm

    Private Shared _cServiceBus As ServiceBus


    Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon)
        MELRADEXMsgManager4.cMELRADEX = clsMELRADEX

        Dim MELRADEXProcId As Integer
        Try
            ServiceLogTaskId = MELRADEXMsgManager4.cMELRADEX.LogTaskId

            MELRADEXProcId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("ServiceBus.New", -2)

            ' Each new instance replaces the shared one, so cServiceBus returns the instance
            ' constructed most recently.
            _cServiceBus = Me

            'create the hidden form in which we will attach to the SystemEvents
            m_Hidden = New HiddenForm
            ' Show raises the form's Load event, which attaches the handlers, and Hide then takes
            ' the window off screen. Zero opacity and no taskbar entry keep it invisible even
            ' while it is shown.
            m_Hidden.Opacity = 0
            m_Hidden.ShowInTaskbar = False
            m_Hidden.Show()
            m_Hidden.Hide()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ' Rethrows after attaching the error, so the caller learns that construction failed
            ' and does not go on using a half-built bus.
            Throw
        Finally
            Call MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

    Public Shared ReadOnly Property cServiceBus() As ServiceBus
        Get
            cServiceBus = _cServiceBus
        End Get
    End Property

    Private Sub m_Hidden_HiddenPowerModeChanged(ByVal e As Microsoft.Win32.PowerModeChangedEventArgs) Handles m_Hidden.HiddenPowerModeChanged
        'bubble the events back up to the parent
        RaiseEvent PowerModeChanged(e)
    End Sub

    Private Sub m_Hidden_HiddenSessionEnding(ByVal e As Microsoft.Win32.SessionEndingEventArgs) Handles m_Hidden.HiddenSessionEnding
        'bubble the events back up to the parent
        RaiseEvent SessionEnding(e)
    End Sub
End Class
