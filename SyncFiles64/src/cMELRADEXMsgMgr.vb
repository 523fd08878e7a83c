''' <summary>The catalogue numbers of the messages the watcher writes of its monitors and requests.</summary>
Friend NotInheritable Class cMELRADEXMsgMgr
    Friend Enum MsgIds
        MonitorDirStart = 7201
        JrnlMonChgScanPermitted = 7202
        COMServerHadException = 7203
        RequestRetryAttempt = 7204
    End Enum
End Class
