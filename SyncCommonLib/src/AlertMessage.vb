Imports System.Text
Imports MELRADEXDBLib4
Imports SyncDBLib
Imports DorleTra
Imports MELRADEXEnumLib

''' <summary>Alert Filter definitions;  Also used to track <see cref="AlertItem">Alert Instances</see> that match a filter that are ready to be sent</summary><remarks></remarks>
Public Class AlertMessage
    Private ModuleName As String = "AlertMessage"
    Private m_cSyncCommon As SyncCommon
    
     ''' <summary>Used by <see cref="AlertMessage">AlertMessage</see> in Scheduler only. Extra details needed for this purpose</summary><remarks></remarks>
     Private Class AlertDestination
         Public Property AlertDefn As SyncDBLib.DBTables.AlertDefnsRow
         ''' <summary>
         ''' Emptied after every send attempt in SendPendingAlerts, successful or not.
         ''' </summary>
         Public Property AlertsToSend As New List(Of AlertItem)
         Public Property DelayedAlerts As New List(Of AlertItem)

     End Class
     ''' <summary>List of <see cref="AlertFilterItem">AlertFilterItem</see></summary><remarks></remarks>
     Private m_AlertFilters As List(Of AlertFilterItem)
     ''' <summary>Return the list of Email Addresses that we should send the Alert to. KEY=AlertDefnId</summary><remarks></remarks>
     Private m_AlertDestinations As Dictionary(Of String, AlertDestination) = Nothing
     ''' <summary>Tracks the NEXT TIME that one of the DelayedAlerts should be transferred to AlertsToSend</summary><remarks></remarks>
     Private m_NextAlertTimeToCheck As New Date(1900, 1, 1)
     ''' <summary>Use <see cref="NumCurrentAlerts">NumCurrentAlerts</see> -- call GetAlertStatistics to initialize this value later</summary>
     Private _NumCurrentAlerts As Integer
     ''' <summary>Use <see cref="NumCurrentResolvedAlerts">NumCurrentResolvedAlerts</see> -- call GetAlertStatistics to initialize this value later</summary>
     Private _NumCurrentResolvedAlerts As Integer
     ''' <summary>Simple object that contains the statistics we return in GetAlertStatistics</summary><remarks></remarks>
     Public Class AlertStatistics
         ''' <summary>Basically, EventTime >= LastStartTime and IsResolved=0</summary><remarks></remarks>
         Public Property NumCurrentAlerts As Integer
         ''' <summary>Basically, EventTime >= LastStartTime and IsResolved=1</summary><remarks></remarks>
         Public Property NumCurrentResolvedAlerts As Integer
         ''' <summary>EventTime &lt; LastStartTime and IsResolved=0</summary><remarks></remarks>
         Public Property PriorAlerts As Integer
     End Class

     ''' <summary>Constructor</summary>
     ''' <param name="cSyncCommon">Reference to the SyncCommon object (class instance) to use for database access</param><remarks></remarks>
     Public Sub New(ByVal cSyncCommon As SyncCommon)
         m_cSyncCommon = cSyncCommon
     End Sub
    Public ReadOnly Property NumCurrentAlerts As Integer
        Get
            Return _NumCurrentAlerts
        End Get
    End Property
    Public ReadOnly Property NumCurrentResolvedAlerts As Integer
        Get
            Return _NumCurrentResolvedAlerts
        End Get
    End Property

    ''' <summary>Write the <see cref="AlertItem">alert message</see> to the database.<BR/>
    ''' If no <see cref="AlertFilterItem">alert filters</see> match the alert and either the <see cref="SyncDBLib.DBTables.AlertsRow.EventSeverity">EventSeverity</see> is less than 50 or <paramref name="AlertDefnIds">AlertDefnIds</paramref> is not <c>Nothing</c>, nothing is written<BR/>
    ''' Otherwise it will be inserted in the database and possibly also sent via the configured email destinations for the <see cref="AlertFilterItem">alert filters</see> associated with the specified AlertDefnIds that match the <paramref name="AlertRow">alert's conditions</paramref></summary>
    ''' <param name="AlertRow">Parameters of current Alert</param>
    ''' <param name="AlertDefnIds">If Nothing, find all of the matching filters.  Since the DB Sync settings and the ChecksumCompare settings both might need to reverse an existing alert, we support sending the 2 different operations through the alert filter with the same AlertDefnId</param>
    ''' <returns>TRUE if the alert was inserted into the database</returns><remarks></remarks>
    Public Function WriteAlert(ByVal AlertRow As SyncDBLib.DBTables.AlertsRow, Optional ByVal AlertDefnIds As List(Of String) = Nothing) As Boolean
        Const SubName As String = "WriteAlert"
        Dim iLogIndent As Integer
        Dim AlertWasInsertedInDb As Boolean = False
        Dim AlertRowAdded As Boolean = False

        Try
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)

            If m_AlertFilters Is Nothing Then
                m_AlertFilters = New List(Of AlertFilterItem)
            End If

            Dim RelationId As Integer = AlertRow.RelationId
            Dim ScheduleId As Integer = AlertRow.ScheduleId
            Dim AlertType As Int16 = AlertRow.AlertType
            'only check alerts that match the sync criteria (read doc in AlertFilterItem for details)
            'Then for each Dest Id, use the active filter that has the most specific filter criteria.
            ' ie: a specific RelationId AND Schedule Id AND filter override is best, relation with schedule is less speicifc, 
            '       then the rero/zerio RelationId/ScheduleId with only filter override, and then the one with RelationId/ScheduleId/AND Filter=0 (always send)

            Dim SortedRows = m_AlertFilters.Where(Function(f) ((f.RelationId = RelationId AndAlso f.RelationId <> 0) OrElse (f.RelationId = 0 AndAlso f.ScheduleId = 0) OrElse (f.ScheduleId = ScheduleId AndAlso f.ScheduleId <> 0)) And f.FilterType = AlertType). _
                    OrderBy(Function(f) f.AlertDefnId).ThenByDescending(Function(f) f.ScheduleId).ThenByDescending(Function(f) f.RelationId). _
                    Select(Function(f) f)

            ' A filter matches on its own nonzero RelationId, on its own nonzero ScheduleId, or as
            ' a global filter with both zero, and only for the same AlertType.
            Dim Filters = SortedRows.ToList

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, MatchingFilters.Count={3:n0}", CType(AlertRow.AlertType, MFTEnums.AlertFilter_FilterTypes), ScheduleId, RelationId, Filters.Count), True, True)
            End If

            Dim AlertFiltersToCheck As New List(Of AlertFilterItem)
            Dim LastAlertDefnId As String = ""
            ' Filters is sorted by AlertDefnId, then highest ScheduleId, then highest RelationId,
            ' so the first row seen for each AlertDefnId is the one that decides for it. For
            ' example, a definition with rows (ScheduleId 5, RelationId 0), (0, 7) and (0, 0) is
            ' decided by the schedule-level row, ahead of the relation-level and global ones.
            For Each AlertFilter In Filters
                With AlertFilter
                    'only add the alert filters that are in the AlertDefnIds list (nothing or itemName)
                    If Not .AlertDefnId = LastAlertDefnId Then
                        If AlertDefnIds Is Nothing OrElse AlertDefnIds.Contains(.AlertDefnId) Then
                            LastAlertDefnId = .AlertDefnId
                            ' LastAlertDefnId is set before this check. When the deciding filter
                            ' has bit 1 of Flags set, the definition gets no filter at all, and
                            ' lower-priority filters for the same AlertDefnId are not tried.
                            If (.Flags And 1) = 0 Then
                                AlertFiltersToCheck.Add(AlertFilter)
                            End If
                        End If
                    End If
                End With
            Next

            'Now, add the alert to the appropriate "filters"
            If AlertRow.EventSeverity < 50 OrElse AlertDefnIds IsNot Nothing Then
                ' Alerts with EventSeverity 50 or more are still stored when no filter matches;
                ' they are only not queued. Low-severity alerts, and calls that pass AlertDefnIds,
                ' are dropped entirely when nothing matches. The Finally block still runs after
                ' the jump.
                If AlertFiltersToCheck.Count = 0 Then
                    'don't need to try to write and send a resolved alert for something we never wrote in the DB
                    GoTo ExitTryNow
                End If
            End If

            With m_cSyncCommon.cSyncDBAccess
                ' The id is drawn from the control-number counter before the row is added, so each
                ' insert consumes one number.
                AlertRow.AlertId = .ControlNumIncrement("AlertId", 1, False)

                .Tables.Alerts.AddAlertsRow(AlertRow)
                AlertRowAdded = True

                .DataAdapterUpdate(.Tables.Alerts)
            End With
            If AlertRow.IsResolved Then
                _NumCurrentResolvedAlerts += 1
            Else
                _NumCurrentAlerts += 1
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                With AlertRow
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AlertRow AlertId={0}, AlertType={1}, ScheduleId={2}, RelationId={3}, DestRootId={4}, NodeId={5}", .AlertId, CType(.AlertType, MFTEnums.AlertFilter_FilterTypes), .ScheduleId, .RelationId, .DestRootId, .NodeId) & vbCrLf & _
                                      String.Format("IsResolved={0}, EventSeverity={1}, EventCategory={2}, EventTime={3}" & vbCrLf & "Flags={4}, LastError={5}, FileName={6}", .IsResolved, CType(.EventSeverity, MELRADEXCommon.EventSeverity), CType(.EventCategory, MELRADEXCommon.EventCategory), .EventTime, CType(.Flags, MFTEnums.Alert_Flags), .LastError, .FileName) & vbCrLf & _
                                      "DisplayPath=" & .DisplayPath & vbCrLf & "Message=" & .Message, True, True)
                End With
            End If
            ' Set right after the database update, so the result stays True even if queuing for
            ' e-mail fails afterwards.
            AlertWasInsertedInDb = True

            For Each AlertFilter In AlertFiltersToCheck
                Dim AlertFiltersForThisDest As AlertDestination = Nothing
                ' m_AlertDestinations is created by LoadAlertFilters, which must run before this.
                ' Filters whose AlertDefnId has no destination are skipped.
                If m_AlertDestinations.TryGetValue(AlertFilter.AlertDefnId, AlertFiltersForThisDest) Then
                    Dim CurAlertItem As New AlertItem(AlertRow)
                    ' For these filter types, a FilterValue of 0 or a call that passes
                    ' AlertDefnIds sends at once. Every other case falls through to the delay
                    ' queue with FilterValue as minutes, so a FilterValue of 0 on other types
                    ' still waits for the next QueueDelayedAlerts.
                    Select Case CInt(AlertFilter.FilterType)
                        Case MFTEnums.AlertFilter_FilterTypes.RootOffline, MFTEnums.AlertFilter_FilterTypes.UserLicense, MFTEnums.AlertFilter_FilterTypes.Path, MFTEnums.AlertFilter_FilterTypes.Jrnl
                            If AlertFilter.FilterValue = 0 OrElse AlertDefnIds IsNot Nothing Then
                                AlertFiltersForThisDest.AlertsToSend.Add(CurAlertItem)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}", AlertFiltersForThisDest.AlertDefn.AlertName, AlertFiltersForThisDest.AlertsToSend.Count, AlertFiltersForThisDest.DelayedAlerts.Count), True, True)
                                End If
                                Continue For
                            End If

                    End Select
                    ' An alert matching one already waiting in DelayedAlerts (same relation,
                    ' schedule, roots, node, file, severity and type) is stored in the database
                    ' but not queued again, so one mail covers the repeats within the delay
                    ' window. FirstOrDefault on an empty Boolean sequence gives False, which means
                    ' no such alert is waiting.
                    If AlertFiltersForThisDest.DelayedAlerts.Where(Function(a) a.RelationId = AlertRow.RelationId AndAlso a.ScheduleId = AlertRow.ScheduleId AndAlso a.SourceRootId = AlertRow.SourceRootId AndAlso a.DestRootId = AlertRow.DestRootId AndAlso _
                                                                           a.NodeId = AlertRow.NodeId AndAlso a.FileName = AlertRow.FileName AndAlso _
                                                                           a.EventSeverity = AlertRow.EventSeverity AndAlso a.AlertType = AlertRow.AlertType).Select(Function(a) True).FirstOrDefault = False Then
                        ' The expiry is in UTC to match the Date.UtcNow comparisons in
                        ' QueueDelayedAlerts. A FilterValue of 15 gives an expiry 15 minutes after
                        ' this call.
                        CurAlertItem.DelayExpireTime = Date.UtcNow.AddMinutes(AlertFilter.FilterValue)
                        AlertFiltersForThisDest.DelayedAlerts.Add(CurAlertItem)
                        ' Keeps m_NextAlertTimeToCheck at the earliest pending expiry, so
                        ' QueueDelayedAlerts can skip its scan until then.
                        If CurAlertItem.DelayExpireTime < m_NextAlertTimeToCheck Then
                            m_NextAlertTimeToCheck = CurAlertItem.DelayExpireTime
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AlertName={0}, AlertsToSend={1:n0}, DelayedAlerts={2:n0}, DelayExpireTime.ToLocalTime={3}", AlertFiltersForThisDest.AlertDefn.AlertName, AlertFiltersForThisDest.AlertsToSend.Count, AlertFiltersForThisDest.DelayedAlerts.Count, CurAlertItem.DelayExpireTime.ToLocalTime), True, True)
                        End If
                    End If
                End If
            Next
            ' The saved row is taken out of the in-memory Alerts table so the table does not grow
            ' with every alert. The queued AlertItem objects were built from it before this point.
            m_cSyncCommon.cSyncDBAccess.Tables.Alerts.RemoveAlertsRow(AlertRow)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}", Me.NumCurrentAlerts, Me.NumCurrentResolvedAlerts), True, True)
            End If

