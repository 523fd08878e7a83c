''' <summary>
''' Module-level fields shared across the application, holding the theme, main window and ValriRia
''' instance.
''' </summary>
Public Module Globals

    Public g_WPFThemes As MELRADEXWPFThemeLib.WPFTheme
    Public g_MainWindow As MainWindow
    Public g_clsValriRia As ValriRiaLib.ValriRia

End Module
