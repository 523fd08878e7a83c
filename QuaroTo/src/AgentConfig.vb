Imports QuaroTo.MELRADEXServerSet

''' <summary>One listen configuration of a server's agent: its row of the AgentConfigs table.</summary>
Public Class AgentConfig
    ''' <summary>
    ''' The server item this config belongs to; ServersRowChanged adds the config to that server's
    ''' AgentConfigs list.
    ''' </summary>
    Private ReadOnly m_Server As MELRADEXServerItem

    Friend Sub New(Server As MELRADEXServerItem, Row As DBServers.AgentConfigsRow)
        Me.m_Server = Server
        Me.AgentConfigsRow = Row
    End Sub

    Public ReadOnly Property AgentConfigsRow As DBServers.AgentConfigsRow

    Public ReadOnly Property PortNumber As Integer
        Get
            Return Me.AgentConfigsRow.PortNumber
        End Get
    End Property

    Public ReadOnly Property BindingType As MELRADEXEnumLib.MFTEnums.BindingTypes
        Get
            ' The row's stored integer is cast to the enum, so a number with no member still
            ' converts and yields an unnamed enum value.
            Return CType(Me.AgentConfigsRow.BindingType, MELRADEXEnumLib.MFTEnums.BindingTypes)
        End Get
    End Property

    Public ReadOnly Property EncryptionType As MELRADEXEnumLib.MFTEnums.EncryptionTypes
        Get
            Return CType(Me.AgentConfigsRow.EncryptionType, MELRADEXEnumLib.MFTEnums.EncryptionTypes)
        End Get
    End Property

    Public ReadOnly Property ListenAccessName As String
        Get
            Return Me.AgentConfigsRow.ListenAccessName
        End Get
    End Property

    Public ReadOnly Property HasChanges As Boolean
        Get
            ' Reading this can change the row: a Modified row whose values all match the stored
            ' ones is first made Unchanged.
            Return RowHasChanges(g_ServersTables.AgentConfigs, Me.AgentConfigsRow)
        End Get
    End Property

    Public Sub RejectChanges()
        ' A stored row gets its stored values back, while a row never stored (Added) leaves the
        ' table.
        Me.AgentConfigsRow.RejectChanges()
    End Sub

    Friend Sub PrepareForWrite()
        ' Stamps AlterDate (UTC) and AlterUser only on a row that has changed and is not Deleted.
        StampChangedRow(g_ServersTables.AgentConfigs, Me.AgentConfigsRow)
    End Sub

    ''' <summary>Deletes the row. True when a stored row is now marked for deletion; a row never stored is only removed.</summary>
    Friend Function DeleteConfig() As Boolean
        ' Returns False for a row that is already Deleted or Detached.
        Return DeleteRow(g_ServersTables.AgentConfigs, Me.AgentConfigsRow)
    End Function
End Class
