' Wraps one archive rule interval row so a bound UI can view and edit it: the retention span is
' stored as seconds in IntervalEnd, and Flags picks whether it is shown and edited as days, weeks,
' months or years. Edits go straight into the row and raise PropertyChanged for every property
' they affect. Writes and deletes push the whole ArchiveRuleIntervals table through
' cSyncDBAccess.DataAdapterUpdate while holding the cSyncCommon.LockTables mutex. Spans are capped
' at 50 years; when the count is read or set past the cap, IntervalEnd is cut to it and the unit
' becomes years.
Imports System.ComponentModel
Imports System.Text
Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports DorleTra.MELRADEXMsgManager4
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib
Imports SyncDBLib.DBTables

Public Class ArchiveRuleInterval
	Implements IDisposable
	Implements INotifyPropertyChanged

#Region "Class variables"
	Private Const ModuleName As String = "ArchiveRuleInterval"

	' -------------------------------------------------------------------
	'	ArchiveRuleInterval class variables
	' -------------------------------------------------------------------
	Private _IntervalUnitList As List(Of IntervalUnit)

	''' <summary>
	''' The only state the properties read and write; it is set to Nothing by DeleteInterval, and
	''' after that the instance must not be used.
	''' </summary>
	Private m_RuleIntervalRow As ArchiveRuleIntervalsRow

#End Region

	''' <summary>
	''' Deleted or missing rows count as unchanged. RowState is read again after VerifyRowChanged so
	''' that any state change made by that call shows in the result.
	''' </summary>
	Public ReadOnly Property ClassChanged As Boolean
		Get
			If m_RuleIntervalRow Is Nothing OrElse m_RuleIntervalRow.RowState = DataRowState.Deleted Then Return False
			If m_RuleIntervalRow.RowState <> DataRowState.Unchanged Then
				VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.ArchiveRuleIntervals, m_RuleIntervalRow)
			End If
			Return m_RuleIntervalRow.RowState <> DataRowState.Unchanged
		End Get
	End Property

	Public ReadOnly Property Key As String
		Get
			Return m_RuleIntervalRow.ArchiveRuleIntervalId
		End Get
	End Property

