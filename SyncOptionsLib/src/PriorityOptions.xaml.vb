' Backs a priority-settings editor: the constructor loads the PriorityDefinitions table and the
' DefaultPriorityId control value, and the properties expose both for binding. Scalar settings go
' through OnPropertyChanged. It compares each new value with the snapshot in m_OriginalHash and
' keeps the values that differ in m_ChangedHash. Table edits are picked up by the RowChanged and
' RowDeleted handlers. HasChanges merges both sources and IsValid rejects a missing default.
' SaveChanges writes the scalar settings and stamps edited rows. PrioritiesHasChanges is raised on
' each kind of edit so a host can refresh its save state.
Imports SyncDBLib.DBTables

Public Class PriorityOptions
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Variables, ect"

    Private Const ModuleName As String = "SchedulerOptions"

    ''' <summary>
    ''' Sentinel values written into the QoS columns; CreateDefaultPriortyDef uses QOS_NOT_SPECIFIED
    ''' for Latency, DelayVariation and MinPolicedSize.
    ''' </summary>
    Friend Const QOS_NOT_SPECIFIED As Integer = -1
    Friend Const POSITIVE_INFINITY_RATE As Integer = -2


    ''' <summary>
    ''' Codes for the ServiceType column; new definitions get SERVICETYPE_CONTROLLEDLOAD.
    ''' </summary>
    Friend Const SERVICETYPE_NOTRAFFIC As Short = 0
    Friend Const SERVICETYPE_BESTEFFORT As Short = 1
    Friend Const SERVICETYPE_CONTROLLEDLOAD As Short = 2
    Friend Const SERVICETYPE_GUARANTEED As Short = 3
    Friend Const SERVICETYPE_NETWORK_UNAVAILABLE As Short = 4
    Friend Const SERVICETYPE_GENERAL_INFORMATION As Short = 5
    Friend Const SERVICETYPE_NOCHANGE As Short = 6
    Friend Const SERVICETYPE_NONCONFORMING As Short = 9
    Friend Const SERVICETYPE_NETWORKCONTROL As Short = 10
    Friend Const SERVICETYPE_QUALITATIVE As Short = 13

    Friend Const SERVICE_NO_TRAFFIC_CONTROL As Integer = &H81000000
    Friend Const SERVICE_NO_QOS_SIGNALING As Integer = &H40000000     'valid on Whistler and later

    ''' <summary>
    ''' Scalar settings as last loaded or saved, keyed by property name; OnPropertyChanged needs an
    ''' entry here for every property it tracks.
    ''' </summary>
    Private m_OriginalHash As New Hashtable
    ''' <summary>
    ''' Scalar settings whose value currently differs from the snapshot; any entry makes HasChanges
    ''' true.
    ''' </summary>
    Private m_ChangedHash As New Hashtable

    ''' <summary>
    ''' Declared WithEvents so the RowChanged and RowDeleted handlers below attach when the field is
    ''' assigned.
    ''' </summary>
    Private WithEvents m_PriorityDefinitionsTable As PriorityDefinitionsDataTable

    Private m_SelectedPriorityDef As PriorityDefinitionsRow
    ''' <summary>
    ''' Zero means no default priority: it is the load fallback, the value a deleted default resets
    ''' to, and the value IsValid rejects.
    ''' </summary>
    Private m_DefaultPriorityID As Integer = 0

    Public Event PrioritiesHasChanges(ByVal sender As Object)

#End Region

#Region "Get table info"

    Public Sub New()

        'database must be open before reading table record
        Call cAdoNet.OpenDatabase("", False, True)
        'Get the default (0) fields.
        Me.m_DefaultPriorityID = cSyncCommon.SyncControlValueGet("DefaultPriorityId", Me.m_DefaultPriorityID, #12/30/1899#)

        ' The snapshot lets OnPropertyChanged spot a value set back to its original, and gives
        ' SaveChanges the value to compare against or roll back to.
        Me.m_OriginalHash.Add("DefaultPriorityId", Me.m_DefaultPriorityID)

        ' Freed before init so the adapter is rebuilt and the table is refilled from the database
        ' on each construction.
        cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.PriorityDefinitions)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True, False, "")
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions, False, 0)

        ' Assigned after the fill, so the row handlers attach only once loading is done.
        m_PriorityDefinitionsTable = cSyncDBAccess.Tables.PriorityDefinitions

    End Sub


#End Region

#Region "Properties"

    Public ReadOnly Property PriorityDefintions() As DataView
        Get
            Dim view As DataView
            ' A new view on each read, sorted by PriorityName; CurrentRows hides deleted rows and
            ' includes added ones.
            view = New DataView(Me.m_PriorityDefinitionsTable, "", "PriorityName", DataViewRowState.CurrentRows)
            Return view
        End Get

    End Property

    Public WriteOnly Property SelectedPriorityDef() As DataRowView
        Set(ByVal value As DataRowView)
            ' Only a non-null selection is announced; clearing it raises no PropertyChanged.
            If Not value Is Nothing Then
                Me.m_SelectedPriorityDef = DirectCast(value.Row, PriorityDefinitionsRow)
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SelectedPriorityDef"))
            Else
                Me.m_SelectedPriorityDef = Nothing
            End If

        End Set
    End Property

    Public Property DefaultPriorityId() As Integer
        Get
            Return Me.m_DefaultPriorityID
        End Get
        Set(ByVal value As Integer)
            ' Routed through OnPropertyChanged even when the value is unchanged, because that call
            ' records or clears the pending change.
            Me.m_DefaultPriorityID = value
            OnPropertyChanged("DefaultPriorityId")
        End Set
    End Property

    Public ReadOnly Property HasChanges() As Boolean
        Get
            Dim retval As Boolean = False

            ' Count is converted to Boolean, so any pending scalar setting counts as a change.
            If Me.m_ChangedHash.Count Then
                retval = True
            Else
                ' This checks the whole cSyncDBAccess.Tables set, not only PriorityDefinitions,
                ' and re-verifies the selected row before answering true.
                If cSyncDBAccess.Tables.HasChanges Then
                    If Not Me.m_SelectedPriorityDef Is Nothing Then
                        MELRADEXDBLib4.MELRADEXAdoNet.VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.PriorityDefinitions, Me.m_SelectedPriorityDef)
                    End If

                    retval = True
                End If
            End If

            Return retval
        End Get
    End Property

    ''' <summary>
    ''' SaveChanges fills this with a message for each setting that could not be written; it stays
    ''' empty after a fully successful save.
    ''' </summary>
    Public Property ChangedValues As String

#End Region

#Region "Functions"

    Public Function IsValid() As Boolean
        Dim procName As Integer
        Dim retval As Boolean = False

        Try
            procName = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".IsValid", -2)

            ' 0 means no default was chosen or the chosen one was deleted, so the user is alerted
            ' and validation fails.
            If Me.DefaultPriorityId = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(MELRADEXMSG_E.IDS_SCHED_NO_DEFAULT_PRIORITY), Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
            Else
                retval = True
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            ' Popping in Finally keeps the routine stack balanced even when an exception is
            ' caught.
            cMELRADEX.MELRADEX_RoutinePop(procName)
        End Try

        Return retval
    End Function

    Public Function SaveChanges() As Boolean

        Dim procName As Integer
        Dim retval As Boolean = False

        Try
            procName = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveChanges", -2)

            Me.ChangedValues = ""

            'These are controls that are not necessary Identifier base tables
            For Each key As String In Me.m_ChangedHash.Keys
                ' Only DefaultPriorityId has a save path; any other tracked key is skipped and
                ' then cleared with the rest.
                Select Case key
                    Case "DefaultPriorityId"
                        Dim original As Object = Me.m_OriginalHash.Item(key)
                        ' On success the snapshot moves to the saved value, so later edits are
                        ' compared with what is stored.
                        If cSyncCommon.SyncControlValueSetObj("DefaultPriorityId", DefaultPriorityId, original, "") Then
                            Me.m_OriginalHash.Item(key) = DefaultPriorityId
                        Else
                            ' On failure the message is kept for the return value and the property
                            ' is rolled back to the snapshot. PropertyChanged is raised directly
                            ' so the rollback is not recorded as a new edit.
                            Me.ChangedValues &= MELRADEX_Msg(MELRADEXMSG_E.IDS_SCHED_NUM_TASKS_CHECKED_FAILED)
                            Me.m_DefaultPriorityID = CType(original, Integer)
                            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DefaultPriorityId"))
                            Me.m_OriginalHash.Item(key) = DefaultPriorityId
                        End If

                End Select
            Next

            ' Cleared after the loop because every entry has been saved or rolled back; removing
            ' keys inside the loop would break the enumeration.
            Me.m_ChangedHash.Clear()

            'Check the user info on rows
            Dim view As New DataView(Me.m_PriorityDefinitionsTable, Nothing, Nothing, DataViewRowState.ModifiedCurrent)
            ' ModifiedCurrent picks only edited existing rows; added rows already carry the stamp
            ' set in CreateDefaultPriortyDef.
            If view.Count Then
                ' The handler is detached while stamping so these writes do not each trigger row
                ' verification and a PrioritiesHasChanges event.
                RemoveHandler Me.m_PriorityDefinitionsTable.RowChanged, AddressOf m_PriorityDefinitionsTable_RowChanged
                For Each row As DataRowView In view
                    row.Item("AlterUser") = Environment.UserDomainName & "\" & Environment.UserName
                    row.Item("AlterDate") = DateTime.UtcNow
                Next
                AddHandler Me.m_PriorityDefinitionsTable.RowChanged, AddressOf m_PriorityDefinitionsTable_RowChanged
            End If

            RaiseEvent PrioritiesHasChanges(Me)

            ' True only when no setting failed and no exception was caught.
            If String.IsNullOrEmpty(Me.ChangedValues) Then
                retval = True
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(procName)
        End Try

        Return retval

    End Function


#End Region

#Region "Notify changes"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
        Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propname As String)
        ' Reads the current value by reflection, so propname must be the exact name of a public
        ' property.
        Dim propval As Object = Me.[GetType]().GetProperty(propname).GetValue(Me, Nothing)

        ' A first change is recorded without comparing to the snapshot. Example: original 3, set
        ' to 5 adds 5 and notifies HasChanges; set to 7 replaces it; set back to 3 removes the
        ' entry and notifies HasChanges again.
        If Not Me.m_ChangedHash.ContainsKey(propname) Then
            Me.m_ChangedHash.Add(propname, propval)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HasChanges"))
            RaiseEvent PrioritiesHasChanges(Me)
        Else
            ' Boxed Integers compare by value here; a property with no m_OriginalHash entry would
            ' fail at this line.
            If Me.m_OriginalHash.Item(propname).Equals(propval) Then
                Me.m_ChangedHash.Remove(propname)
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HasChanges"))
                RaiseEvent PrioritiesHasChanges(Me)
            Else
                Me.m_ChangedHash.Item(propname) = propval
                RaiseEvent PrioritiesHasChanges(Me)
            End If
        End If

        ' The property itself is always announced last, after the change bookkeeping.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))

    End Sub

    Private Sub m_PriorityDefinitionsTable_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles m_PriorityDefinitionsTable.RowChanged
        ' Every row edit, including a row added by CreateDefaultPriortyDef, is verified and
        ' reported to the host.
        cAdoNet.VerifyRowChanged(cSyncDBAccess.Tables.PriorityDefinitions, e.Row)
        RaiseEvent PrioritiesHasChanges(Me)
    End Sub

    Private Sub m_PriorityDefinitionsTable_RowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles m_PriorityDefinitionsTable.RowDeleted
        ' A deleted row's current version is gone, so the id is read from its Original version;
        ' rows without one, added and never saved, are not compared. Resetting through the
        ' property marks the default as changed and makes IsValid fail.
        If e.Row.HasVersion(DataRowVersion.Original) AndAlso CInt(DirectCast(e.Row, PriorityDefinitionsRow).Item("PriorityId", DataRowVersion.Original)) = Me.DefaultPriorityId Then
            Me.DefaultPriorityId = 0
        End If
        RaiseEvent PrioritiesHasChanges(Me)
    End Sub


    Public Function CreateDefaultPriortyDef() As PriorityDefinitionsRow

        Dim newPriorityDefRow As PriorityDefinitionsRow = Nothing

        Try
            newPriorityDefRow = cSyncDBAccess.Tables.PriorityDefinitions.NewPriorityDefinitionsRow()

            With newPriorityDefRow
                Dim nextID As Integer
                Dim findrow As PriorityDefinitionsRow = Nothing
                Do
                    ' Takes the next control number and repeats until no loaded row uses it, so a
                    ' collision only costs extra increments and a log line.
                    nextID = cSyncDBAccess.ControlNumIncrement("PriorityId", 1, False, 0, 0)
                    findrow = cSyncDBAccess.Tables.PriorityDefinitions.FindByPriorityId(nextID)
                    If Not findrow Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Priority Definition with id {0} already exists.  Will get different id", nextID), True, True)
                        End If
                    Else
                        .PriorityId = nextID
                    End If
                Loop While Not findrow Is Nothing

                ' The name is the message prefix followed by the id, so id 7 gives the prefix plus
                ' "7".
                .PriorityName = MELRADEX_Msg(MELRADEXMSG_E.IDS_SCHED_NEW_PRIORITY_NAME_PREFIX) & .PriorityId.ToString
                .EventDelay = 5D
                .Flags = 0
                .AlterDate = DateTime.UtcNow
                .AlterUser = Environment.UserDomainName & "\" & Environment.UserName

                .MaxNetLoad = 100
                .NumThreads = 0
                .TaskPriority = 2
                .UseQOS = False
                .TokenRate = 0
                .TokenBucketSize = 0
                .PeakBandwidth = 0
                .Latency = QOS_NOT_SPECIFIED
                .DelayVariation = QOS_NOT_SPECIFIED
                .ServiceType = SERVICETYPE_CONTROLLEDLOAD
                .MaxSduSize = 0
                .MinPolicedSize = QOS_NOT_SPECIFIED
            End With


            ' Adding the row fires RowChanged, so PrioritiesHasChanges is raised by the handler
            ' and again below.
            cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(newPriorityDefRow)

            RaiseEvent PrioritiesHasChanges(Me)

        Catch ex As Exception
            ' Errors are only reported: the caller gets Nothing if the row could not be created,
            ' otherwise a row that may not have been added to the table.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

        Return newPriorityDefRow

    End Function

#End Region

End Class
