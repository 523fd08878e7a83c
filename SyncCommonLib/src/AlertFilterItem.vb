' Wraps one AlertFiltersRow as a fixed value object. The constructor reads its six columns once
' into private fields, and the read-only properties return those stored values without going back
' to the row.
Imports SyncDBLib.DBTables

Public Class AlertFilterItem
    Private _AlertDefnId As String
    ''' <summary>
    ''' Int16 and Short are the same type, so FilterType and FilterValue hand this field back
    ''' unchanged.
    ''' </summary>
    Private _FilterType As Int16
    Private _FilterValue As Int16
    Private _Flags As Integer
    Private _RelationId As Integer
    Private _ScheduleId As Integer

    ''' <summary>
    ''' The object keeps no reference to the row, so later edits to the row only show up in a newly
    ''' constructed AlertFilterItem.
    ''' </summary>
    Public Sub New(ByVal AlertFilter As AlertFiltersRow)
        _AlertDefnId = AlertFilter.AlertDefnId
        _FilterType = AlertFilter.FilterType
        _FilterValue = AlertFilter.FilterValue
        _Flags = AlertFilter.Flags
        _RelationId = AlertFilter.RelationId
        _ScheduleId = AlertFilter.ScheduleId
    End Sub

    Public ReadOnly Property AlertDefnId() As String
        Get
            Return _AlertDefnId
        End Get
    End Property

    Public ReadOnly Property FilterType() As Short
        Get
            Return _FilterType
        End Get
    End Property

    Public ReadOnly Property FilterValue() As Short
        Get
            Return _FilterValue
        End Get
    End Property

    Public ReadOnly Property Flags() As Integer
        Get
            Return _Flags
        End Get
    End Property

    Public ReadOnly Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
    End Property

    Public ReadOnly Property ScheduleId() As Integer
        Get
            Return _ScheduleId
        End Get
    End Property


End Class
