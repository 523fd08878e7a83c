Namespace Global.MELRADEXMsgCodes
    ''' <summary>The codes the change-journal and volume messages of the engine use: the trace level
    ''' of their routines, their severities, categories and alert types, and their catalogue numbers.</summary>
    Public Module MELRADEXMsgCodes
        ''' <summary>
        ''' The same value, -2, is the second argument that NextFile and ReadFileHistory pass to
        ''' MELRADEX_RoutinePush.
        ''' </summary>
        Public Const MELRADEX_ACTION_NO_ERROR As Integer = -2

        ''' <summary>
        ''' Each severity constant is an alias for an EventSeverity member, so these three can stand
        ''' for Detail, Warning and Error wherever that enum is expected.
        ''' </summary>
        Public Const ASTYP_DTL As DorleTra.MELRADEXCommon.EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Detail
        Public Const ASTYP_ALRT As DorleTra.MELRADEXCommon.EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Warning
        Public Const ASTYP_ERR As DorleTra.MELRADEXCommon.EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Error

        ''' <summary>
        ''' ACAT_NONE aliases EventCategory.None. The other categories below cover change-journal
        ''' processing, journal monitoring and file locks.
        ''' </summary>
        Public Const ACAT_NONE As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.None
        Public Const ACAT_USNJRNL As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.Processing_Change_Journals
        Public Const ACAT_USNJRNLSTART As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.Monitoring_Change_Journals
        ''' <summary>
        ''' ACAT_USNJRNLCREATE has the same value as ACAT_USNJRNLSTART, so an event's category alone
        ''' cannot tell the two apart.
        ''' </summary>
        Public Const ACAT_USNJRNLCREATE As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.Monitoring_Change_Journals
        Public Const ACAT_UNABLETOLOCKDOWN As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.Processing_File_Locks

        ''' <summary>
        ''' These are alert filter types from MFTEnums: SEF_PREVFULLCKDELAY selects the Jrnl filter
        ''' and SEF_LASTERR selects the Errors filter.
        ''' </summary>
        Public Const SEF_PREVFULLCKDELAY As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.Jrnl
        Public Const SEF_LASTERR As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.Errors

        ''' <summary>The Windows error of a change journal entry that was deleted before it was read.</summary>
        Public Const MSG_MELRADEX_JOURNAL_ENTRY_DELETED As Integer = 1181

        ''' <summary>
        ''' The catalogue numbers run consecutively from 7101 to 7110 with no gaps or duplicates, so
        ''' each number identifies exactly one message.
        ''' </summary>
        Public Const SYNC_ERR_GEN_CANTREADJRNL As Integer = 7101
        Public Const SYNC_ERR_GEN_CANTINITIATEJRNL As Integer = 7102
        Public Const SYNC_ERR_GEN_CANTREADJRNLNOMORE As Integer = 7103
        Public Const SYNC_ERR_JRNL_ENLARGE_RESPONSE As Integer = 7104
        Public Const SYNC_JRNL_SIZE_INCREASED As Integer = 7105
        Public Const SYNC_ERR_GEN_INVALIDPATH As Integer = 7106
        Public Const SYNC_WRN_CANTGETVOLINFO As Integer = 7107
        Public Const SYNC_WRN_TRYAGAINLATER As Integer = 7108
        Public Const SYNC_ERR_CANTCONFIGLOCKDOWN As Integer = 7109
        Public Const SYNC_ERR_VOLNOTINITIALIZED As Integer = 7110
    End Module
End Namespace
