Imports System.ComponentModel

''' <summary>
''' The texts of the preview's status bar and busy indicator, which bind to them.
''' </summary>
Public Class StatusBarMsg
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Bindings listen here; each setter raises it with its own property's name, so only the view
    ''' bound to that text refreshes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' All four texts start empty rather than Nothing, so a bound view shows blank text before
    ''' anything is set.
    ''' </summary>
    Private m_StatusMsg As String = ""
    Private m_FileListStatusMsg As String = ""
    Private m_BusyIndicatorMessage As String = ""
    Private m_ActionCounts As String = ""

    Public Property StatusMsg As String
        Get
            Return m_StatusMsg
        End Get
        Set(value As String)
            m_StatusMsg = value
            ' Raised after the assignment so a handler that reads StatusMsg gets the new text; it
            ' is raised even when the value did not change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusMsg"))
        End Set
    End Property

    Public Property FileListStatusMsg As String
        Get
            Return m_FileListStatusMsg
        End Get
        Set(value As String)
            m_FileListStatusMsg = value
            ' The name string must match the property name exactly, or the bound view will not
            ' refresh.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileListStatusMsg"))
        End Set
    End Property

    Public Property BusyIndicatorMessage As String
        Get
            Return m_BusyIndicatorMessage
        End Get
        Set(value As String)
            m_BusyIndicatorMessage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyIndicatorMessage"))
        End Set
    End Property

    ''' <summary>The counts of the job's file actions so far.</summary>
    Public Property ActionCounts As String
        Get
            Return m_ActionCounts
        End Get
        Set(value As String)
            m_ActionCounts = value
            ' Raised on every set, so each new count shows at once.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActionCounts"))
        End Set
    End Property
End Class
