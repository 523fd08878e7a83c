''' <summary>
''' The agent services of this computer, as the Windows service SPIComService8: the status service,
''' opened from the agent configuration when the service starts and closed when it stops.
''' </summary>
Public Class MELRADEXComService
    Inherits ServiceProcess.ServiceBase

    Private m_Common As MELRADEXCommon
    Private m_ServiceBus As RalveTec.ServiceBus
    Private m_Status As LormeVio.MELRADEXStatus

    Public Sub New()
        ServiceName = "SPIComService8"
    End Sub

    Public Shared Sub Main()
        Run(New MELRADEXComService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_Common = New MELRADEXCommon("SureSync", MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion, MELRADEX_AssemblyFileVersion, False, MELRADEXCommon.MELRADEXProgramIds.MELRADEXClientAgent)
        cMELRADEX = m_Common
        m_ServiceBus = New RalveTec.ServiceBus(m_Common)
        Dim Config As New ValriRiaLib.ValriRia(m_Common)
        m_Status = New LormeVio.MELRADEXStatus(m_Common, Config)
        m_Status.StartService(GetType(ZendaTec.IMELRADEXStatus), ValriRiaLib.ServiceConfig.ServiceName_StatusService, Config)
        ' The file I/O service (020_GalveZo) is opened here the same way once it is in the build.
    End Sub

    Protected Overrides Sub OnStop()
        m_Status.Dispose()
        m_Common.Dispose()
    End Sub
End Class