ExitTryNow:
        Catch ex As Exception
            If AlertRowAdded AndAlso Not AlertWasInsertedInDb Then
                m_cSyncCommon.cSyncDBAccess.Tables.Alerts.RemoveAlertsRow(AlertRow)
            End If
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try

        Return AlertWasInsertedInDb
    End Function
    ''' <summary>Load and initialize the <see cref="AlertFilterItem">Alert Filter definitions</see> and produce a <see cref="AlertDestination">list of email addresses</see> to be used with the personalized filters.</summary>
    ''' <param name="RelationIds">The list of relation ids used to select the filters<BR/>Pass an empty list to search them all</param>
    ''' <remarks>Read main comments in <see cref="AlertFilterItem">AlertFilterItem</see> class</remarks>
    Public Sub LoadAlertFilters(ByVal RelationIds As List(Of Integer))
        Const SubName As String = "LoadAlertFilters"
        Dim iLogIndent As Integer

        Try
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)
            With m_cSyncCommon.cSyncDBAccess

                'load from database
                .DataAdapterInit(.Tables.AlertFilters, False, False)
                .DataAdapterFill(.Tables.AlertFilters)
                ' An empty list loads every filter. Otherwise only filters for the listed
                ' relations, global filters (RelationId and ScheduleId both 0) and filters of the
                ' current schedule are kept. The order here does not matter to WriteAlert, which
                ' sorts again.
                If RelationIds.Count = 0 Then
                    Me.m_AlertFilters = .Tables.AlertFilters.OrderBy(Function(a) a.ScheduleId).ThenBy(Function(a) a.RelationId).Select(Function(a) New AlertFilterItem(a)).ToList
                Else
                    Me.m_AlertFilters = .Tables.AlertFilters.Where(Function(a) RelationIds.Contains(a.RelationId) OrElse (a.RelationId = 0 And a.ScheduleId = 0) OrElse Me.m_cSyncCommon.ScheduleId = a.ScheduleId). _
                                                                OrderBy(Function(a) a.RelationId). _
                                                                Select(Function(a) New AlertFilterItem(a)).ToList
                End If
                .Tables.AlertFilters.Clear()
                .DataAdapterFree(.Tables.AlertFilters)

                ' Destinations, together with any AlertsToSend and DelayedAlerts still pending,
                ' are rebuilt only on the first load or a full load. A load for specific relations
                ' keeps them.
                If m_AlertDestinations Is Nothing OrElse RelationIds.Count = 0 Then
                    'by definition, if RelationIds.Count=0, then they want to create all of the filters
                    m_AlertDestinations = New Dictionary(Of String, AlertDestination)

                    .DataAdapterInit(.Tables.AlertDefns, False, False)
                    .DataAdapterFill(.Tables.AlertDefns)
                    ' The AlertDefns rows stay in the table after the adapter is freed, since each
                    ' AlertDestination keeps a reference to its row.
                    .DataAdapterFree(.Tables.AlertDefns)

                    ' Prepares the Alerts adapter used by DataAdapterUpdate in WriteAlert.
                    .DataAdapterInit(.Tables.Alerts, True, False)

                    m_AlertDestinations.Clear()
                    For Each AlertDefn In .Tables.AlertDefns
                        Dim NewAlertDestination As New AlertDestination With {.AlertDefn = AlertDefn}
                        ' Add throws on a repeated AlertDefnId. The Catch below reports it, and
                        ' later definitions are not added.
                        m_AlertDestinations.Add(AlertDefn.AlertDefnId, NewAlertDestination)
                    Next
                End If
            End With

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try
    End Sub
    ''' <summary>Called periodically to check to see any <see cref="AlertItem">delayed alerts</see> should be queued for sending</summary>
    ''' <param name="QueueAll">If <c>TRUE</c>, queue up all of the <see cref="AlertDestination.DelayedAlerts">alerts</see></param>
    ''' <returns>TRUE if any alerts have been queued</returns><remarks></remarks>
    Public Function QueueDelayedAlerts(ByVal QueueAll As Boolean) As Boolean
        Const SubName As String = "QueueDelayedAlerts"
        Dim iLogIndent As Integer
        Dim AlertsWereQueued As Boolean = False

        ' Unless QueueAll is set, nothing is scanned before the earliest expiry recorded in
        ' m_NextAlertTimeToCheck.
        If Date.UtcNow >= m_NextAlertTimeToCheck OrElse QueueAll Then

            Try
                iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)
                Dim CurTime As Date = Date.UtcNow
                ' A far-future value lets the loop below lower it to the earliest expiry still
                ' pending. With nothing left it stays there until WriteAlert delays another alert.
                m_NextAlertTimeToCheck = New Date(2078, 12, 31)

                For Each AlertFilter In m_AlertDestinations.Values
                    ' Walks backwards so RemoveAt does not shift the items still to be visited.
                    For iAlert = AlertFilter.DelayedAlerts.Count - 1 To 0 Step -1
                        Dim AlertToCheck As AlertItem = AlertFilter.DelayedAlerts(iAlert)
                        If QueueAll OrElse CurTime >= AlertToCheck.DelayExpireTime Then
                            'moving it to the AlertsToSend list (it gets cleared after sending)
                            AlertFilter.AlertsToSend.Add(AlertToCheck)
                            AlertFilter.DelayedAlerts.RemoveAt(iAlert)   'don't reset m_NextAlertTimeToCheck, it should be reset at the bottom of this loop
                            AlertsWereQueued = True
                        Else
                            If AlertToCheck.DelayExpireTime < m_NextAlertTimeToCheck Then
                                m_NextAlertTimeToCheck = AlertToCheck.DelayExpireTime
                            End If
                        End If
                    Next
                Next

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw

            Finally
                cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
            End Try
        End If
        Return AlertsWereQueued
    End Function
    ''' <summary>Marks the matching unresolved alerts as resolved and removes them from the DelayedAlerts and AlertsToSend messages.</summary>
    ''' <param name="AlertType">The <see cref="MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes">Alert type</see> to resolve</param>
    ''' <param name="ScheduleId">The ScheduleId of the alert</param>
    ''' <param name="RelationId">The RelationId of the alert</param>
    ''' <param name="SourceRootId">The SourceRootId of the alert</param>
    ''' <param name="DestRootId">The DestRootId of the alert</param>
    ''' <param name="NodeId">The NodeId of the alert</param>
    ''' <param name="FileName">The FileName of the alert</param>
    ''' <param name="AlertDefnIds">Returns the AlertDefnIds of the destinations that had no pending "down" alert for this root</param>
    ''' <returns><see cref="MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.RootOffline">RootOffline</see> if a destination had no pending "down" alerts for this root, otherwise it returns 0.</returns>
    Public Function AlertSatisfied(ByVal AlertType As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes, ByVal ScheduleId As Integer, ByVal RelationId As Integer, ByVal SourceRootId As Integer, ByVal DestRootId As Integer, ByVal NodeId As Integer, ByVal FileName As String, ByRef AlertDefnIds As List(Of String)) As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes
        Const SubName As String = "AlertSatisfied"
        Dim iLogIndent As Integer
        Dim SatisfiedAlertType As MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.None

        ' Assigned before the Try so the caller's variable is always replaced, even when an
        ' exception is rethrown.
        AlertDefnIds = New List(Of String)
        Try
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AlertType={0}, ScheduleId={1}, RelationId={2}, DestRootId={3}, NodeId={4}", AlertType, ScheduleId, RelationId, DestRootId, NodeId) & vbCrLf & "FileName=" & FileName, True, True)
            End If

            Dim NumRowsAffected As Integer
            With m_cSyncCommon.cSyncDBAccess
                If .cADONet.IsJet Then
                    ' Jet binds ? placeholders by position, so the value array must follow the
                    ' order of the placeholders in the text. Both branches pass the same values.
                    NumRowsAffected = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=? Where IsResolved=0 and AlertType=? and ScheduleId=? and RelationId=? and SourceRootId=? and DestRootId=? and NodeId=? and FileName=? ", CommandType.Text, 600, _
                                            New Object() {MELRADEXCommon.UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId, NodeId, FileName}, New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId", "@NodeId", "@FileName"}, Nothing, False)
                Else
                    NumRowsAffected = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser=@ResolvedByUser Where IsResolved=0 and AlertType=@AlertType and ScheduleId=@ScheduleId and RelationId=@RelationId and SourceRootId=@SourceRootId and DestRootId=@DestRootId and NodeId=@NodeId and FileName=@FileName ", CommandType.Text, 600, _
                                            New Object() {MELRADEXCommon.UserAndMachineNames, CInt(AlertType), ScheduleId, RelationId, SourceRootId, DestRootId, NodeId, FileName}, New String() {"@ResolvedByUser", "@AlertType", "@ScheduleId", "@RelationId", "@SourceRootId", "@DestRootId", "@NodeId", "@FileName"}, Nothing, False)
                End If
            End With
            ' Keeps the running counters in step with the rows just resolved without reloading the
            ' statistics.
            _NumCurrentResolvedAlerts += NumRowsAffected
            _NumCurrentAlerts -= NumRowsAffected

            For Each AlertDest In m_AlertDestinations.Values
                Dim AlertFound As Boolean = False
                For iAlert = AlertDest.DelayedAlerts.Count - 1 To 0 Step -1
                    With AlertDest.DelayedAlerts(iAlert)
                        If .AlertType = AlertType AndAlso .ScheduleId = ScheduleId AndAlso .RelationId = RelationId AndAlso .SourceRootId = SourceRootId AndAlso .DestRootId = DestRootId AndAlso .NodeId = NodeId AndAlso .FileName = FileName Then
                            AlertDest.DelayedAlerts.RemoveAt(iAlert)
                            AlertFound = True
                        End If
                    End With
                Next
                For iAlert = AlertDest.AlertsToSend.Count - 1 To 0 Step -1
                    With AlertDest.AlertsToSend(iAlert)
                        If .AlertType = AlertType AndAlso .ScheduleId = ScheduleId AndAlso .RelationId = RelationId AndAlso .SourceRootId = SourceRootId AndAlso .DestRootId = DestRootId AndAlso .NodeId = NodeId AndAlso .FileName = FileName Then
                            AlertDest.AlertsToSend.RemoveAt(iAlert)
                            AlertFound = True
                        End If
                    End With
                Next
                ' For RootOffline, a destination where nothing pending was removed either already
                ' had its alert sent or never had one queued. Its AlertDefnId is returned so the
                ' caller can pass the list to WriteAlert, where a non-Nothing AlertDefnIds makes
                ' matching filters send at once. Destinations where a pending alert was removed
                ' are left out, since that alert never went out.
                If AlertType = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.RootOffline AndAlso Not AlertFound Then
                    SatisfiedAlertType = MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.RootOffline
                    AlertDefnIds.Add(AlertDest.AlertDefn.AlertDefnId)
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try

        Return SatisfiedAlertType
    End Function
    ''' <summary>Resolves the root offline alerts of a destination root since it is now available, and notifies the local agent when any were resolved.</summary>
    ''' <param name="RelationId">The <see cref="SyncDBLib.DBTables.AlertsRow.RelationId">RelationId</see> of the live root</param>
    ''' <param name="DestRootId">The <see cref="SyncDBLib.DBTables.AlertsRow.DestRootId">DestRootId</see> of the live root</param>
    Public Sub VerifiedRootOnline(ByVal RelationId As Integer, ByVal DestRootId As Integer)
        Const SubName As String = "VerifiedRootOnline"
        Dim iLogIndent As Integer

        Try
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)

            Dim NumRowsAffected As Integer
            With m_cSyncCommon.cSyncDBAccess
                If .cADONet.IsJet Then
                    ' Resolves every unresolved type-2 alert for this relation and destination
                    ' root, across all schedules, nodes and files. Only database rows change here;
                    ' pending AlertsToSend, DelayedAlerts and the running counters are left as
                    ' they are.
                    NumRowsAffected = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser='System' Where IsResolved=0 and AlertType=? and RelationId=? and DestRootId=? ", CommandType.Text, 600, _
                                            New Object() {2, RelationId, DestRootId}, New String() {"@AlertType", "@RelationId", "@DestRootId"}, Nothing, False)
                Else
                    NumRowsAffected = .cADONet.ExecuteCmd("Update Alerts Set IsResolved=1, ResolvedByUser='System' Where IsResolved=0 and AlertType=@AlertType and RelationId=@RelationId and DestRootId=@DestRootId ", CommandType.Text, 600, _
                                            New Object() {2, RelationId, DestRootId}, New String() {"@AlertType", "@RelationId", "@DestRootId"}, Nothing, False)
                End If
            End With
            ' The agent is told only when rows were actually resolved and it is connected to an
            ' active local scheduler. GetAlertStatistics reloads the counters first, because the
            ' update above did not adjust them.
            If NumRowsAffected > 0 AndAlso m_cSyncCommon.LocalAgent IsNot Nothing AndAlso m_cSyncCommon.LocalAgent.StatusConnected AndAlso m_cSyncCommon.LocalSchedulerIsActive Then
                GetAlertStatistics(m_cSyncCommon.ScheduleId, m_cSyncCommon.SchedLastStarted)
                Dim Request As New ZendaTec.CommandRequest
                Request.CommandType = ZendaTec.CommandRequest.CommandTypes.AlertsQuery
                ' GetDatabaseGUID must return text that Guid can parse; otherwise the
                ' FormatException is rethrown by the Catch below.
                Request.DBGuid = New Guid(m_cSyncCommon.GetDatabaseGUID(False))
                Request.ExData = Nothing
                Request.Flags = ZendaTec.CommandRequest.CommandFlags.None
                Request.RequestId = Guid.NewGuid()
                Request.ScheduleId = m_cSyncCommon.ScheduleId
                m_cSyncCommon.LocalAgent.StatusSendCommand(Request)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try
    End Sub
    ''' <summary>Called by the Schedule root's start routine with a list of messages to send</summary>
    ''' <param name="SendDelayedAlso">If <c>TRUE</c>, immediately queue the contents of <see cref="AlertDestination.DelayedAlerts">the delayed alert messages</see> to be sent, even if the time hasn't expired yet</param>
    ''' <param name="PackageName">The name of the Schedule that this alert is related to, including the DatabaseName if it is a SPIDB database</param>
    ''' <param name="RelationNames"><b>KEY=</b>RelationId<BR/><b>VALUE=</b>Name of the Relation</param><remarks></remarks>
    Public Sub SendPendingAlerts(ByVal SendDelayedAlso As Boolean, ByVal PackageName As String, ByVal RelationNames As Dictionary(Of Integer, String))
        Const SubName As String = "SendPendingAlerts"
        Dim iLogIndent As Integer
        Dim Subject As String

        Try
            ' The QueueDelayedAlerts call below runs first, so expired delayed alerts (or all of
            ' them when SendDelayedAlso is set) go out in this same mail.
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)
            'Queue the pending delayed alerts that should be sent
            QueueDelayedAlerts(SendDelayedAlso)

            'set the subject to the schedule name and sync type
            Subject = String.Format("{0} Alert: '{1}' on {2}", cMELRADEX.ProductName, PackageName, MachineName.LocalMachine.ComputerName)

            Dim DBAccess As SyncDBLib.SyncDBAccess = m_cSyncCommon.cSyncDBAccess
            For Each AlertDestination In m_AlertDestinations.Values
                If AlertDestination.AlertsToSend.Count > 0 Then
                    ' This is only the initial capacity; StringBuilder grows past it for longer
                    ' bodies.
                    Dim sb As New StringBuilder(16192)  '16K max but start with 16K allocated
                    With sb
                        .AppendFormat("{0:g}", Now)
                        .Append(vbTab)
                        .Append(vbCrLf)
                        Dim LastRelationId As Integer = -1
                        'Sort the alerts to send first
                        AlertDestination.AlertsToSend = AlertDestination.AlertsToSend.OrderBy(Function(a) a.EventTime).Select(Function(a) a).ToList()
                        ' The list is sorted by time, not by relation, so a relation header is
                        ' written again whenever its alerts are interleaved with another
                        ' relation's. For relations 3, 4, 3 in time order the body gets three
                        ' headers.
                        For Each CurAlert In AlertDestination.AlertsToSend
                            If CurAlert.RelationId <> LastRelationId Then
                                ' Alerts with RelationId -1 or a relation missing from
                                ' RelationNames get no header. Because LastRelationId starts at
                                ' -1, a first alert of relation -1 also writes none.
                                If CurAlert.RelationId <> -1 AndAlso RelationNames.ContainsKey(CurAlert.RelationId) Then
                                    .AppendFormat("Alert from job ""{0}"":", RelationNames(CurAlert.RelationId))
                                    .Append(vbTab)
                                    .Append(vbCrLf)
                                End If
                                LastRelationId = CurAlert.RelationId
                            End If
                            ' Severity 70 and up is labelled aborted, 50 to 69 warning, and 30 to
                            ' 49 exception. Below 30 the message has no prefix.
                            If CurAlert.EventSeverity >= 70 Then
                                .Append("Job Aborted: ")
                            ElseIf CurAlert.EventSeverity >= 50 Then
                                .Append("Warning: ")
                            ElseIf CurAlert.EventSeverity >= 30 Then
                                .Append("Exception: ")
                            End If
                            ' A trailing CrLf is dropped because one is appended after each alert,
                            ' and a message that is only CrLf adds nothing. Every remaining line
                            ' break gets a tab before it, like the other breaks in this body.
                            If CurAlert.Message.EndsWith(vbCrLf) Then
                                'only check to see if an extra CrLf is necessary
                                If Len(CurAlert.Message) > 2 Then
                                    .Append(Replace(CurAlert.Message.Substring(0, CurAlert.Message.Length - 2), vbCrLf, vbTab & vbCrLf))
                                End If
                            Else
                                'add a couple of carriage returns...
                                .Append(Replace(CurAlert.Message, vbCrLf, vbTab & vbCrLf))
                            End If
                            If Len(CurAlert.DisplayPath) > 0 Then
                                .Append(vbTab)
                                .Append(vbCrLf)
                                .Append("Path: ")
                                .Append(CurAlert.DisplayPath)
                            End If
                            .Append(vbTab)
                            .Append(vbCrLf)
                            .Append(vbCrLf)
                        Next
                        .AppendFormat("See the {0} log for additional details. ", cMELRADEX.ProductName)
                    End With
                    Try
                        With AlertDestination.AlertDefn
                            'DisplayMessage with the item name message
                            cMELRADEX.cMELRADEXLog.InsertMsg("Sending alert to: " & .AlertAddress & ", Subject=" & Subject & vbCrLf & "Msg=" & sb.ToString, True, True)

                            'then that means we didn't load them, so lets load them now
                            If DBAccess.Tables.SmtpProfiles.Rows.Count = 0 Then
                                ' SMTP profiles are read from the database once, on the first send
                                ' that finds the table empty, and reused afterwards.
                                DBAccess.DataAdapterInit(DBAccess.Tables.SmtpProfiles, False, False)
                                DBAccess.DataAdapterFill(DBAccess.Tables.SmtpProfiles)
                            End If
                            Dim rSmtpProfiles As SyncDBLib.DBTables.SmtpProfilesRow = DBAccess.Tables.SmtpProfiles.FindBySMTPProfileId(.SMTPProfileId)
                            ' A missing profile throws into the inner Catch, which reports it for
                            ' this destination only. The loop then goes on with the next
                            ' destination.
                            If rSmtpProfiles Is Nothing Then
                                Throw New Exception(String.Format(MELRADEX_Msg(3723), .SMTPProfileId)) 'Missing SMTP Profile Id
                            End If
                            Dim SmtpLoginId As String = ""
                            Dim SmtpPassword As String = ""
                            ' Null login or password columns are sent as empty strings.
                            If rSmtpProfiles.IsSmtpRegister1Null = False Then
                                SmtpLoginId = rSmtpProfiles.SmtpRegister1
                            End If
                            If rSmtpProfiles.IsSmtpRegister2Null = False Then
                                SmtpPassword = rSmtpProfiles.SmtpRegister2
                            End If
                            Using cSendEmail As New RalriVia.SendEmail(cMELRADEX)
                                'Set any options via the options property
                                'Set as appropriate, may want to have this as an option
                                cSendEmail.CopyToSender = False

                                Dim MsgId As String = ""

                                'email options specified on the profile screen
                                If (rSmtpProfiles.Flags And 1) <> 0 Then
                                    ' Bit 1 of the profile Flags turns on SSL.
                                    cSendEmail.EnableSsl = True
                                End If

                                'Send the message 
                                If Not cSendEmail.SendEmail(MsgId, sb.ToString, .AlertAddress, Nothing, Subject, rSmtpProfiles.SenderAddress, rSmtpProfiles.SenderName, rSmtpProfiles.ReplyAddress, rSmtpProfiles.SmtpAddress, SmtpLoginId, SmtpPassword, rSmtpProfiles.SmtpPort) Then
                                    Throw New ApplicationException(MELRADEX_Msg(3324) & .AlertAddress & vbCrLf & MsgId)
                                End If
                            End Using
                        End With

                    Catch ex As Exception
                        MELRADEX_AssertNotify(ex, "Unable to send SureSync Alert message. ", "", MsgBoxStyle.Critical)

                    Finally
                        ' This runs whether or not the mail went out, so alerts that failed to
                        ' send are not retried.
                        AlertDestination.AlertsToSend.Clear()
                    End Try
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try
    End Sub
    ''' <summary>Loads the EventTime and IsResolved values for the specified <paramref name="ScheduleId">ScheduleId</paramref> and return the stats in an <see cref="AlertStatistics">AlertStatistics object</see></summary>
    ''' <param name="ScheduleId">The schedule id to be searched</param>
    ''' <param name="LastStartTime">The starting point at which we assume that the schedule was last started</param>
    ''' <returns>Statistics requested</returns><remarks></remarks>
    Public Function GetAlertStatistics(ByVal ScheduleId As Integer, ByVal LastStartTime As Date) As AlertStatistics
        Const SubName As String = "GetAlertStatistics"
        Dim iLogIndent As Integer
        Dim Stats As New AlertStatistics

        Try
            iLogIndent = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & SubName, -2)

            ' Keeps Date.MinValue and other very early values out of the date parameters; SQL
            ' Server's datetime type starts at 1753.
            If LastStartTime < New Date(1900, 1, 1) Then
                LastStartTime = New Date(1900, 1, 1)
            End If
            With m_cSyncCommon.cSyncDBAccess

                Dim dt As New DataTable

                If .cADONet.IsJet Then
                    ' Jet binds ? by position, so LastStartTime is passed once for each of its
                    ' three placeholders.
                    .cADONet.FillDataTable("Select sum(IIF(EventTime >= ? and IsResolved=0, 1, 0)) AS NumAlerts, sum(IIF(EventTime >= ? and IsResolved=1, 1, 0)) AS NumResolvedAlerts, sum(IIF(EventTime < ? and IsResolved=0, 1, 0)) AS PriorAlerts from Alerts Where ScheduleId=? ", Nothing, _
                                            CommandType.Text, 600, New Object() {LastStartTime, LastStartTime, LastStartTime, ScheduleId}, New String() {"@LastStartTime1", "@LastStartTime2", "@LastStartTime3", "@ScheduleId"}, False, dt)
                Else
                    ' Parameters here are bound by name, so one @LastStartTime serves all three
                    ' comparisons and the array order can differ from the Jet branch.
                    .cADONet.FillDataTable("Select NumAlerts = sum(case when EventTime >= @LastStartTime and IsResolved=0 then 1 else 0 end), NumResolvedAlerts = sum(case when EventTime >= @LastStartTime and IsResolved=1 then 1 else 0 end), PriorAlerts = sum(case when EventTime < @LastStartTime and IsResolved=0 then 1 else 0 end) from Alerts Where ScheduleId=@ScheduleId ", Nothing, _
                                                            CommandType.Text, 600, New Object() {ScheduleId, LastStartTime}, New String() {"@ScheduleId", "@LastStartTime"}, False, dt)
                End If
                ' SUM over no rows for this schedule gives NULL in all three columns. In that case
                ' the returned statistics stay at zero and the running counters keep their
                ' previous values.
                If dt.Rows.Count > 0 AndAlso IsDBNull(dt(0)("NumAlerts")) = False Then
                    With Stats
                        .NumCurrentAlerts = CInt(dt(0)("NumAlerts"))
                        .NumCurrentResolvedAlerts = CInt(dt(0)("NumResolvedAlerts"))
                        .PriorAlerts = CInt(dt(0)("PriorAlerts"))
                        _NumCurrentAlerts = .NumCurrentAlerts
                        _NumCurrentResolvedAlerts = .NumCurrentResolvedAlerts
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumCurrentAlerts={0:n0}, NumCurrentResolvedAlerts={1:n0}, PriorAlerts={2:n0}", .NumCurrentAlerts, .NumCurrentResolvedAlerts, .PriorAlerts), True, True)
                        End If
                    End With
                End If
            End With

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(iLogIndent)
        End Try

        Return Stats
    End Function

End Class
