#Region "Imports"


#End Region
''' <summary>
''' Module fields are shared by all screens and stay Nothing until assigned.
''' </summary>
Module AgentConfigGlobals
#Region "Public Global Fields"

    Public g_WPFThemes As MELRADEXWPFThemeLib.WPFTheme
    Public g_MainWindow As MainWindow

#End Region
End Module
