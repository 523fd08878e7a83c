Option Explicit On

''' <summary>The service configurations of the agent configuration, as a program lists and saves them.</summary>
Partial Public Class ValriRia
    ''' <summary>ServiceConfig.ServiceConfigList: the service configuration of every computer.</summary>
    Public Function ServiceConfigList() As List(Of ServiceConfig)
        Return ServiceConfig.ServiceConfigList()
    End Function

    ''' <summary>True when the agent configuration changed since it was read or written.</summary>
    Public ReadOnly Property DBHasChanges As Boolean
        Get
            Return ServiceConfig.s_DB.HasChanges
        End Get
    End Property

    ''' <summary>ServiceConfig.WriteXMLDatabase: writes the agent configuration to its file.</summary>
    Public Sub WriteXMLDatabase()
        ServiceConfig.WriteXMLDatabase()
    End Sub
End Class
