''' <summary>
''' The file actions of the preview's rows (Preview.FileAction) as their text is chosen: those the
''' engine writes are its file task actions; the skip and restore codes are none of them.
''' </summary>
Public Enum MELRADEX_FILE_ACTIONS_ENUM
    MELRADEX_FA_UNC = ZendaTec.FileTaskRequest.ActionRequests.FileTask_NoAction
    MELRADEX_FA_ADD = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Add
    MELRADEX_FA_DELETE = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Delete
    MELRADEX_FA_UPDATE = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Replace
    MELRADEX_FA_ARC_COPY = ZendaTec.FileTaskRequest.ActionRequests.FileTask_ArchiveAdd
    MELRADEX_FA_NEW_ARC_VER = ZendaTec.FileTaskRequest.ActionRequests.FileTask_ArchiveAlter
    MELRADEX_FA_RESTORE_ARC_COPY = -1
    MELRADEX_FA_SKIP_REPLACE = -2
    MELRADEX_FA_SKIP_DEFERRED = -3
    MELRADEX_FA_SKIP_IDENTICAL = -4
    MELRADEX_FA_SKIP_ARC_COPY = -5
End Enum
