' Shared library instances used across this library; each is Nothing until other code assigns it.
Imports MELRADEXWPFThemeLib
Module Globals
    Public cSyncCommon As SyncCommonLib.SyncCommon = Nothing
    Public cSyncDBAccess As SyncDBLib.SyncDBAccess = Nothing
    Public cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet = Nothing
    Public g_WPFThemes As WPFTheme = Nothing
End Module
