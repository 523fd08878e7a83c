Imports QuaroTo.MELRADEXServerSet

''' <summary>A connection from a source agent to a destination agent: its row of the AgentConnections table.</summary>
Public Class ConnectionItem
    ''' <summary>
    ''' The server item whose ConnectionsFromAgent list holds this connection; DeleteConnection
    ''' takes it off that list.
    ''' </summary>
    Private ReadOnly m_Server As MELRADEXServerItem

    Friend Sub New(Server As MELRADEXServerItem, Row As DBServers.AgentConnectionsRow)
        Me.m_Server = Server
        Me.AgentConnectionsRow = Row
    End Sub

    Public ReadOnly Property AgentConnectionsRow As DBServers.AgentConnectionsRow

    Public ReadOnly Property SourceAgentId As Integer
        Get
            Return Me.AgentConnectionsRow.SourceAgentId
        End Get
    End Property

    Public ReadOnly Property RoutingAgentId As Integer
        Get
            Return Me.AgentConnectionsRow.RoutingAgentId
        End Get
    End Property

    Public ReadOnly Property DestAgentId As Integer
        Get
            Return Me.AgentConnectionsRow.DestAgentId
        End Get
    End Property

    Public ReadOnly Property AgentConfigId As String
        Get
            Return Me.AgentConnectionsRow.AgentConfigId
        End Get
    End Property

    Public ReadOnly Property HasChanges As Boolean
        Get
            ' A Modified row whose values are all back to the stored ones becomes Unchanged here,
            ' so reading this can change the row's state.
            Return RowHasChanges(g_ServersTables.AgentConnections, Me.AgentConnectionsRow)
        End Get
    End Property

    Friend Sub PrepareForWrite()
        ' Gives a changed, undeleted row the current UTC time and the user and machine names
        ' before it is written.
        StampChangedRow(g_ServersTables.AgentConnections, Me.AgentConnectionsRow)
    End Sub

    ''' <summary>Deletes the row and takes the connection off its server's list.</summary>
    Friend Sub DeleteConnection()
        ' A stored row is only marked for deletion and leaves the database on the next write,
        ' while a row never stored leaves the table at once.
        DeleteRow(g_ServersTables.AgentConnections, Me.AgentConnectionsRow)
        Me.m_Server.ConnectionsFromAgent.Remove(Me)
    End Sub
End Class
