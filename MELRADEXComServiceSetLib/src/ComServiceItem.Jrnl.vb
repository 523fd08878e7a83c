Imports System.ServiceModel

Partial Public Class ComServiceItem
    Private Const ServiceName_JrnlService As String = "MELRADEXFileJrnl"

    ''' <summary>
    ''' Tests the connection to the computer's change journal service: cc is the port it is reached on (Nothing when
    ''' the computer has none), ex the error when the service can't be reached or does not answer.
    ''' </summary>
    Public Sub JrnlTestConnection(ByVal DestConfigId As Guid, ByRef ex As MELRADEXException, ByRef cc As ValriRiaLib.ConnectionConfig)
        cc = m_Set.m_Config.FindOrCreateServiceConfig(Me.MachineName.ComputerName, "", m_Flags, MFTEnums.BindingTypes.tcp, MFTEnums.EncryptionTypes.Default, 0).ListenPorts.FirstOrDefault(Function(p) p.BindingType <> MFTEnums.BindingTypes.Udp)
        If cc Is Nothing Then Return
        Dim Encryption As MFTEnums.EncryptionTypes = cc.EncryptionTypeResolved
        Dim Binding = ValriRiaLib.ServiceConfig.CreateBinding(m_Set.m_Common, cc.BindingType, Encryption, ValriRiaLib.ServiceConfig.DefaultMaxBuffSize, False, cc.TimeoutSeconds)
        Dim Factory As New DuplexChannelFactory(Of IMELRADEXFileJrnl)(New InstanceContext(New JrnlTestCallback), Binding, cc.BaseUri & "/" & ServiceName_JrnlService & CInt(Encryption).ToString)
        Try
            Factory.CreateChannel().GetServiceStatus(Guid.Empty, m_Set.m_Common.MELRADEXProgramId, MachineName.LocalMachineName, m_Set.m_Common.AssemblyVersion, 0)
            Factory.Close()
        Catch e As Exception
            Factory.Abort()
            ex = New MELRADEXException(m_Set.m_Common, e, 0, e.Message, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ComService)
        End Try
    End Sub

    ''' <summary>The callback of a connection test, which asks for nothing that would be called back.</summary>
    Private Class JrnlTestCallback
        Implements IMELRADEXFileJrnlCallback

        Public Function CallbackMonitorEvents(Response As ResponseMonitorEvents) As Boolean Implements IMELRADEXFileJrnlCallback.CallbackMonitorEvents
            Return False
        End Function
        Public Sub CallbackResponse(Response As ResponseToRequest) Implements IMELRADEXFileJrnlCallback.CallbackResponse
        End Sub
        Public Function CallbackResponseWithReply(Response As ResponseToRequest) As String Implements IMELRADEXFileJrnlCallback.CallbackResponseWithReply
            Return ""
        End Function
        Public Sub CallbackQueryJournal(Response As ResponseQueryJournal) Implements IMELRADEXFileJrnlCallback.CallbackQueryJournal
        End Sub
        Public Function CallbackQueryJournalWithReply(Response As ResponseQueryJournal) As String Implements IMELRADEXFileJrnlCallback.CallbackQueryJournalWithReply
            Return ""
        End Function
        Public Sub CallbackLockList(LockList As LockList) Implements IMELRADEXFileJrnlCallback.CallbackLockList
        End Sub
        Public Function CallbackLockListWithReply(LockList As LockList) As String Implements IMELRADEXFileJrnlCallback.CallbackLockListWithReply
            Return ""
        End Function
    End Class
End Class
