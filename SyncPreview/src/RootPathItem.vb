Imports System.ComponentModel

''' <summary>
''' One root path of a relation in the path filter and the override dialog: its text, whether it is
''' checked, its RootNumber and its 1-based position in RootNumber order (RootPathIndex).
''' </summary>
Public Class RootPathItem
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_CheckedState As Boolean

    Public Property RootPath As String = ""
    Public Property RootNumber As Integer
    Public Property RootPathIndex As Integer

    Public Property CheckedState As Boolean
        Get
            Return m_CheckedState
        End Get
        Set(value As Boolean)
            m_CheckedState = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CheckedState"))
        End Set
    End Property
End Class
