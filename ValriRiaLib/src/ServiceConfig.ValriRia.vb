Imports System.ComponentModel

Partial Public Class ServiceConfig
    Implements INotifyPropertyChanged

    ''' <summary>Raised when a setting of this service configuration is changed.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>The description of the database this service configuration comes from (its source
    ''' database's row), "" when it has none.</summary>
    Public ReadOnly Property SourceDBName As String
        Get
            If m_Row Is Nothing Then Return ""
            Dim Source As DBAgentConfig.SourceDatabasesRow = s_DB.SourceDatabases.FirstOrDefault(Function(d) d.DBGUID = m_Row.DBGUID)
            Return If(Source Is Nothing, "", Source.Description)
        End Get
    End Property

    ''' <summary>True when the agent configuration holds a service configuration of ComputerName.</summary>
    Public Shared Function ComputerAlreadyDefined(ComputerName As String) As Boolean
        SyncLock s_DB
            Return FindRow(ComputerName) IsNot Nothing
        End SyncLock
    End Function
End Class
