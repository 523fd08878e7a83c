''' <summary>  Class to hold an entry on the Agent List </summary>
Public Class AgentServiceItem
    ''' <summary>  The data for the Agent Service  </summary>
    Public ReadOnly Property ServiceConfig As ValriRiaLib.ServiceConfig
        Get
            Return _ServiceConfig
        End Get
    End Property
    ''' <summary>
    ''' WithEvents lets the Handles clause below attach to whichever ServiceConfig the constructor
    ''' assigns.
    ''' </summary>
    Private WithEvents _ServiceConfig As ValriRiaLib.ServiceConfig

    ''' <summary>  The name to display for this item </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} (from {1})", ServiceConfig.ComputerName, ServiceConfig.SourceDBName)
    End Function

    ''' <summary>  The public constructor </summary>
    Public Sub New(ByVal ServiceConfig As ValriRiaLib.ServiceConfig)
        _ServiceConfig = ServiceConfig
    End Sub

    ''' <summary>  If something in the ServiceConfig changes, set the button states accordingly </summary>
    Private Sub _ServiceConfig_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ServiceConfig.PropertyChanged
        ' Any property change on this entry's configuration re-evaluates the main window's
        ' buttons, so g_MainWindow must already be set when a configuration changes.
        g_MainWindow.SetButtonStates()
    End Sub
End Class
