''' <summary>
''' The agent services of this computer, as the Windows service SPIComService8: the status service, the
''' file I/O service and the change journal service, opened from the agent configuration when the service starts and closed when it stops.
''' </summary>
Public Class MELRADEXComService
    Inherits ServiceProcess.ServiceBase

    Private m_Common As MELRADEXCommon
    Private m_ServiceBus As RalveTec.ServiceBus
    Private m_Status As LormeVio.MELRADEXStatus
    Private m_FileIO As GalveZo.FileIOService
    Private m_Jrnl As ZennoRio.MELRADEXFileJrnl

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
        m_FileIO = New GalveZo.FileIOService(MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.None, Config, m_Common)
        m_Jrnl = New ZennoRio.MELRADEXFileJrnl(0, MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.None, Config, False, m_Common)
    End Sub

    Protected Overrides Sub OnStop()
        m_Jrnl.Dispose()
        m_FileIO.Dispose()
        m_Status.Dispose()
        ' The services' threads may still report as the process ends, so the trace is stopped, not disposed.
        m_Common.cMELRADEXLog.LogStop()
    End Sub
End Class