#Region "Construct / Dispose"
	' -------------------------------------------------------------------
	'	ArchiveRuleInterval.new
	' -------------------------------------------------------------------
	Friend Sub New(ByVal RuleIntervalRow As ArchiveRuleIntervalsRow)
		Const Routine As String = "ArchiveRuleInterval.New"
		Dim Indent As Integer
		Try
			Indent = cMELRADEX.MELRADEX_RoutinePush(Routine)

			' avoid locking issues because immediate writen the ArchiveIntervals and Vaults sometimes are added to the table.
			cSyncCommon.LockTables.WaitOne()

			m_RuleIntervalRow = RuleIntervalRow

			' Reading the count applies the 50-year cap. For example, 2000000000 stored seconds
			' become 1576800000 with the years flag, which leaves the row Modified, so it is saved
			' at once.
			Dim X As Integer = IntervalEndNumGroups
			If m_RuleIntervalRow.RowState = DataRowState.Modified Then cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)

		Catch ex As Exception
			cSyncCommon.DebugNotify(ex)

		Finally
			cMELRADEX.MELRADEX_RoutinePop(Indent)
			' Released here in every case, because the Finally runs whether construction succeeds
			' or fails.
			cSyncCommon.LockTables.ReleaseMutex()
		End Try

	End Sub

	''' <summary>
	''' Only logs, and only when reached from finalization with logging set up; the public Dispose
	''' passes False and then suppresses finalization.
	''' </summary>
	Protected Overridable Sub Dispose(FromFinalize As Boolean)
		If FromFinalize AndAlso IsMELRADEXCommonInitialized Then
			cMELRADEX.cMELRADEXLog.InsertMsg("ArchiveRuleInterval.Finalize called", True, True)
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(False)
		GC.SuppressFinalize(Me)
	End Sub

	Friend Sub CancelChanges()
		Const Routine As String = "ArchiveRuleInterval.CancelChanges"
		Dim Indent As Integer

		Try
			Indent = cMELRADEX.MELRADEX_RoutinePush(Routine)

			' RejectChanges restores the original values; an Added row becomes Detached instead.
			' Notifications are raised only when the row still has values to read.
			m_RuleIntervalRow.RejectChanges()
			If m_RuleIntervalRow.RowState <> DataRowState.Deleted AndAlso m_RuleIntervalRow.RowState <> DataRowState.Detached Then
				OnPropertyChanged("IntervalEndNumGroups")
				OnPropertyChanged("IntervalGroupType")
				OnPropertyChanged("MaxVersions")
				OnPropertyChanged("DisplayText")
				OnPropertyChanged("ClassChanged")
			End If

		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex)
			Throw

		Finally
			cMELRADEX.MELRADEX_RoutinePop(Indent)
		End Try

	End Sub

	Friend Sub DeleteInterval()
		Const Routine As String = "ArchiveRuleInterval.DeleteInterval"
		Dim Indent As Integer

		Try
			Indent = cMELRADEX.MELRADEX_RoutinePush(Routine)

			cSyncCommon.LockTables.WaitOne()
			' A Detached row is in no table, so there is nothing to remove; the Finally still
			' releases the mutex.
			If m_RuleIntervalRow.RowState = DataRowState.Detached Then
				Exit Sub
			ElseIf m_RuleIntervalRow.RowState = DataRowState.Added Then
				cSyncDBAccess.Tables.ArchiveRuleIntervals.Rows.Remove(m_RuleIntervalRow)
				m_RuleIntervalRow = Nothing
			Else
				' Delete only marks the row, and the adapter update then sends the delete to the
				' database.
				m_RuleIntervalRow.Delete()

				cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
				m_RuleIntervalRow = Nothing
			End If

		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex)
			Throw

		Finally
			cMELRADEX.MELRADEX_RoutinePop(Indent)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try

	End Sub
