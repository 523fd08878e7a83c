Partial Public Class SyncCommon
    'Bits of FileHistory.Flags the engine tests for files the user marked.
    Public Const DontSyncFlag As ZendaTec.ActionPath.FileHistoryFlags = ZendaTec.ActionPath.FileHistoryFlags.DontSync
    Public Const DontTransferFlag As ZendaTec.ActionPath.FileHistoryFlags = ZendaTec.ActionPath.FileHistoryFlags.DontTransfer
    Public Const DontDeleteFlag As ZendaTec.ActionPath.FileHistoryFlags = ZendaTec.ActionPath.FileHistoryFlags.DontDelete
End Class
