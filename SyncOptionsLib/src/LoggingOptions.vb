' Holds the editable logging and trace settings, tracks which of them differ from the values last
' loaded or saved, and writes the changed ones back. The constructor reads each setting and
' records it in m_OriginalHash. Every property setter then goes through OnPropertyChanged, which
' keeps m_ChangedHash in step and raises notifications. SaveChanges walks m_ChangedHash and writes
' each entry with SyncControlValueSetObj, reverting any value whose write fails and naming it in
' ChangedValues. It then pushes the UI trace options through SyncOptionsSet and clears the change
' table, so a caller constructs the object, sets properties, and then calls SaveChanges.
Imports System.ComponentModel

Public Class LoggingOptions
    Implements INotifyPropertyChanged

    Private ModuleName As String = "LoggingOptions"

    ''' <summary>
    ''' Raised on every tracked property change and again after each SaveChanges, so listeners can
    ''' re-read HasChanges.
    ''' </summary>
    Public Event LoggingHasChanges(sender As Object)

    ''' <summary>
    ''' Maps each property name to its value as last loaded or saved. OnPropertyChanged compares
    ''' against it to detect a revert, and SaveChanges passes it as the old value.
    ''' </summary>
    Private m_OriginalHash As New Hashtable
    ''' <summary>
    ''' Maps each property name to its current value for properties set since the last load or save;
    ''' a non-empty table is what makes HasChanges True.
    ''' </summary>
    Private m_ChangedHash As New Hashtable
    Private m_TraceUserInterface As Boolean = False
    Private m_TraceJobs As Boolean = False
    Private m_TraceScheduler As Boolean = False
    Private m_TraceWrap As Boolean = False
    Private m_TraceFolder As String = ""
    Private m_UITraceFolder As String = ""

    ''' <summary>
    ''' These initial values are the fallbacks handed to SyncControlValueGet when the store has no
    ''' entry.
    ''' </summary>
    Private m_JobLogLevel As Integer = 10
    Private m_WinLogLevel As Integer = 70
    Private m_PurgeLogInterval As Integer = 0
    ''' <summary>
    ''' Not stored or tracked itself; it is derived from the interval in the constructor and changed
    ''' only through PurgeIntervalSpecified.
    ''' </summary>
    Private m_PurgeIntervalInUse As Boolean = False

    ''' <summary>
    ''' Construct a new instance of this class and fill all options from the current sync control values
    ''' </summary>
    Public Sub New()

        ' Runs before any value below is read.
        Globals.cSyncCommon.SyncOptionsGet()

        m_JobLogLevel = Globals.cSyncCommon.SyncControlValueGet("JobLogLevel", m_JobLogLevel)
        m_OriginalHash.Add("JobLogLevel", m_JobLogLevel)

        m_WinLogLevel = Globals.cSyncCommon.SyncControlValueGet("WinLogLevel", m_WinLogLevel)
        m_OriginalHash.Add("WinLogLevel", m_WinLogLevel)

        ' The fallback here is 14, not the field's 0, so a missing setting turns the interval on
        ' with 14.
        m_PurgeLogInterval = Globals.cSyncCommon.SyncControlValueGet("PurgeLogInterval", 14)

        ' Only a positive interval counts as in use; 0 or a negative value leaves the flag False.
        If m_PurgeLogInterval > 0 Then
            m_PurgeIntervalInUse = True
        End If
        m_OriginalHash.Add("PurgeLogInterval", m_PurgeLogInterval)

        ' The store key "FileSyncTrace" differs from the table key "TraceJobs"; SaveChanges maps
        ' it back, and likewise "SchedTrace" for TraceScheduler.
        m_TraceJobs = Globals.cSyncCommon.SyncControlValueGet("FileSyncTrace", m_TraceJobs)
        m_OriginalHash.Add("TraceJobs", m_TraceJobs)

        m_TraceScheduler = Globals.cSyncCommon.SyncControlValueGet("SchedTrace", m_TraceScheduler)
        m_OriginalHash.Add("TraceScheduler", m_TraceScheduler)

        m_TraceWrap = Globals.cSyncCommon.SyncControlValueGet("TraceWrap", m_TraceWrap)
        m_OriginalHash.Add("TraceWrap", m_TraceWrap)

        m_TraceFolder = Globals.cSyncCommon.SyncControlValueGet("TraceFolder", m_TraceFolder)
        m_OriginalHash.Add("TraceFolder", m_TraceFolder)

        ' The two UI trace settings come from properties of cSyncCommon rather than
        ' SyncControlValueGet, and SaveChanges persists them through SyncOptionsSet instead.
        m_TraceUserInterface = Globals.cSyncCommon.OptTraceUserInterface
        m_OriginalHash.Add("TraceUserInterface", m_TraceUserInterface)

        m_UITraceFolder = Globals.cSyncCommon.OptUITraceFolder
        m_OriginalHash.Add("UITraceFolder", m_UITraceFolder)

    End Sub

    Public Property JobLogLevel As Integer
        Get
            Return m_JobLogLevel
        End Get
        Set(value As Integer)
            m_JobLogLevel = value
            OnPropertyChanged("JobLogLevel")
        End Set
    End Property

    Public Property WinLogLevel As Integer
        Get
            Return m_WinLogLevel
        End Get
        Set(value As Integer)
            m_WinLogLevel = value
            OnPropertyChanged("WinLogLevel")
        End Set
    End Property

    Public Property PurgeIntervalSpecified As Boolean
        Get
            Return m_PurgeIntervalInUse
        End Get
        Set(value As Boolean)
            m_PurgeIntervalInUse = value
            If Not value Then
                PurgeLogInterval = 0
            Else
                If PurgeLogInterval = 0 Then
                    PurgeLogInterval = 14
                Else
                    OnPropertyChanged("PurgeLogInterval")
                End If
            End If
        End Set
    End Property

    Public Property PurgeLogInterval As Integer
        Get
            Return m_PurgeLogInterval
        End Get
        Set(value As Integer)
            m_PurgeLogInterval = value
            OnPropertyChanged("PurgeLogInterval")
        End Set
    End Property

    Public Property TraceUserInterface As Boolean
        Get
            Return m_TraceUserInterface
        End Get
        Set(value As Boolean)
            m_TraceUserInterface = value
            OnPropertyChanged("TraceUserInterface")
        End Set
    End Property

    Public Property UITraceFolder As String
        Get
            Return m_UITraceFolder
        End Get
        Set(value As String)
            ' A result that is a lone backslash is stored as empty, so the folder reads as unset.
            m_UITraceFolder = cMELRADEX.MELRADEX_BackslashAtEnd(Trim(value), "\")
            If m_UITraceFolder = "\" Then
                m_UITraceFolder = ""
            End If
            OnPropertyChanged("UITraceFolder")
        End Set
    End Property

    Public Property TraceJobs As Boolean
        Get
            Return m_TraceJobs
        End Get
        Set(value As Boolean)
            m_TraceJobs = value
            OnPropertyChanged("TraceJobs")
        End Set
    End Property

    Public Property TraceScheduler As Boolean
        Get
            Return m_TraceScheduler
        End Get
        Set(value As Boolean)
            m_TraceScheduler = value
            OnPropertyChanged("TraceScheduler")
        End Set
    End Property

    Public Property TraceWrap As Boolean
        Get
            Return m_TraceWrap
        End Get
        Set(value As Boolean)
            m_TraceWrap = value
            OnPropertyChanged("TraceWrap")
        End Set
    End Property

    Public Property TraceFolder As String
        Get
            Return m_TraceFolder
        End Get
        Set(value As String)
            m_TraceFolder = cMELRADEX.MELRADEX_BackslashAtEnd(Trim(value), "\")
            If m_TraceFolder = "\" Then
                m_TraceFolder = ""
            End If
            OnPropertyChanged("TraceFolder")
        End Set
    End Property

    ''' <summary>
    ''' Make sure everything is kosher before setting options
    ''' </summary>
    Public Function IsValid() As Boolean
        ' Stays False only if the routine push throws; otherwise it is always True.
        Dim RetVal As Boolean = False
        Dim MyStackLevel As Integer
        Try
            MyStackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".IsValid")
            RetVal = True
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            ' The pop runs in Finally with the level the push returned, so the routine stack
            ' unwinds even when an exception is reported.
            Call cMELRADEX.MELRADEX_RoutinePop(MyStackLevel)
        End Try
        Return RetVal
    End Function

    Public ReadOnly Property HasChanges As Boolean
        Get
            Return (m_ChangedHash.Count <> 0)
        End Get
    End Property

    ''' <summary>
    ''' After SaveChanges, holds the descriptions of the settings whose write failed; it is empty
    ''' when every write succeeded.
    ''' </summary>
    Public Property ChangedValues As String


    Public Function SaveChanges() As Boolean
        Dim RetVal As Boolean = False
        Dim MyStackLevel As Integer
        Dim strkey As String
        Dim varValue As Object
        Try
            MyStackLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveChanges")
            ChangedValues = ""
            ' The keys TraceUserInterface and UITraceFolder match no branch here and are handled
            ' after the loop. Only m_OriginalHash is modified inside the loop, so the Hashtable
            ' being enumerated stays untouched.
            For Each strkey In m_ChangedHash.Keys
                If strkey = "JobLogLevel" Then
                    varValue = m_OriginalHash.Item(strkey)
                    ' The new and old values are both passed. On False, the field is reset from
                    ' the original, and PropertyChanged is raised directly rather than through the
                    ' setter, so the revert does not add to m_ChangedHash while it is being
                    ' enumerated.
                    If Globals.cSyncCommon.SyncControlValueSetObj("JobLogLevel", JobLogLevel, varValue) Then
                        m_OriginalHash.Item(strkey) = JobLogLevel
                    Else
                        ChangedValues &= MELRADEX_Msg(1695)
                        ' Assigning Object to Integer here depends on implicit conversion of
                        ' varValue.
                        m_JobLogLevel = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("JobLogLevel"))
                        m_OriginalHash.Item(strkey) = JobLogLevel
                    End If
                ElseIf strkey = "WinLogLevel" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("WinLogLevel", WinLogLevel, varValue) Then
                        m_OriginalHash.Item(strkey) = WinLogLevel
                    Else
                        ChangedValues &= MELRADEX_Msg(1696)
                        m_WinLogLevel = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WinLogLevel"))
                        m_OriginalHash.Item(strkey) = WinLogLevel
                    End If
                ElseIf strkey = "PurgeLogInterval" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("PurgeLogInterval", PurgeLogInterval, varValue) Then
                        m_OriginalHash.Item(strkey) = PurgeLogInterval
                    Else
                        ChangedValues &= MELRADEX_Msg(1697)
                        m_PurgeLogInterval = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PurgeLogInterval"))
                        m_OriginalHash.Item(strkey) = PurgeLogInterval
                    End If

                ElseIf strkey = "TraceJobs" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("FileSyncTrace", TraceJobs, varValue) Then
                        m_OriginalHash.Item(strkey) = TraceJobs
                    Else
                        ' Unlike the other branches, this one passes the current list to the
                        ' message call and replaces ChangedValues with the result instead of
                        ' appending to it.
                        ChangedValues = MELRADEX_Msg(2181, ChangedValues)
                        m_TraceJobs = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TraceJobs"))
                        m_OriginalHash.Item(strkey) = TraceJobs
                    End If

                ElseIf strkey = "TraceScheduler" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("SchedTrace", TraceScheduler, varValue) Then
                        m_OriginalHash.Item(strkey) = TraceScheduler
                    Else
                        ' Literal descriptions begin with a comma separator so they can follow
                        ' earlier entries.
                        ChangedValues &= ", Scheduler Service Trace"
                        m_TraceScheduler = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TraceScheduler"))
                        m_OriginalHash.Item(strkey) = TraceScheduler
                    End If

                ElseIf strkey = "TraceWrap" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("TraceWrap", TraceWrap, varValue) Then
                        m_OriginalHash.Item(strkey) = TraceWrap
                    Else
                        ChangedValues &= ", Wrap Trace"
                        m_TraceWrap = varValue
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TraceWrap"))
                        m_OriginalHash.Item(strkey) = TraceWrap
                    End If

                ElseIf strkey = "TraceFolder" Then
                    varValue = m_OriginalHash.Item(strkey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("TraceFolder", TraceFolder, varValue) Then
                        m_OriginalHash.Item(strkey) = TraceFolder
                    Else
                        ChangedValues &= ", Trace Output Folder"
                        ' CStr converts the Object original back to String for the folder field.
                        m_TraceFolder = CStr(varValue)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TraceFolder"))
                        m_OriginalHash.Item(strkey) = TraceFolder
                    End If
                End If
            Next
            ' Cleared after the loop, so saved and reverted properties both drop out and
            ' HasChanges becomes False; the LoggingHasChanges event below lets listeners see that.
            m_ChangedHash.Clear()
            ' The UI trace values are pushed and persisted whether or not they changed, and the
            ' originals are then updated to match.
            Globals.cSyncCommon.OptTraceUserInterface = TraceUserInterface
            Globals.cSyncCommon.OptUITraceFolder = UITraceFolder
            Globals.cSyncCommon.SyncOptionsSet()
            m_OriginalHash.Item("TraceUserInterface") = TraceUserInterface
            m_OriginalHash.Item("UITraceFolder") = UITraceFolder

            RaiseEvent LoggingHasChanges(Me)

            ' Any collected failure text makes the function return False; Exit Function still runs
            ' the Finally pop.
            If Not String.IsNullOrEmpty(ChangedValues) Then
                Exit Function
            End If
            RetVal = True
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
            ' The exception is reported, then rethrown to the caller, with the stack popped in
            ' Finally.
            Throw
        Finally
            Call cMELRADEX.MELRADEX_RoutinePop(MyStackLevel)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads the current value by reflection, so propname must match a public property name
    ''' exactly. A first change is always recorded, even if it equals the original. On a later
    ''' change, a value equal to the original removes the entry. Example: JobLogLevel loaded as 10
    ''' and set to 20 is added; set to 30, it is updated; set back to 10, it is removed and
    ''' HasChanges is raised again.
    ''' </summary>
    Private Sub OnPropertyChanged(propname As String)
        Dim objCurrentValue As Object

        objCurrentValue = Me.GetType().GetProperty(propname).GetValue(Me, Nothing)
        If Not m_ChangedHash.ContainsKey(propname) Then
            m_ChangedHash.Add(propname, objCurrentValue)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
            RaiseEvent LoggingHasChanges(Me)
        Else
            'If we changed the value of a changed property back to it's original value we need to remove that property from m_Changedhash
            If m_OriginalHash.Item(propname).Equals(objCurrentValue) Then
                m_ChangedHash.Remove(propname)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
                RaiseEvent LoggingHasChanges(Me)
            Else
                m_ChangedHash.Item(propname) = objCurrentValue
                RaiseEvent LoggingHasChanges(Me)
            End If
        End If
        ' The property's own notification is raised last, after any HasChanges notification.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
