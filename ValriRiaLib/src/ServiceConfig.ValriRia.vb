Imports System.ComponentModel

Partial Public Class ServiceConfig
    Implements INotifyPropertyChanged

    ''' <summary>Raised when a setting of this service configuration is changed.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>True when the agent configuration holds a service configuration of ComputerName.</summary>
    Public Shared Function ComputerAlreadyDefined(ComputerName As String) As Boolean
        SyncLock s_DB
            Return FindRow(ComputerName) IsNot Nothing
        End SyncLock
    End Function
End Class
