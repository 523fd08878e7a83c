' Holds one alert read from an AlertsRow. The constructor copies eleven columns into private
' fields, and read-only properties return them, so those values stay fixed for the object's
' lifetime. DelayExpireTime is the one exception: no column supplies it, and callers set and read
' it through its writable property.
Imports SyncDBLib.DBTables

Public Class AlertItem
    ''' <summary>
    ''' The constructor never fills this field, so it holds Date's default (midnight, 1 January of
    ''' year 1) until the property is assigned.
    ''' </summary>
    Private _DelayExpireTime As Date
    Private _AlertType As Int16
    Private _ScheduleId As Integer
    Private _RelationId As Integer
    Private _DestRootId As Integer
    Private _DisplayPath As String
    Private _FileName As String
    Private _Message As String
    Private _NodeId As Integer
    Private _SourceRootId As Integer
    Private _EventTime As Date
    ''' <summary>
    ''' As a Byte, the stored severity ranges from 0 to 255.
    ''' </summary>
    Private _EventSeverity As Byte

    ''' <summary>
    ''' Each column is read once here and the row itself is not kept, so later changes to the row
    ''' are not reflected in this object.
    ''' </summary>
    Public Sub New(ByVal Alert As AlertsRow)
        _AlertType = Alert.AlertType
        _ScheduleId = Alert.ScheduleId
        _RelationId = Alert.RelationId
        _DestRootId = Alert.DestRootId
        _DisplayPath = Alert.DisplayPath
        _FileName = Alert.FileName
        _Message = Alert.Message
        _NodeId = Alert.NodeId
        _SourceRootId = Alert.SourceRootId
        _EventTime = Alert.EventTime
        _EventSeverity = Alert.EventSeverity
    End Sub

    ''' <summary>
    ''' This is the only writable member. The setter stores any Date without checks, and the getter
    ''' returns the last value stored, or the default if it was never set.
    ''' </summary>
    Public Property DelayExpireTime() As Date
        Get
            Return _DelayExpireTime
        End Get
        Set(ByVal value As Date)
            _DelayExpireTime = value
        End Set
    End Property

    Public ReadOnly Property AlertType() As Short
        Get
            Return _AlertType
        End Get
    End Property

    Public ReadOnly Property ScheduleId() As Integer
        Get
            Return _ScheduleId
        End Get
    End Property

    Public ReadOnly Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
    End Property

    Public ReadOnly Property DestRootId() As Integer
        Get
            Return _DestRootId
        End Get
    End Property

    Public ReadOnly Property DisplayPath() As String
        Get
            Return _DisplayPath
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

    Public ReadOnly Property NodeId() As Integer
        Get
            Return _NodeId
        End Get
    End Property

    Public ReadOnly Property SourceRootId() As Integer
        Get
            Return _SourceRootId
        End Get
    End Property

    Public ReadOnly Property EventTime() As Date
        Get
            Return _EventTime
        End Get
    End Property

    Public ReadOnly Property EventSeverity() As Byte
        Get
            Return _EventSeverity
        End Get
    End Property
End Class
