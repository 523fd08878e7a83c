Imports System.Collections.ObjectModel

''' <summary>What the client configuration's windows share, handed on by MELRADEXClientConfig.</summary>
Friend Module ClientConfigGlobals
    Friend g_WPFThemes As MELRADEXWPFThemeLib.WPFTheme
    ''' <summary>The schedulers this client works with.</summary>
    Friend g_Servers As ObservableCollection(Of SchedulerServiceItem)
End Module
