' Wraps one archive rule row and the interval rows that belong to it, giving the UI bindable
' properties with change notifications. The Friend constructor loads the intervals for the rule,
' ordered by IntervalEnd. The public constructor adds a new rule row to the shared table. Edits,
' deletes and saves then go through the intervals and the rule row, and WriteArchiveRule and
' DeleteRule hold LockTables while they touch the tables. Changes to single intervals and to the
' interval collection are passed on through ArchiveRuleIntervalChanged and a PropertyChanged for
' "Intervals".
Imports System.Text
Imports MELRADEXDBLib4.MELRADEXAdoNet

Imports SyncDBLib.DBTables
Imports SyncDBLib.DBTables.ArchiveRulesRow
Imports SyncDBLib.DBTables.ArchiveRuleIntervalsRow
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib

Public Class ArchiveRuleItem
    Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    Private Const ModuleName As String = "ArchiveRuleItem"
    ''' <summary>
    ''' Declared WithEvents so that m_Intervals_CollectionChanged receives each add, remove, replace
    ''' and clear on the list.
    ''' </summary>
    Private WithEvents m_Intervals As New ObjectModel.ObservableCollection(Of ArchiveRuleInterval)
    Public ReadOnly Property Intervals As ObjectModel.ObservableCollection(Of ArchiveRuleInterval)
        Get
            Return m_Intervals
        End Get
    End Property

    Private m_ArchiveRuleRow As ArchiveRulesRow
    ''' <summary>
    ''' True when the backing row has pending edits. A missing or Deleted row counts as unchanged.
    ''' For a row that is not Unchanged, VerifyRowChanged runs first, and RowState is read again
    ''' afterwards, so the result reflects whatever state that call leaves.
    ''' </summary>
    Public ReadOnly Property ClassChanged As Boolean
        Get
            If m_ArchiveRuleRow Is Nothing OrElse m_ArchiveRuleRow.RowState = DataRowState.Deleted Then
                ClassChanged = False
            Else
                If m_ArchiveRuleRow.RowState <> DataRowState.Unchanged Then
                    Call VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.ArchiveRules, m_ArchiveRuleRow)
                End If
                ClassChanged = m_ArchiveRuleRow.RowState <> DataRowState.Unchanged
            End If
        End Get
    End Property

#Region "Rules"

    ''' <summary>
    ''' Loads an existing rule. Errors are reported through DebugNotify and not rethrown, so an item
    ''' whose interval query fails can end up with only some intervals, or none.
    ''' </summary>
    Friend Sub New(ByVal RuleRow As ArchiveRulesRow)
        Dim PushCount As Integer
        Try
            ' MELRADEX_RoutinePush returns a count that the Finally block passes to
            ' MELRADEX_RoutinePop, so the pop happens on every exit path.
            PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.LoadRule", -2)

            m_ArchiveRuleRow = RuleRow

            ' read in the view that has the details about each interval selected
            Dim myIntervalsRows As ArchiveRuleIntervalsRow() = CType(cSyncDBAccess.Tables.ArchiveRuleIntervals.Select(String.Format("ArchiveRuleId={0}", m_ArchiveRuleRow.ArchiveRuleId), "IntervalEnd"), ArchiveRuleIntervalsRow())

            ' Each interval is hooked to RuleInterval_PropertyChanged so that its edits reach
            ' listeners on this item. Every removal path in this class unhooks the handler again
            ' before it disposes the interval.
            For I As Integer = 0 To myIntervalsRows.Length - 1
                Dim ruleInterval As New ArchiveRuleInterval(myIntervalsRows(I))
                AddHandler ruleInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged
                m_Intervals.Add(ruleInterval)
            Next

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), True, True)
            End If

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>
    ''' "InternalValue"
    ''' </summary>
    Public ReadOnly Property ArchiveRuleId As Integer
        Get
            Return m_ArchiveRuleRow.ArchiveRuleId
        End Get
    End Property

    ''' <summary>
    ''' "NumberOfVersionsToKeep"
    ''' </summary>
    Public Property RecentVersions As Integer
        Get
            Return m_ArchiveRuleRow.RecentVersions
        End Get
        Set(value As Integer)
            If m_ArchiveRuleRow.RecentVersions <> value Then
                m_ArchiveRuleRow.RecentVersions = value
                OnPropertyChanged("RecentVersions")
                OnPropertyChanged("ClassChanged")
            End If
        End Set
    End Property

    Public ReadOnly Property NumIntervals As Integer
        Get
            Return m_Intervals.Count
        End Get
    End Property

    ''' <summary>
    ''' The index is one-based: Interval(1) returns m_Intervals(0), and Interval(0) is out of range.
    ''' </summary>
    Default Public ReadOnly Property Interval(ByVal Index As Integer) As ArchiveRuleInterval
        Get
            Return m_Intervals(Index - 1)
        End Get
    End Property

    ''' <summary>
    ''' "ArchiveRuleName"
    ''' </summary>
    Public Property ArchiveRuleName As String
        Get
            Return m_ArchiveRuleRow.ArchiveRuleName
        End Get
        Set(value As String)
            If m_ArchiveRuleRow.ArchiveRuleName <> value Then
                m_ArchiveRuleRow.ArchiveRuleName = value
                OnPropertyChanged("ArchiveRuleName")
                OnPropertyChanged("ClassChanged")
            End If
        End Set
    End Property


    ''' <summary>
    ''' "ArchiveRetentionSeconds"
    ''' </summary>
    Public ReadOnly Property ArchiveRetention As Double
        Get
            Return m_ArchiveRuleRow.ArchiveRetention
        End Get
    End Property


    ''' <summary>
    ''' Days As Integer
    ''' </summary>
    Public Property ArchiveRetentionDays As Integer
        Get
            ' The row stores seconds. The division is converted with CInt, which rounds to the
            ' nearest integer and sends halves to the even value, so a stored value of 2.5 ×
            ' SecondsPerDay reads back as 2 days.
            Return CInt(m_ArchiveRuleRow.ArchiveRetention / cSyncCommon.SecondsPerDay)
        End Get
        Set(value As Integer)
            Dim NewSeconds As Double

            ' Setting 7 stores 7 × SecondsPerDay seconds. An event is raised only when that
            ' product differs from the stored value.
            NewSeconds = value * cSyncCommon.SecondsPerDay
            If m_ArchiveRuleRow.ArchiveRetention <> NewSeconds Then
                m_ArchiveRuleRow.ArchiveRetention = NewSeconds
                OnPropertyChanged("ArchiveRetentionDays")
                OnPropertyChanged("ClassChanged")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Restores the row's original values. Failures are attached to the exception and rethrown.
    ''' </summary>
    Friend Sub CancelChanges()
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.CancelChanges", -2)

            ' Under standard DataRow rules, RejectChanges detaches a row that was only Added, and
            ' turns a Deleted row that was saved before back to Unchanged.
            m_ArchiveRuleRow.RejectChanges()

            ' Notifications are skipped for a Deleted or Detached row, because listeners
            ' re-reading these properties could not get values from such a row.
            If m_ArchiveRuleRow.RowState <> DataRowState.Deleted AndAlso m_ArchiveRuleRow.RowState <> DataRowState.Detached Then
                OnPropertyChanged("ArchiveRuleName")
                OnPropertyChanged("RecentVersions")
                OnPropertyChanged("ArchiveRetentionDays")
                OnPropertyChanged("ClassChanged")
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every interval and then the rule itself, while holding the LockTables mutex. After
    ''' this call m_ArchiveRuleRow is Nothing, except in the Detached case, and every property that
    ''' reads the row would throw.
    ''' </summary>
    Friend Sub DeleteRule()
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.DeleteRule", -2)
            cSyncCommon.LockTables.WaitOne()

            ' The loop runs backwards so that RemoveAt(I) never shifts an index that is still to
            ' be visited.
            For I As Integer = m_Intervals.Count - 1 To 0 Step -1
                Dim myInterval As ArchiveRuleInterval = m_Intervals(I)
                myInterval.DeleteInterval()
                RemoveHandler myInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged
                m_Intervals.RemoveAt(I)
                myInterval.Dispose()
            Next I

            If m_ArchiveRuleRow.RowState = DataRowState.Detached Then
                ' this one has already been deleted from the root table
            ElseIf m_ArchiveRuleRow.RowState = DataRowState.Added Then
                cSyncDBAccess.Tables.ArchiveRules.Rows.Remove(m_ArchiveRuleRow)
                m_ArchiveRuleRow = Nothing
            Else
                ' A stored row is marked Deleted and the adapter update is issued at once, so the
                ' delete reaches the database within this call.
                m_ArchiveRuleRow.Delete()
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
                m_ArchiveRuleRow = Nothing
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Delete one interval 
    ''' </summary>
    ''' <param name="Key">"Key" of interval to delete</param>
    ''' <remarks>Called by ArchiveRuleForm when deleting single interval.</remarks>
    Friend Sub DeleteInterval(ByVal Key As String)
        Dim PushCount As Integer
        Dim ruleInterval As ArchiveRuleInterval
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.DeleteInterval", -2)
            ruleInterval = GetIntervalByKey(Key)
            If ruleInterval IsNot Nothing Then
                ruleInterval.DeleteInterval()
                RemoveHandler ruleInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged
                m_Intervals.Remove(ruleInterval)
                ruleInterval.Dispose()
                OnPropertyChanged("Intervals")
            End If
        Catch ex As Exception
            Call MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            Call cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>
    ''' Linear search that returns the first interval whose Key equals the argument, or Nothing.
    ''' </summary>
    Private Function GetIntervalByKey(ByVal Key As String) As ArchiveRuleInterval
        Dim Retval As ArchiveRuleInterval = Nothing
        For Each i As ArchiveRuleInterval In m_Intervals
            If i.Key = Key Then
                Retval = i
                Exit For
            End If
        Next
        Return Retval
    End Function
#End Region

#Region "Interval"
    ''' <summary>
    ''' Saves all intervals and then the rule row under the LockTables mutex. Returns False if any
    ''' interval write fails or an exception occurs, and True otherwise.
    ''' </summary>
    Friend Function WriteArchiveRule() As Boolean
        Dim PushCount As Integer
        Dim I As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.WriteArchiveRule", -2)

            cSyncCommon.LockTables.WaitOne()
            WriteArchiveRule = True

            ' A failed interval write sets the result to False but does not stop the loop, so
            ' every remaining interval is still written.
            For I = NumIntervals - 1 To 0 Step -1
                If m_Intervals(I).WriteArchiveRulesInterval() = False Then WriteArchiveRule = False
            Next

            Call VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.ArchiveRules, m_ArchiveRuleRow)
            ' when deleting the last interval for a rule, the record will have already been deleted from the master
            ' table by the SyncQManager. A row taken out of its table keeps none of its values, so a Detached row
            ' has nothing left to write and is not added back.
            If m_ArchiveRuleRow.RowState <> DataRowState.Unchanged AndAlso m_ArchiveRuleRow.RowState <> DataRowState.Detached Then
                ' The audit fields are stamped only on rows that still exist. A Deleted row's
                ' current values cannot be set, so it goes straight to the adapter.
                If m_ArchiveRuleRow.RowState <> DataRowState.Deleted Then
                    m_ArchiveRuleRow.AlterDate = Date.UtcNow
                    m_ArchiveRuleRow.AlterUser = String.Concat(Environment.UserDomainName, "\", Environment.UserName)
                End If
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
            End If

            OnPropertyChanged("ClassChanged")

        Catch ex As Exception
            WriteArchiveRule = False
            cSyncCommon.DebugNotify(ex, MELRADEX_Msg(2315, ArchiveRuleName, I.ToString), MsgBoxStyle.Exclamation)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Function

    ' called from the UI class
    Public Sub New(ByVal NewRuleId As Integer, ByVal NewArchiveRuleName As String, ByVal NewRecentVersions As Integer)

        m_ArchiveRuleRow = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()

        With m_ArchiveRuleRow
            ' This is assigned to the stored seconds field directly, without multiplying by
            ' SecondsPerDay.
            .ArchiveRetention = 30
            .ArchiveRuleId = NewRuleId
            .ArchiveRuleName = NewArchiveRuleName
            .Flags = 0
            .AlterDate = Date.UtcNow
            .AlterUser = String.Concat(Environment.UserDomainName, "\", Environment.UserName)
            .RecentVersions = NewRecentVersions
        End With
        cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(m_ArchiveRuleRow)
    End Sub

    ''' <summary>
    ''' Appends an interval that ends one period after the current latest interval and reuses that
    ''' interval's flags.
    ''' </summary>
    Public Function NewRuleInterval() As ArchiveRuleInterval
        Dim PushCount As Integer
        Dim EndLimit As Double
        Dim IntervalFlags As SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags

        PushCount = cMELRADEX.MELRADEX_RoutinePush("ArchiveRuleItem.NewRuleInterval", -2)
        EndLimit = 0
        IntervalFlags = SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags.PER_MONTH
        ' The comparison is strict, so when two intervals share the greatest IntervalEnd, the
        ' first one in list order supplies the flags. With no intervals, or none ending above 0,
        ' the defaults stay at 0 and PER_MONTH.
        For Each RuleInterval As ArchiveRuleInterval In m_Intervals
            If RuleInterval.IntervalEnd > EndLimit Then
                EndLimit = RuleInterval.IntervalEnd
                IntervalFlags = CType(RuleInterval.Flags, SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags)
            End If
        Next

        ' Worked example: with no intervals the result is 30 × SecondsPerDay. If the latest
        ' interval ends at 7 × SecondsPerDay with PER_DAY, the result is 8 × SecondsPerDay. A
        ' flags value that matches no case, such as a combination of flags, adds one day.
        Select Case IntervalFlags
            Case SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags.PER_DAY
                EndLimit += SyncCommonLib.SyncCommon.SecondsPerDay
            Case SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags.PER_WEEK
                EndLimit += SyncCommonLib.SyncCommon.SecondsPerDay * 7
            Case SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags.PER_MONTH
                EndLimit += SyncCommonLib.SyncCommon.SecondsPerDay * 30
            Case SyncCommonLib.SyncCommon.ArchiveRuleIntervalsFlags.PER_YEAR
                ' not going to be leap year aware. Just add 365 days.
                EndLimit += SyncCommonLib.SyncCommon.SecondsPerDay * 365
            Case Else
                EndLimit += SyncCommonLib.SyncCommon.SecondsPerDay
        End Select

        Dim newRow As ArchiveRuleIntervalsRow
        newRow = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
        newRow.ArchiveRuleId = m_ArchiveRuleRow.ArchiveRuleId
        With newRow
            ' The interval id is a fresh GUID string, so repeated calls never produce the same id.
            .ArchiveRuleIntervalId = Guid.NewGuid.ToString()
            .Flags = CInt(IntervalFlags)
            .IntervalEnd = EndLimit
            .AlterDate = Date.UtcNow
            .AlterUser = String.Concat(Environment.UserDomainName, "\", Environment.UserName)
            .MaxVersions = 3
        End With

        ' Like the rule row, the interval row stays in the Added state until it is written.
        cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(newRow)
        NewRuleInterval = New ArchiveRuleInterval(newRow)
        AddHandler NewRuleInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged
        m_Intervals.Add(NewRuleInterval)
        OnPropertyChanged("Intervals")

        cMELRADEX.MELRADEX_RoutinePop(PushCount)
        Return NewRuleInterval
    End Function
#End Region

#Region "IDisposable"
    ''' <summary>
    ''' Passes False, meaning "not from finalization", so the interval cleanup branch runs.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With True, only a log message is written. With False, each interval is unhooked and disposed
    ''' and the list is emptied. The rule row itself is left untouched.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        If FromFinalize Then
            If IsMELRADEXCommonInitialized Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ArchiveRuleItem.Finalize called", True, True)
            End If
        Else
            Try
                Dim I As Integer
                For I = 0 To NumIntervals - 1
                    RemoveHandler m_Intervals.Item(I).PropertyChanged, AddressOf RuleInterval_PropertyChanged
                    m_Intervals.Item(I).Dispose()
                    ' Replacing an item raises CollectionChanged, so listeners get one
                    ' ArchiveRuleIntervalChanged per interval during disposal, and another one on
                    ' Clear.
                    m_Intervals.Item(I) = Nothing
                Next
                m_Intervals.Clear()
            Catch ex As Exception
                cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds a multi-line dump of the rule and each non-null interval. The loading constructor
    ''' writes it to the log when logging is active.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        sb.Append("ArchiveRuleItem ")
        sb.AppendFormat("ArchiveRuleId={0}", m_ArchiveRuleRow.ArchiveRuleId)
        sb.AppendFormat(", ArchiveRuleName={0}", m_ArchiveRuleRow.ArchiveRuleName)
        sb.AppendFormat(", Flags={0}", m_ArchiveRuleRow.Flags)
        sb.Append(vbNewLine)

        sb.AppendFormat("RecentVersions={0}", m_ArchiveRuleRow.RecentVersions)
        sb.AppendFormat(", AlterDate={0}", m_ArchiveRuleRow.AlterDate)
        sb.AppendFormat(", AlterUser={0}", m_ArchiveRuleRow.AlterUser)
        sb.Append(vbNewLine)
        For Each ruleInterval As ArchiveRuleInterval In m_Intervals
            If ruleInterval IsNot Nothing Then
                sb.Append(vbNewLine)
                sb.Append(ruleInterval.ToString())
                sb.Append(vbNewLine)
            End If
        Next
        Return sb.ToString()
    End Function

#Region "INotifyPropertyChanged interface"
    ''' <summary>
    ''' Raised both for this item's own properties and as "Intervals" whenever any interval changes.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Call into the WPF GUI layer to cause property changed notifications.
    ''' </summary>
    ''' <param name="name">The name of the field that changed</param>
    Private Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub


    Public Event ArchiveRuleIntervalChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    ''' <summary>
    ''' Forwards the interval's event with the interval as sender, then reports "Intervals" so that
    ''' bindings on the collection refresh.
    ''' </summary>
    Private Sub RuleInterval_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ArchiveRuleIntervalChanged(sender, e)
        OnPropertyChanged("Intervals")
    End Sub

    Private Sub m_Intervals_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles m_Intervals.CollectionChanged
        ' Nothing is passed as the event arguments here, so ArchiveRuleIntervalChanged handlers
        ' must accept a null e; only the sender, the collection, is supplied.
        RaiseEvent ArchiveRuleIntervalChanged(sender, Nothing)
    End Sub
#End Region

End Class