#End Region

	''' <summary>
	''' Returns False instead of throwing when anything fails, because exceptions are passed to
	''' DebugNotify and swallowed.
	''' </summary>
	Friend Function WriteArchiveRulesInterval() As Boolean
		Const Routine As String = "ArchiveRuleInterval.WriteArchiveRulesInterval"
		Dim Indent As Integer
		Dim Success As Boolean = False

		Try
			Indent = cMELRADEX.MELRADEX_RoutinePush(Routine)
			cSyncCommon.LockTables.WaitOne()

			Dim RuleIntervalRow As ArchiveRuleIntervalsRow = m_RuleIntervalRow
			If RuleIntervalRow.RowState <> DataRowState.Unchanged Then
				VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.ArchiveRuleIntervals, m_RuleIntervalRow)
			End If

			' Only rows with pending changes are stamped, using UTC time and the user as
			' domain\name. Deleted rows are skipped because their fields can no longer be written.
			If RuleIntervalRow.RowState <> DataRowState.Unchanged AndAlso RuleIntervalRow.RowState <> DataRowState.Deleted Then
				RuleIntervalRow.AlterDate = DateTime.UtcNow
				RuleIntervalRow.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
			End If
			' A new row that was never attached is added to the table first, so the update below
			' inserts it.
			If RuleIntervalRow.RowState = DataRowState.Detached Then
				cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(m_RuleIntervalRow)
			End If
			RuleIntervalRow = Nothing

			cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
			Success = True
			OnPropertyChanged("ClassChanged")


		Catch Ex As Exception
			cSyncCommon.DebugNotify(Ex)

		Finally
			cMELRADEX.MELRADEX_RoutinePop(Indent)
			cSyncCommon.LockTables.ReleaseMutex()
		End Try

		Return Success

	End Function

	''' <summary>
	''' Pairs a display label with the single unit flag that it selects, for use in a picker.
	''' ToString returns the label.
	''' </summary>
	Public Class IntervalUnit
		Public ReadOnly Property IntervalUnitName As String
		Public ReadOnly Property IntervalFlags As ArchiveRuleIntervalsFlags

		Public Overrides Function ToString() As String
			Return IntervalUnitName
		End Function

		Public Sub New(UnitName As String, Flags As ArchiveRuleIntervalsFlags)
			_IntervalUnitName = UnitName
			_IntervalFlags = Flags
		End Sub
	End Class

	''' <summary>
	''' The setter ignores its value, so the list cannot be replaced.
	''' </summary>
	Public Property IntervalUnitList As List(Of IntervalUnit)
		Get
			If _IntervalUnitList Is Nothing Then

				_IntervalUnitList = New List(Of IntervalUnit)()
				With _IntervalUnitList
					.Add(New IntervalUnit("Days", ArchiveRuleIntervalsFlags.IntervalDays))
					.Add(New IntervalUnit(MELRADEX_Msg(2429), ArchiveRuleIntervalsFlags.IntervalWeeks))
					.Add(New IntervalUnit("Months", ArchiveRuleIntervalsFlags.IntervalMonths))
					.Add(New IntervalUnit(MELRADEX_Msg(2411), ArchiveRuleIntervalsFlags.IntervalYears))
				End With

			End If
			Return _IntervalUnitList
		End Get
		Set
			' Do nothing.
		End Set
	End Property


	''' <summary>
	''' A week is 7 × 86400 seconds, a month is fixed at 30 days and a year at 365 days; the 50-year
	''' cap is 50 × 31536000.
	''' </summary>
	Friend Const Seconds1Week As Double = 604800
	Friend Const Seconds1Month As Double = 2592000
	Friend Const Seconds1Year As Double = 31536000
	Private Const Seconds50Years As Double = 1576800000

	Public Property IntervalEnd As Double
		Get
			Dim CurrUTC As DateTime
			' For months and years, the getter measures from now to the same calendar point N
			' units ahead, so the result varies with month length and leap years. Days and weeks
			' return the stored seconds. The months bit is checked before the years bit.
			If ((Flags And ArchiveRuleIntervalsFlags.IntervalMonths) <> 0) Then
				CurrUTC = DateTime.UtcNow
				CurrUTC = CurrUTC.AddMonths(IntervalEndNumGroups)
				Return CurrUTC.Subtract(DateTime.UtcNow).TotalSeconds

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalYears) <> 0) Then
				CurrUTC = DateTime.UtcNow
				CurrUTC = CurrUTC.AddYears(IntervalEndNumGroups)
				Return CurrUTC.Subtract(DateTime.UtcNow).TotalSeconds

			End If

			Return m_RuleIntervalRow.IntervalEnd
		End Get

		Set(value As Double)
			' Raises only ClassChanged; callers that change the span through here get no
			' IntervalEndNumGroups or DisplayText notification.
			If m_RuleIntervalRow.IntervalEnd = value Then
				Return
			End If

			m_RuleIntervalRow.IntervalEnd = value
			OnPropertyChanged("ClassChanged")
		End Set
	End Property

	Public Property MaxVersions As Integer
		Get
			Return m_RuleIntervalRow.MaxVersions
		End Get
		Set(value As Integer)
			If m_RuleIntervalRow.MaxVersions = value Then
				Return
			End If

			m_RuleIntervalRow.MaxVersions = value
			OnPropertyChanged("MaxVersions")
			OnPropertyChanged("ClassChanged")
			OnPropertyChanged("DisplayText")
		End Set
	End Property

	Public Property Flags As ArchiveRuleIntervalsFlags
		Get
			Return CType(m_RuleIntervalRow.Flags, ArchiveRuleIntervalsFlags)
		End Get
		Set(value As ArchiveRuleIntervalsFlags)
			If m_RuleIntervalRow.Flags = value Then
				Return
			End If

			' Replaces the whole flag value rather than adding a bit, so any other bits in the row
			' are lost.
			m_RuleIntervalRow.Flags = CType(value, Integer)
			OnPropertyChanged("ClassChanged")
		End Set
	End Property

	Public Property IntervalGroupType As ArchiveRuleIntervalsFlags
		Get
			' The first unit bit found wins, in the order days, weeks, months, years. With no unit
			' bit set, the result is days.
			If ((Flags And ArchiveRuleIntervalsFlags.IntervalDays) <> 0) Then
				Return ArchiveRuleIntervalsFlags.IntervalDays

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalWeeks) <> 0) Then
				Return ArchiveRuleIntervalsFlags.IntervalWeeks

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalMonths) <> 0) Then
				Return ArchiveRuleIntervalsFlags.IntervalMonths

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalYears) <> 0) Then
				Return ArchiveRuleIntervalsFlags.IntervalYears
			End If

			Return ArchiveRuleIntervalsFlags.IntervalDays

		End Get

		Set(value As ArchiveRuleIntervalsFlags)
			' The count is kept and the seconds are recomputed for the new unit. For example, 2
			' weeks (1209600 s) becomes 2 months (5184000 s).
			Dim NumGroups As Integer = IntervalEndNumGroups
			Flags = value
			IntervalEndNumGroups = NumGroups
			OnPropertyChanged("IntervalGroupType")
			OnPropertyChanged("DisplayText")
			OnPropertyChanged("ClassChanged")
		End Set
	End Property

	Public Property IntervalEndNumGroups As Integer
		Get
			' Returns 1 when the row has no readable values, because it is Deleted, or Detached
			' without a proposed version.
			If m_RuleIntervalRow.RowState = DataRowState.Deleted OrElse _
				(m_RuleIntervalRow.RowState = DataRowState.Detached AndAlso Not m_RuleIntervalRow.HasVersion(DataRowVersion.Proposed)) Then Return 1

			' This getter can write to the row: spans over 50 years are clamped and switched to
			' years.
			If (m_RuleIntervalRow.IntervalEnd > Seconds50Years) Then
				IntervalEnd = Seconds50Years
				Flags = ArchiveRuleIntervalsFlags.IntervalYears
			End If

			' CInt rounds to the nearest whole number. For example, 864000 s in weeks is 1.43, so
			' the count is 1; 1209600 s is exactly 2.
			If ((Flags And ArchiveRuleIntervalsFlags.IntervalDays) <> 0) Then
				Return CInt(m_RuleIntervalRow.IntervalEnd / 86400.0)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalWeeks) <> 0) Then
				Return CInt(m_RuleIntervalRow.IntervalEnd / Seconds1Week)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalMonths) <> 0) Then
				Return CInt(m_RuleIntervalRow.IntervalEnd / Seconds1Month)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalYears) <> 0) Then
				Return CInt(m_RuleIntervalRow.IntervalEnd / Seconds1Year)
			End If
			Return CInt(m_RuleIntervalRow.IntervalEnd / 86400.0)
		End Get

		Set(value As Integer)
			' With no unit bit set, the value is taken as days and the flags are reset to days.
			If ((Flags And ArchiveRuleIntervalsFlags.IntervalDays) <> 0) Then
				m_RuleIntervalRow.IntervalEnd = (value * 86400.0)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalWeeks) <> 0) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Week)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalMonths) <> 0) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Month)

			ElseIf ((Flags And ArchiveRuleIntervalsFlags.IntervalYears) <> 0) Then
				m_RuleIntervalRow.IntervalEnd = (value * Seconds1Year)
			Else
				m_RuleIntervalRow.IntervalEnd = (value * 86400.0)
				Flags = ArchiveRuleIntervalsFlags.IntervalDays
			End If
			' For example, 60 years gives 1892160000 s, which is above the cap, so the span is
			' stored as 1576800000 s in years and reads back as 50.
			If (m_RuleIntervalRow.IntervalEnd > Seconds50Years) Then
				IntervalEnd = Seconds50Years
				Flags = ArchiveRuleIntervalsFlags.IntervalYears
			End If
			OnPropertyChanged("IntervalEndNumGroups")
			OnPropertyChanged("DisplayText")
			OnPropertyChanged("ClassChanged")
		End Set
	End Property

	Public ReadOnly Property DisplayText As String
		Get
			Dim Display As String

			' Single units use fixed messages and larger counts format the count into a message;
			' in both cases, an unknown unit falls back to the days text.
			If IntervalEndNumGroups = 1 Then
				Select Case IntervalGroupType
					Case ArchiveRuleIntervalsFlags.IntervalDays
						Display = MELRADEX_Msg(4583)
					Case ArchiveRuleIntervalsFlags.IntervalWeeks
						Display = MELRADEX_Msg(4584)
					Case ArchiveRuleIntervalsFlags.IntervalMonths
						Display = MELRADEX_Msg(4585)
					Case ArchiveRuleIntervalsFlags.IntervalYears
						Display = MELRADEX_Msg(4586)
					Case Else
						Display = MELRADEX_Msg(4583)
				End Select
			Else
				Select Case IntervalGroupType
					Case ArchiveRuleIntervalsFlags.IntervalDays
						Display = String.Format(MELRADEX_Msg(4587), IntervalEndNumGroups)
					Case ArchiveRuleIntervalsFlags.IntervalWeeks
						Display = String.Format(MELRADEX_Msg(4588), IntervalEndNumGroups)
					Case ArchiveRuleIntervalsFlags.IntervalMonths
						Display = String.Format(MELRADEX_Msg(4589), IntervalEndNumGroups)
					Case ArchiveRuleIntervalsFlags.IntervalYears
						Display = String.Format(MELRADEX_Msg(4590), IntervalEndNumGroups)
					Case Else
						Display = String.Format(MELRADEX_Msg(4587), IntervalEndNumGroups)
				End Select
			End If

			' A version clause is appended, with a fixed message for one version and a formatted
			' count for any other value.
			If MaxVersions = 1 Then
				Return Display & MELRADEX_Msg(5065)
			Else
				Return Display & String.Format(MELRADEX_Msg(4591), MaxVersions)
			End If


		End Get
	End Property

#Region "Debugging Support"
	' ---------------------------------------------------------------------
	'	ArchiveRuleInterval ToString
	' ---------------------------------------------------------------------
	Public Overrides Function ToString() As String
		' Produces two lines for debugging: the identifiers and flags, then the span, version
		' count and unit. Reading these properties can trigger the 50-year clamp.
		Dim DebugString As New StringBuilder(2048)

		DebugString.Append("ArchiveRuleInterval ")
		DebugString.AppendFormat("ArchiveRuleId={0}", m_RuleIntervalRow.ArchiveRuleId.ToString())
		DebugString.AppendFormat(", ArchiveRuleIntervalId={0}", m_RuleIntervalRow.ArchiveRuleIntervalId.ToString())
		DebugString.AppendFormat(", Flags={0}", Flags.ToString())
		DebugString.Append(vbCrLf)

		DebugString.AppendFormat("IntervalEnd={0}", IntervalEnd)
		DebugString.AppendFormat(", MaxVersions={0}", MaxVersions)
		DebugString.AppendFormat(", NumberUnits={0}", IntervalEndNumGroups)
		DebugString.AppendFormat(", Units={0}", IntervalGroupType)

		Return DebugString.ToString()

	End Function
#End Region

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' A new PropertyChangedEventArgs is raised for each name; the setters call this once per
	''' property they affect.
	''' </summary>
	Private Sub OnPropertyChanged(ByVal name As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
	End Sub

End Class
