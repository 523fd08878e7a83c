' Holds the live status of one job, schedule or monitor so a bound view can show its state,
' counters, times and icon. Each setter that reports a change goes through OnPropertyChanged,
' which sets HasChanges before raising PropertyChanged. Several setters also announce the
' read-only properties derived from them (JobStatusDisplay, JobIconType, Duration,
' DisplayBusyTooltip, the visibility strings), because those have no setters of their own. Start
' and completion times are treated as UTC, and a shared sentinel date means unset; the Local
' properties and Duration depend on both rules. SchedulerList records whatever ComServiceId holds
' when SchedulerName changes, so the order of those two assignments decides the Guid stored.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DorleTra
Imports MELRADEXEnumLib.MELRADEXEnums

''' <summary>
''' Serializable, so binary serialization carries the fields below, including SchedulerList; the
''' derived read-only properties have no fields and are recomputed on each read.
''' </summary>
<Serializable()>
Public Class JobStatusItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only from OnPropertyChanged. The names it carries include derived read-only
    ''' properties, so listeners know to re-read them.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Sets HasChanges before raising, so a handler already sees the item as dirty; HasChanges
    ''' itself is never announced. Announcing a derived property also marks the item dirty. Nothing
    ''' here clears the flag; a caller resets it through HasChanges.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        HasChanges = True

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Shared ModuleName As String = "JobStatusItem"

    ''' <summary>
    ''' Dirty flag: set by every OnPropertyChanged call and cleared only from outside through the
    ''' HasChanges setter.
    ''' </summary>
    Private _HasChanges As Boolean
    Private _ComServiceId As Guid
    Private _DBGuid As Guid

    Private _JobId As Guid
    Private _SchedulerName As String = ""
    ''' <summary>
    ''' Sorted with the default string comparer, so SchedulerNameList comes out in key order. Keys
    ''' are scheduler names; each value is the ComServiceId that was current when that name was
    ''' first assigned.
    ''' </summary>
    Private _SchedulerList As New SortedDictionary(Of String, Guid)

    Private _ServerName As String = ""
    Private _RuleSetId As Long
    Private _ScheduleId As Int32
    Private _RelationId As Int32
    Private _ErrorMessage As String = ""
    Private _ScheduleName As String = ""

    Private _JobType As SyncObjectTypes
    Private _JobStatus As JobObjectStatus = JobObjectStatus.NotRunning
    Private _JobStatusPrior As JobObjectStatus = JobObjectStatus.NotRunning
    ''' <summary>
    ''' This sentinel date in all three fields means not set. JobStartTimeLocal,
    ''' JobCompletedTimeLocal and Duration compare against the same literal, so changing it here
    ''' alone would break those checks.
    ''' </summary>
    Private _JobStartTime As Date = #1/1/1900#
    Private _JobCompletedTime As Date = #1/1/1900#
    Private _NextExecution As Date = #1/1/1900#
    ''' <summary>
    ''' Each counter below is announced only under its own name. The Step-suffixed values are stored
    ''' and set independently of their totals; nothing in this class adds one into the other.
    ''' </summary>
    Private _NumJrnlEvents As Long
    Private _NumJrnlSkipped As Long
    Private _QueuedFolderItems As Long
    Private _QueuedJrnlEvents As Long
    Private _NumActiveTasks As Int32
    Private _StatusLine1 As String = ""
    Private _IsSyncEndpoint As Boolean
    Private _IsSQLProtect As Boolean
    Private _NumAlerts As Int32
    Private _TotalAlerts As Int32
    Private _SchedTotalAlerts As Int32
    Private _NumResolvedAlerts As Int32
    Private _NumErrors As Int32
    Private _NumErrorsStep As Int32
    Private _NumExceptions As Int32
    Private _NumExceptionsStep As Int32
    Private _RelationName As String = ""
    Private _BytesCopied As Long
    Private _BytesCopiedStep As Long
    Private _NumLocks As Int32
    Private _ItemsScanned As Long
    Private _ItemsScannedStep As Long
    Private _ItemsAdded As Long
    Private _ItemsAddedStep As Long
    Private _ItemsReplaced As Long
    Private _ItemsReplacedStep As Long
    Private _ItemsDeleted As Long
    Private _ItemsDeletedStep As Long
    Private _ItemsAltered As Long
    Private _ItemsAlteredStep As Long
    Private _ExecId As Int32
    Private _DesktopFolderId As Int32
    Private _NumSteps As Int32
    Private _StepNum As Int32
    Private _JetPath As String = ""
    Private _SQLDBName As String = ""
    Private _SQLServerName As String = ""
    Private _SQLFailServer As String = ""
    Private _Register1 As String = ""
    Private _Register2 As String = ""

    ''' <summary>
    ''' Friend, so only code in this assembly can create items; every field starts from the
    ''' initializers above.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Plain setter with no notification, so clearing the flag after the changes are handled does
    ''' not mark the item dirty again.
    ''' </summary>
    Public Property HasChanges() As Boolean
        Get
            Return _HasChanges
        End Get
        Set(value As Boolean)
            _HasChanges = value
        End Set
    End Property

    ''' <summary>
    ''' ComServiceId and DBGuid assign silently. SchedulerName's setter reads ComServiceId as the
    ''' Guid to store for a newly seen scheduler name.
    ''' </summary>
    Public Property ComServiceId() As Guid
        Get
            Return _ComServiceId
        End Get
        Set(value As Guid)
            _ComServiceId = value
        End Set
    End Property

    Public Property DBGuid() As Guid
        Get
            Return _DBGuid
        End Get
        Set(value As Guid)
            _DBGuid = value
        End Set
    End Property

    Public Property JobId() As Guid
        Get
            Return _JobId
        End Get
        Set(value As Guid)
            ' Pattern shared by the notifying setters: compare first, so an unchanged value raises
            ' nothing and leaves HasChanges as it was.
            If value <> _JobId Then
                _JobId = value : OnPropertyChanged("JobId")
            End If
        End Set
    End Property

    Public Property SchedulerName() As String
        Get
            Return _SchedulerName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so assigning
            ' Nothing over the empty default raises nothing.
            If value <> _SchedulerName Then
                _SchedulerName = value
                ' A name already in the list keeps its first Guid. Example: ComServiceId A, then
                ' SchedulerName "X", gives {X:A}. ComServiceId B, then "Y", gives {X:A, Y:B}.
                ' Setting "X" again adds nothing and A stays.
                If Not SchedulerList.ContainsKey(_SchedulerName) Then SchedulerList.Add(_SchedulerName, ComServiceId)
                ' SchedulerList and SchedulerNameList are announced even when the name was already
                ' listed and the dictionary did not change.
                OnPropertyChanged("SchedulerName") : OnPropertyChanged("SchedulerList") : OnPropertyChanged("SchedulerNameList")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins the keys in sorted order with a comma and a space, e.g. "X, Y"; the result is an empty
    ''' string when the list is empty. It is recomputed on each read, which is why SchedulerName's
    ''' setter announces it.
    ''' </summary>
    Public ReadOnly Property SchedulerNameList() As String
        Get
            Return String.Join(", ", SchedulerList.Keys.ToArray())
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, not a copy. This class only ever adds entries, but callers can
    ''' change it directly and no notification follows.
    ''' </summary>
    Public ReadOnly Property SchedulerList() As SortedDictionary(Of String, Guid)
        Get
            Return _SchedulerList
        End Get
    End Property

    ''' <summary>
    ''' Silent setter: no event is raised and HasChanges is left as it was. The same applies to
    ''' RuleSetId, ScheduleId and RelationId.
    ''' </summary>
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(value As String)
            _ServerName = value
        End Set
    End Property

    ''' <summary>
    ''' RuleSetId and ScheduleId both feed EntKey, yet neither setter notifies anyone, so a cached
    ''' key is not refreshed through events.
    ''' </summary>
    Public Property RuleSetId() As Long
        Get
            Return _RuleSetId
        End Get
        Set(value As Long)
            _RuleSetId = value
        End Set
    End Property

    Public Property ScheduleId() As Int32
        Get
            Return _ScheduleId
        End Get
        Set(value As Int32)
            _ScheduleId = value
        End Set
    End Property

    Public Property RelationId() As Int32
        Get
            Return _RelationId
        End Get
        Set(value As Int32)
            _RelationId = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            If value <> _ErrorMessage Then
                _ErrorMessage = value : OnPropertyChanged("ErrorMessage")
            End If
        End Set
    End Property

    Public Property ScheduleName() As String
        Get
            Return _ScheduleName
        End Get
        Set(value As String)
            If value <> _ScheduleName Then
                _ScheduleName = value : OnPropertyChanged("ScheduleName")
            End If
        End Set
    End Property

    Public Property JobType() As SyncObjectTypes
        Get
            Return _JobType
        End Get
        Set(value As SyncObjectTypes)
            ' Also announces ScheduleInfoVisibility and JobIconType, the two derived values that
            ' read JobType.
            If value <> _JobType Then
                _JobType = value : OnPropertyChanged("JobType")
                OnPropertyChanged("ScheduleInfoVisibility") : OnPropertyChanged("JobIconType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps status to display text. Ready and Suspended read differently for an endpoint, which is
    ''' why IsSyncEndpoint's setter re-announces this property. Any other enum value gives
    ''' "Unknown".
    ''' </summary>
    Public ReadOnly Property JobStatusDisplay() As String
        Get
            Select Case JobStatus
                Case JobObjectStatus.Busy : Return "Busy"
                Case JobObjectStatus.IntervalWait : Return "Waiting for scheduled start time"
                Case JobObjectStatus.Ready
                    If IsSyncEndpoint Then Return "Enabled" Else Return "Ready to start"
                Case JobObjectStatus.Suspended
                    If IsSyncEndpoint Then Return "Disabled" Else Return "Held"
                Case JobObjectStatus.BetweenIntervals : Return "Between Intervals"
                Case JobObjectStatus.NotRunning : Return "Job Completed"
                Case Else : Return "Unknown"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Visibility is returned as text rather than an enum value: "Collapsed" for an endpoint,
    ''' "Visible" for everything else.
    ''' </summary>
    Public ReadOnly Property DetailsVisibility() As String
        Get
            If IsSyncEndpoint Then Return "Collapsed"
            Return "Visible"
        End Get
    End Property

    ''' <summary>
    ''' Visible only for a Schedule that is not an endpoint. A Job or LiveSyncMonitor gives
    ''' "Collapsed" whatever IsSyncEndpoint holds.
    ''' </summary>
    Public ReadOnly Property ScheduleInfoVisibility() As String
        Get
            If IsSyncEndpoint OrElse (JobType <> SyncObjectTypes.Schedule) Then Return "Collapsed"
            Return "Visible"
        End Get
    End Property

    Public Property JobStatus() As JobObjectStatus
        Get
            Return _JobStatus
        End Get
        Set(value As JobObjectStatus)
            If value <> _JobStatus Then
                _JobStatus = value
                ' JobStatusPrior is overwritten only while it still holds NotRunning, so it keeps
                ' the first other status reached. Example: NotRunning to Busy sets it to Busy;
                ' Busy to Suspended then leaves it at Busy until something sets JobStatusPrior
                ' back. Assigning through the property raises nothing.
                If JobStatusPrior = JobObjectStatus.NotRunning Then JobStatusPrior = _JobStatus

                ' Announces each derived property that reads JobStatus, including Duration, whose
                ' Busy branch depends on it.
                OnPropertyChanged("JobStatus") : OnPropertyChanged("Duration") : OnPropertyChanged("DisplayBusyTooltip") : OnPropertyChanged("JobIconType") : OnPropertyChanged("JobStatusDisplay")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain setter: no notification, and HasChanges is not touched.
    ''' </summary>
    Public Property JobStatusPrior() As JobObjectStatus
        Get
            Return _JobStatusPrior
        End Get
        Set(value As JobObjectStatus)
            _JobStatusPrior = value
        End Set
    End Property

    Public Property JobStartTime() As Date
        Get
            Return _JobStartTime
        End Get
        Set(value As Date)
            ' DateTime equality compares ticks only and ignores Kind, so restating the same
            ' instant with a different Kind raises nothing.
            If value <> _JobStartTime Then
                _JobStartTime = value
                ' JobStartTimeLocal and Duration are announced as well, since both are computed
                ' from this field.
                OnPropertyChanged("JobStartTime") : OnPropertyChanged("JobStartTimeLocal") : OnPropertyChanged("Duration")
            End If
        End Set
    End Property

    Public ReadOnly Property JobStartTimeLocal As DateTime
        Get
            ' The sentinel is returned as is, so ToLocalTime does not shift it and callers can
            ' still compare the result against the unset literal.
            If _JobStartTime = #1/1/1900# Then
                Return _JobStartTime
            Else
                Return _JobStartTime.ToLocalTime
            End If
        End Get
    End Property


    Public Property JobCompletedTime() As Date
        Get
            Return _JobCompletedTime
        End Get
        Set(value As Date)
            If value <> _JobCompletedTime Then
                _JobCompletedTime = value
                ' Same as the start-time setter: the Local form and Duration both derive from this
                ' field.
                OnPropertyChanged("JobCompletedTime") : OnPropertyChanged("JobCompletedTimeLocal") : OnPropertyChanged("Duration")
            End If
        End Set
    End Property

    Public ReadOnly Property JobCompletedTimeLocal As DateTime
        Get
            If _JobCompletedTime = #1/1/1900# Then
                Return _JobCompletedTime
            Else
                Return _JobCompletedTime.ToLocalTime
            End If
        End Get
    End Property

    Public Property NextExecution() As Date
        Get
            Return _NextExecution
        End Get
        Set(value As Date)
            If value <> _NextExecution Then
                _NextExecution = value
                OnPropertyChanged("NextExecution") : OnPropertyChanged("NextExecutionLocal")
            End If
        End Set
    End Property

    Public ReadOnly Property NextExecutionLocal As Date
        Get
            ' Converts without any check. ToLocalTime treats a value of Unspecified kind as UTC.
            Return _NextExecution.ToLocalTime
        End Get
    End Property


    Public Property NumJrnlEvents As Long
        Get
            Return _NumJrnlEvents
        End Get
        Set(value As Long)
            If value <> _NumJrnlEvents Then
                _NumJrnlEvents = value : OnPropertyChanged("NumJrnlEvents")
            End If
        End Set
    End Property

    Public Property NumJrnlSkipped As Long
        Get
            Return _NumJrnlSkipped
        End Get
        Set(value As Long)
            If value <> _NumJrnlSkipped Then
                _NumJrnlSkipped = value : OnPropertyChanged("NumJrnlSkipped")
            End If
        End Set
    End Property

    Public Property QueuedFolderItems As Long
        Get
            Return _QueuedFolderItems
        End Get
        Set(value As Long)
            If value <> _QueuedFolderItems Then
                _QueuedFolderItems = value : OnPropertyChanged("QueuedFolderItems")
            End If
        End Set
    End Property

    Public Property QueuedJrnlEvents As Long
        Get
            Return _QueuedJrnlEvents
        End Get
        Set(value As Long)
            If value <> _QueuedJrnlEvents Then
                _QueuedJrnlEvents = value : OnPropertyChanged("QueuedJrnlEvents")
            End If
        End Set
    End Property

    Public Property NumActiveTasks() As Int32
        Get
            Return _NumActiveTasks
        End Get
        Set(value As Int32)
            If value <> _NumActiveTasks Then
                _NumActiveTasks = value : OnPropertyChanged("NumActiveTasks")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Elapsed time, rounded through MELRADEXCommon.RoundSeconds with 1 as the second argument. It
    ''' is computed only on read. While Busy, nothing raises Duration as the clock advances, so a
    ''' view refreshes it only when JobStatus, JobStartTime or JobCompletedTime changes, or when it
    ''' polls.
    ''' </summary>
    Public ReadOnly Property Duration() As TimeSpan
        Get
            ' Busy with a real start time: measure up to the current UTC clock, which is why start
            ' times are taken as UTC. E.g. a start at 10:00:00 UTC read at 10:02:15 UTC gives 2:15
            ' before rounding.
            If JobStatus = JobObjectStatus.Busy AndAlso _JobStartTime > #1/1/1900# Then Return MELRADEXCommon.RoundSeconds(Date.UtcNow - _JobStartTime, 1)
            ' Otherwise the finished run is measured. Both fields at the sentinel are equal and
            ' give zero; a start at 10:00:00 with completion at 10:05:30 gives 5:30 before
            ' rounding.
            If _JobCompletedTime >= _JobStartTime Then Return MELRADEXCommon.RoundSeconds(_JobCompletedTime - _JobStartTime, 1)
            ' Reached when the completion precedes the start, e.g. a run started at 11:00 whose
            ' completion still holds 10:05 from the run before.
            Return New TimeSpan
        End Get
    End Property

    Public Property StatusLine1() As String
        Get
            Return _StatusLine1
        End Get
        Set(value As String)
            If value <> _StatusLine1 Then
                _StatusLine1 = value : OnPropertyChanged("StatusLine1")
            End If
        End Set
    End Property

    Public Property IsSyncEndpoint() As Boolean
        Get
            Return _IsSyncEndpoint
        End Get
        Set(value As Boolean)
            If value <> _IsSyncEndpoint Then
                ' Announces all five derived properties that branch on IsSyncEndpoint, so the
                ' status text, tooltip flag, icon and both visibilities switch together.
                _IsSyncEndpoint = value : OnPropertyChanged("IsSyncEndpoint") : OnPropertyChanged("ScheduleInfoVisibility") : OnPropertyChanged("DetailsVisibility") : OnPropertyChanged("DisplayBusyTooltip") : OnPropertyChanged("JobIconType") : OnPropertyChanged("JobStatusDisplay")
            End If
        End Set
    End Property

    Public Property IsSQLProtect() As Boolean
        Get
            Return _IsSQLProtect
        End Get
        Set(value As Boolean)
            If value <> _IsSQLProtect Then
                ' Only JobIconType reads this flag, hence the second announcement.
                _IsSQLProtect = value : OnPropertyChanged("IsSQLProtect") : OnPropertyChanged("JobIconType")
            End If
        End Set
    End Property


    Public ReadOnly Property DisplayBusyTooltip() As Boolean
        Get
            ' True for Busy or BetweenIntervals in any case, and for Ready only on an endpoint.
            ' The JobStatus and IsSyncEndpoint setters both re-announce it.
            Return JobStatus = JobObjectStatus.Busy OrElse JobStatus = JobObjectStatus.BetweenIntervals OrElse (JobStatus = JobObjectStatus.Ready AndAlso IsSyncEndpoint)
        End Get
    End Property

    ''' <summary>
    ''' Picks an icon key by JobType first, then JobStatus, then a flag. For schedules, Busy,
    ''' Suspended and NotRunning have their own keys and every other status falls to Waiting, each
    ''' prefixed "SQL " when IsSQLProtect is set; e.g. Schedule, IntervalWait and IsSQLProtect give
    ''' "SQL Schedule Waiting". Jobs show Running only while Busy and Finished otherwise.
    ''' </summary>
    Public ReadOnly Property JobIconType() As String
        Get
            If JobType = SyncObjectTypes.Schedule Then
                If JobStatus = JobObjectStatus.Busy Then
                    If IsSQLProtect Then
                        Return "SQL Schedule Running"
                    Else
                        Return "Schedule Running"
                    End If
                ElseIf JobStatus = JobObjectStatus.Suspended Then
                    If IsSQLProtect Then
                        Return "SQL Schedule Held"
                    Else
                        Return "Schedule Held"
                    End If
                ElseIf JobStatus = JobObjectStatus.NotRunning Then
                    If IsSQLProtect Then
                        Return "SQL Schedule Finished"
                    Else
                        Return "Schedule Finished"
                    End If
                Else
                    If IsSQLProtect Then
                        Return "SQL Schedule Waiting"
                    Else
                        Return "Schedule Waiting"
                    End If
                End If
            ElseIf JobType = SyncObjectTypes.Job Then
                If JobStatus = JobObjectStatus.Busy Then
                    Return "Job Running"
                Else
                    Return "Job Finished"
                End If
            ElseIf JobType = SyncObjectTypes.LiveSyncMonitor Then
                If JobStatus = JobObjectStatus.Busy Then
                    If IsSyncEndpoint Then
                        Return "SureSync Endpoint Enabled"
                    Else
                        Return "Monitor Running"
                    End If
                ElseIf JobStatus = JobObjectStatus.Suspended Then
                    If IsSyncEndpoint Then
                        Return "SureSync Endpoint Disabled"
                    Else
                        Return "Monitor Held"
                    End If
                ElseIf JobStatus = JobObjectStatus.BetweenIntervals Then
                    Return "Monitor Waiting"
                Else
                    If IsSyncEndpoint Then
                        Return "SureSync Endpoint Enabled"
                    Else
                        Return "Monitor Waiting"
                    End If
                End If
            Else
                ' Any other object type gives "Unknown". IsSQLProtect matters only for schedules,
                ' and IsSyncEndpoint only for monitors.
                Return "Unknown"
            End If
        End Get
    End Property

    Public Property NumAlerts() As Int32
        Get
            Return _NumAlerts
        End Get
        Set(value As Int32)
            If value <> _NumAlerts Then
                _NumAlerts = value : OnPropertyChanged("NumAlerts")
            End If
        End Set
    End Property

    Public Property TotalAlerts() As Int32
        Get
            Return _TotalAlerts
        End Get
        Set(value As Int32)
            If value <> _TotalAlerts Then
                _TotalAlerts = value : OnPropertyChanged("TotalAlerts")
            End If
        End Set
    End Property

    Public Property SchedTotalAlerts() As Int32
        Get
            Return _SchedTotalAlerts
        End Get
        Set(value As Int32)
            If value <> _SchedTotalAlerts Then
                _SchedTotalAlerts = value : OnPropertyChanged("SchedTotalAlerts")
            End If
        End Set
    End Property

    Public Property NumResolvedAlerts() As Int32
        Get
            Return _NumResolvedAlerts
        End Get
        Set(value As Int32)
            If value <> _NumResolvedAlerts Then
                _NumResolvedAlerts = value : OnPropertyChanged("NumResolvedAlerts")
            End If
        End Set
    End Property

    Public Property NumErrors() As Int32
        Get
            Return _NumErrors
        End Get
        Set(value As Int32)
            If value <> _NumErrors Then
                _NumErrors = value : OnPropertyChanged("NumErrors")
            End If
        End Set
    End Property

    Public Property NumErrorsStep() As Int32
        Get
            Return _NumErrorsStep
        End Get
        Set(value As Int32)
            If value <> _NumErrorsStep Then
                _NumErrorsStep = value : OnPropertyChanged("NumErrorsStep")
            End If
        End Set
    End Property

    Public Property NumExceptions() As Int32
        Get
            Return _NumExceptions
        End Get
        Set(value As Int32)
            If value <> _NumExceptions Then
                _NumExceptions = value : OnPropertyChanged("NumExceptions")
            End If
        End Set
    End Property

    Public Property NumExceptionsStep() As Int32
        Get
            Return _NumExceptionsStep
        End Get
        Set(value As Int32)
            If value <> _NumExceptionsStep Then
                _NumExceptionsStep = value : OnPropertyChanged("NumExceptionsStep")
            End If
        End Set
    End Property

    Public Property RelationName() As String
        Get
            Return _RelationName
        End Get
        Set(value As String)
            If value <> _RelationName Then
                _RelationName = value : OnPropertyChanged("RelationName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Byte and item totals are Long so counts beyond the Int32 range still fit; values are stored
    ''' as given, with no unit conversion here.
    ''' </summary>
    Public Property BytesCopied() As Long
        Get
            Return _BytesCopied
        End Get
        Set(value As Long)
            If value <> _BytesCopied Then
                _BytesCopied = value : OnPropertyChanged("BytesCopied")
            End If
        End Set
    End Property

    Public Property BytesCopiedStep() As Long
        Get
            Return _BytesCopiedStep
        End Get
        Set(value As Long)
            If value <> _BytesCopiedStep Then
                _BytesCopiedStep = value : OnPropertyChanged("BytesCopiedStep")
            End If
        End Set
    End Property

    Public Property NumLocks() As Int32
        Get
            Return _NumLocks
        End Get
        Set(value As Int32)
            If value <> _NumLocks Then
                _NumLocks = value : OnPropertyChanged("NumLocks")
            End If
        End Set
    End Property

    Public Property ItemsScanned() As Long
        Get
            Return _ItemsScanned
        End Get
        Set(value As Long)
            If value <> _ItemsScanned Then
                _ItemsScanned = value : OnPropertyChanged("ItemsScanned")
            End If
        End Set
    End Property

    Public Property ItemsScannedStep() As Long
        Get
            Return _ItemsScannedStep
        End Get
        Set(value As Long)
            If value <> _ItemsScannedStep Then
                _ItemsScannedStep = value : OnPropertyChanged("ItemsScannedStep")
            End If
        End Set
    End Property

    Public Property ItemsAdded() As Long
        Get
            Return _ItemsAdded
        End Get
        Set(value As Long)
            If value <> _ItemsAdded Then
                _ItemsAdded = value : OnPropertyChanged("ItemsAdded")
            End If
        End Set
    End Property

    Public Property ItemsAddedStep() As Long
        Get
            Return _ItemsAddedStep
        End Get
        Set(value As Long)
            If value <> _ItemsAddedStep Then
                _ItemsAddedStep = value : OnPropertyChanged("ItemsAddedStep")
            End If
        End Set
    End Property

    Public Property ItemsReplaced() As Long
        Get
            Return _ItemsReplaced
        End Get
        Set(value As Long)
            If value <> _ItemsReplaced Then
                _ItemsReplaced = value : OnPropertyChanged("ItemsReplaced")
            End If
        End Set
    End Property

    Public Property ItemsReplacedStep() As Long
        Get
            Return _ItemsReplacedStep
        End Get
        Set(value As Long)
            If value <> _ItemsReplacedStep Then
                _ItemsReplacedStep = value : OnPropertyChanged("ItemsReplacedStep")
            End If
        End Set
    End Property

    Public Property ItemsDeleted() As Long
        Get
            Return _ItemsDeleted
        End Get
        Set(value As Long)
            If value <> _ItemsDeleted Then
                _ItemsDeleted = value : OnPropertyChanged("ItemsDeleted")
            End If
        End Set
    End Property

    Public Property ItemsDeletedStep() As Long
        Get
            Return _ItemsDeletedStep
        End Get
        Set(value As Long)
            If value <> _ItemsDeletedStep Then
                _ItemsDeletedStep = value : OnPropertyChanged("ItemsDeletedStep")
            End If
        End Set
    End Property

    Public Property ItemsAltered() As Long
        Get
            Return _ItemsAltered
        End Get
        Set(value As Long)
            If value <> _ItemsAltered Then
                _ItemsAltered = value : OnPropertyChanged("ItemsAltered")
            End If
        End Set
    End Property

    Public Property ItemsAlteredStep() As Long
        Get
            Return _ItemsAlteredStep
        End Get
        Set(value As Long)
            If value <> _ItemsAlteredStep Then
                _ItemsAlteredStep = value : OnPropertyChanged("ItemsAlteredStep")
            End If
        End Set
    End Property


    Public Property ExecId() As Int32
        Get
            Return _ExecId
        End Get
        Set(value As Int32)
            If value <> _ExecId Then
                _ExecId = value : OnPropertyChanged("ExecId")
            End If
        End Set
    End Property

    Public Property DesktopFolderId() As Int32
        Get
            Return _DesktopFolderId
        End Get
        Set(value As Int32)
            If value <> _DesktopFolderId Then
                _DesktopFolderId = value : OnPropertyChanged("DesktopFolderId")
            End If
        End Set
    End Property

    Public Property NumSteps() As Int32
        Get
            Return _NumSteps
        End Get
        Set(value As Int32)
            If value <> _NumSteps Then
                _NumSteps = value : OnPropertyChanged("NumSteps")
            End If
        End Set
    End Property

    Public Property StepNum() As Int32
        Get
            Return _StepNum
        End Get
        Set(value As Int32)
            If value <> _StepNum Then
                _StepNum = value : OnPropertyChanged("StepNum")
            End If
        End Set
    End Property

    Public Property JetPath() As String
        Get
            Return _JetPath
        End Get
        Set(value As String)
            If value <> _JetPath Then
                _JetPath = value : OnPropertyChanged("JetPath")
            End If
        End Set
    End Property

    Public Property SQLDBName() As String
        Get
            Return _SQLDBName
        End Get
        Set(value As String)
            If value <> _SQLDBName Then
                _SQLDBName = value : OnPropertyChanged("SQLDBName")
            End If
        End Set
    End Property

    Public Property SQLServerName() As String
        Get
            Return _SQLServerName
        End Get
        Set(value As String)
            If value <> _SQLServerName Then
                _SQLServerName = value : OnPropertyChanged("SQLServerName")
            End If
        End Set
    End Property

    Public Property SQLFailServer() As String
        Get
            Return _SQLFailServer
        End Get
        Set(value As String)
            If value <> _SQLFailServer Then
                _SQLFailServer = value : OnPropertyChanged("SQLFailServer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No derived property reads Register1 or Register2; outside their own getters they appear only
    ''' in ToString.
    ''' </summary>
    Public Property Register1() As String
        Get
            Return _Register1
        End Get
        Set(value As String)
            If value <> _Register1 Then
                _Register1 = value : OnPropertyChanged("Register1")
            End If
        End Set
    End Property

    Public Property Register2() As String
        Get
            Return _Register2
        End Get
        Set(value As String)
            If value <> _Register2 Then
                _Register2 = value : OnPropertyChanged("Register2")
            End If
        End Set
    End Property

    Friend ReadOnly Property EntKey() As String
        Get
            ' DBGuid and one id joined by a bar; a RuleSetId of 0 means ScheduleId is used. E.g.
            ' RuleSetId 0 with ScheduleId 42 gives "<DBGuid>|42", and RuleSetId 7 gives
            ' "<DBGuid>|7" whatever ScheduleId holds. Both branches share one format, so the
            ' string alone does not show which id was used.
            If RuleSetId = 0 Then Return String.Format("{0}|{1}", DBGuid, ScheduleId) Else Return String.Format("{0}|{1}", DBGuid, RuleSetId)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Builds a multi-line diagnostic dump grouped by topic. 4096 is only the initial capacity;
        ' the builder grows as needed.
        Dim ls As New Text.StringBuilder(4096)

        ls.AppendFormat("JobStatusItem SchedulerName={0}", SchedulerName)
        ls.AppendFormat(", SchedulerNameList={0}", SchedulerNameList)
        ls.AppendFormat(", JobId={0}", JobId)
        ls.AppendFormat(", RuleSetId={0}", RuleSetId)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("ScheduleName={0}", ScheduleName)
        ls.AppendFormat(", RelationName={0}", RelationName)
        ls.AppendFormat(", EntKey={0}", EntKey)
        ls.AppendFormat(", ComServiceId={0}", ComServiceId)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("ServerName={0}", ServerName)
        ls.AppendFormat(", ScheduleId={0}", ScheduleId)
        ls.AppendFormat(", RelationId={0}", RelationId)
        ' The n0 format prints counts with group separators taken from the current culture, so
        ' output differs between machines.
        ls.AppendFormat(", NumSteps={0:n0}", NumSteps)
        ls.AppendFormat(", StepNum={0:n0}", StepNum)
        ls.AppendFormat(", DBGuid={0}", DBGuid)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("JobType={0}", JobType)
        ' Derived properties are read at call time, so the icon key, display text and visibility
        ' strings reflect the current field values.
        ls.AppendFormat(", JobIconType={0}", JobIconType)
        ls.AppendFormat(", JobStatus={0}", JobStatus)
        ls.AppendFormat(", JobStatusPrior={0}", JobStatusPrior)
        ls.AppendFormat(", HasChanges={0}", HasChanges)
        ls.AppendFormat(", ExecId={0}", ExecId)
        ls.AppendFormat(", DesktopFolderId={0}", DesktopFolderId)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("StatusLine1={0}", StatusLine1).Append(Environment.NewLine)

        ls.AppendFormat("ErrorMessage={0}", ErrorMessage)
        ls.AppendFormat(", JobStatusDisplay={0}", JobStatusDisplay)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("IsSyncEndpoint={0}", IsSyncEndpoint)
        ls.AppendFormat(", IsSQLProtect={0}", IsSQLProtect)
        ls.AppendFormat(", DisplayBusyTooltip={0}", DisplayBusyTooltip)
        ls.AppendFormat(", DetailsVisibility={0}", DetailsVisibility)
        ls.AppendFormat(", ScheduleInfoVisibility={0}", ScheduleInfoVisibility)
        ls.Append(Environment.NewLine)

        ' Local forms are printed, so an unset start or completion shows the sentinel unchanged.
        ' Duration is measured against the clock at the moment ToString runs.
        ls.AppendFormat("JobStartTimeLocal={0}", JobStartTimeLocal)
        ls.AppendFormat(", JobCompletedTimeLocal={0}", JobCompletedTimeLocal)
        ls.AppendFormat(", Duration={0}", Duration)
        ls.AppendFormat(", NextExecutionLocal={0}", NextExecutionLocal)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("NumLocks={0:n0}", NumLocks)
        ls.AppendFormat(", NumJrnlEvents={0:n0}", NumJrnlEvents)
        ls.AppendFormat(", NumJrnlSkipped={0:n0}", NumJrnlSkipped)
        ls.AppendFormat(", QueuedFolderItems={0:n0}", QueuedFolderItems)
        ls.AppendFormat(", QueuedJrnlEvents={0:n0}", QueuedJrnlEvents)
        ls.AppendFormat(", NumActiveTasks={0:n0}", NumActiveTasks)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("NumAlerts={0:n0}", NumAlerts)
        ls.AppendFormat(", TotalAlerts={0:n0}", TotalAlerts)
        ls.AppendFormat(", SchedTotalAlerts={0:n0}", SchedTotalAlerts)
        ls.AppendFormat(", NumResolvedAlerts={0:n0}", NumResolvedAlerts)
        ls.AppendFormat(", NumErrors={0:n0}", NumErrors)
        ls.AppendFormat(", NumErrorsStep={0:n0}", NumErrorsStep)
        ls.AppendFormat(", NumExceptions={0:n0}", NumExceptions)
        ls.AppendFormat(", NumExceptionsStep={0:n0}", NumExceptionsStep)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("BytesCopied={0:n0}", BytesCopied)
        ls.AppendFormat(", BytesCopiedStep={0:n0}", BytesCopiedStep)
        ls.AppendFormat(", ItemsScanned={0:n0}", ItemsScanned)
        ls.AppendFormat(", ItemsScannedStep={0:n0}", ItemsScannedStep)
        ls.AppendFormat(", ItemsAdded={0:n0}", ItemsAdded)
        ls.AppendFormat(", ItemsAddedStep={0:n0}", ItemsAddedStep)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("ItemsReplaced={0:n0}", ItemsReplaced)
        ls.AppendFormat(", ItemsReplacedStep={0:n0}", ItemsReplacedStep)
        ls.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
        ls.AppendFormat(", ItemsDeletedStep={0:n0}", ItemsDeletedStep)
        ls.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)
        ls.AppendFormat(", ItemsAlteredStep={0:n0}", ItemsAlteredStep)
        ls.Append(Environment.NewLine)

        ls.AppendFormat("JetPath={0}", JetPath)
        ls.AppendFormat(", SQLDBName={0}", SQLDBName)
        ls.AppendFormat(", SQLServerName={0}", SQLServerName)

        ls.AppendFormat(", SQLFailServer={0}", SQLFailServer)
        ls.AppendFormat(", Register1={0}", Register1)
        ls.AppendFormat(", Register2={0}", Register2)

        ls.Append(Environment.NewLine)

        Return ls.ToString
    End Function

End Class
