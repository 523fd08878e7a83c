' Holds the scheduler's editable settings (how missed jobs are handled, their limit, the job cap
' and the default start time), loads them from cSyncCommon when constructed and writes them back
' in SaveChanges. Each property setter routes through OnPropertyChanged, which compares the new
' value against a snapshot in m_OriginalHash and records pending edits in m_ChangedHash, so
' HasChanges reflects whether anything is pending. SaveChanges walks the pending keys, persists
' each one, reverts any that fail, then stores the default time and clears the pending set.
' PropertyChanged and SchedulerHasChanges both tell listeners when this state moves.
Option Explicit On
Option Strict On
Option Infer Off

Imports MELRADEXCommonLib
Imports MELRADEXDBLib
Imports SyncCommonLib
Imports SyncDBLib
Imports System.ComponentModel

Public Class SchedulerOptions
    Implements INotifyPropertyChanged

#Region "declarations"
    Private Const ModuleName As String = "SchedulerOptions"


    ''' <summary>
    ''' Values as loaded or last saved, keyed by the exact property name; OnPropertyChanged and
    ''' SaveChanges look them up by that name, so every tracked property needs an entry here from
    ''' the constructor.
    ''' </summary>
    Private m_OriginalHash As New Hashtable
    ''' <summary>
    ''' Pending edits keyed by property name with their latest value; its count alone drives
    ''' HasChanges.
    ''' </summary>
    Private m_ChangedHash As New Hashtable

    Private m_RunMissedJobs As SyncCommon.JobMissedOptions = SyncCommon.JobMissedOptions.DoNotRun
    Private m_RunMissedJobsMax As Integer = 30
    Private m_MaxJobs As Integer = 0
    Private m_DefaultStartTime As DateTime = Today

    Public Event SchedulerHasChanges(ByVal sender As Object)
#End Region

#Region "constructors"
    Sub New()
        'get the original values so we can detect changes
        cSyncCommon.SyncOptionsGet()

        ' Each stored value is read with the field's initializer passed as the second argument,
        ' and the result is copied into the snapshot before any setter can run.
        m_RunMissedJobs = CType(cSyncCommon.SyncControlValueGet("RunMissedJobs", CInt(m_RunMissedJobs), #1/1/1900#), SyncCommon.JobMissedOptions)
        m_OriginalHash.Item("RunMissedJobs") = m_RunMissedJobs

        m_RunMissedJobsMax = cSyncCommon.SyncControlValueGet("RunMissedJobsMax", m_RunMissedJobsMax, #1/1/1900#)
        m_OriginalHash.Item("RunMissedJobsMax") = m_RunMissedJobsMax

        m_MaxJobs = cSyncCommon.SyncControlValueGet("MaxJobs", m_MaxJobs, #1/1/1900#)
        m_OriginalHash.Item("MaxJobs") = m_MaxJobs

        ' The default time is kept as seconds after midnight and shown as a time on today's date;
        ' for example 30600 becomes today at 08:30.
        m_DefaultStartTime = Date.Today.AddSeconds(cSyncCommon.optDefaultTime)
        m_OriginalHash.Item("DefaultStartTime") = m_DefaultStartTime
    End Sub
#End Region

#Region "properties"
    Public Property RunMissedJobs As SyncCommon.JobMissedOptions
        Get
            Return m_RunMissedJobs
        End Get
        Set(value As SyncCommon.JobMissedOptions)
            m_RunMissedJobs = value
            OnPropertyChanged("RunMissedJobs")
        End Set
    End Property

    Public Property RunMissedJobsMax As Integer
        Get
            Return m_RunMissedJobsMax
        End Get
        Set(value As Integer)
            m_RunMissedJobsMax = value
            OnPropertyChanged("RunMissedJobsMax")
        End Set
    End Property

    Public Property MaxJobs As Integer
        Get
            Return m_MaxJobs
        End Get
        Set(value As Integer)
            m_MaxJobs = value
            OnPropertyChanged("MaxJobs")
        End Set
    End Property

    Public Property DefaultStartTime As DateTime
        Get
            Return m_DefaultStartTime
        End Get
        Set(value As DateTime)
            m_DefaultStartTime = value
            OnPropertyChanged("DefaultStartTime")
        End Set
    End Property


    Public ReadOnly Property HasChanges As Boolean
        Get
            Return (m_ChangedHash.Count <> 0)
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Collects one message for each setting that failed to save during the last SaveChanges; empty
    ''' means every write succeeded.
    ''' </summary>
    Property ChangedValues As String

#End Region

#Region "events"

    Public Function SaveChanges() As Boolean
        Dim routineId As Integer
        Dim retval As Boolean = False
        Try
            routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveChanges", -2)
            Dim keyName As String
            Dim originalValue As Object

            ChangedValues = "" 'for error message

            ' Only keys edited since the last save are written here; DefaultStartTime has no
            ' branch because it is stored after the loop.
            For Each keyName In m_ChangedHash.Keys
                If keyName = "RunMissedJobs" Then
                    originalValue = m_OriginalHash.Item(keyName)
                    ' The original value is passed along with the new one; on success the new
                    ' value becomes the baseline, so a later edit is compared against what was
                    ' saved.
                    If cSyncCommon.SyncControlValueSetObj("RunMissedJobs", CInt(Me.RunMissedJobs), originalValue, "") Then
                        m_OriginalHash.Item(keyName) = Me.RunMissedJobs
                    Else
                        ' On failure the field is reset directly, bypassing the setter so the
                        ' revert is not recorded as a new edit, and PropertyChanged is raised so
                        ' bound views show the restored value.
                        ChangedValues &= MELRADEX_Msg(1695)
                        Me.m_RunMissedJobs = CType(originalValue, SyncCommon.JobMissedOptions)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunMissedJobs"))
                        m_OriginalHash.Item(keyName) = Me.RunMissedJobs
                    End If
                ElseIf keyName = "RunMissedJobsMax" Then
                    originalValue = m_OriginalHash.Item(keyName)
                    If cSyncCommon.SyncControlValueSetObj("RunMissedJobsMax", Me.RunMissedJobsMax, originalValue, "") Then
                        m_OriginalHash.Item(keyName) = Me.RunMissedJobsMax
                    Else
                        ChangedValues &= MELRADEX_Msg(1695)
                        Me.m_RunMissedJobsMax = CInt(originalValue)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunMissedJobsMax"))
                        m_OriginalHash.Item(keyName) = Me.RunMissedJobsMax
                    End If
                ElseIf keyName = "MaxJobs" Then
                    originalValue = m_OriginalHash.Item(keyName)
                    If cSyncCommon.SyncControlValueSetObj("MaxJobs", Me.MaxJobs, originalValue, "") Then
                        m_OriginalHash.Item(keyName) = Me.MaxJobs
                    Else
                        ChangedValues &= MELRADEX_Msg(1695)
                        Me.m_MaxJobs = CInt(originalValue)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxJobs"))
                        m_OriginalHash.Item(keyName) = Me.MaxJobs
                    End If
                End If

            Next

            ' The default time is written on every save, edited or not, as seconds since midnight;
            ' the date part is dropped, so 08:30 on any day stores 30600.
            cSyncCommon.optDefaultTime = m_DefaultStartTime.TimeOfDay.TotalSeconds
            cSyncCommon.SyncOptionsSet()
            m_OriginalHash.Item("DefaultStartTime") = m_DefaultStartTime

            ' Pending edits are cleared even for keys that failed, since those fields were already
            ' put back to their original values.
            m_ChangedHash.Clear()

            RaiseEvent SchedulerHasChanges(Me)

            ' True only when no write failed and no exception occurred; an exception leaves retval
            ' False after the notify.
            If (String.IsNullOrEmpty(ChangedValues)) Then
                retval = True
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(routineId)
        End Try

        Return retval
    End Function

    Private Sub OnPropertyChanged(ByVal propname As String)
        ' The value is read back through reflection, so propname must be the exact name of a
        ' public property of this class or the lookup fails.
        Dim propvalue As Object = Me.GetType.GetProperty(propname).GetValue(Me, Nothing)

        'add to changes or remove if it is a rechange back to original
        If Not (m_ChangedHash.ContainsKey(propname)) Then
            ' A first edit is always recorded, even when it equals the original; only a later edit
            ' back to the original value removes the entry.
            m_ChangedHash.Add(propname, propvalue)
            ' HasChanges is announced only when a key is added or removed, since only then can the
            ' count reach or leave zero.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
            RaiseEvent SchedulerHasChanges(Me)
        ElseIf Me.m_OriginalHash.Item(propname).Equals(propvalue) Then
            m_ChangedHash.Remove(propname)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
            RaiseEvent SchedulerHasChanges(Me)
        Else
            m_ChangedHash.Item(propname) = propvalue
            RaiseEvent SchedulerHasChanges(Me)
        End If

        ' The property's own notification is raised last, after the tracking state has been
        ' updated.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


#End Region
End Class
