' Keeps the archive rules read from the database as an observable collection of ArchiveRuleItem
' objects and passes their changes on as two events. The constructor loads the rules while holding
' the shared LockTables mutex, then deletes any rule that has no intervals. NewRule and
' DeleteArchiveRule keep the collection and the event wiring in step, and UpdateDatabase writes
' every rule back. Each rule added here gets both handlers attached, and each removal path
' detaches them before disposing the item.
Imports System.ComponentModel
Imports MELRADEXMsgManager4
Imports SyncDBLib

Public Class ArchiveRuleSet
    Implements IDisposable
    Private Const ModuleName = "ArchiveRuleSet"

    ''' <summary>
    ''' WithEvents lets m_Rules_CollectionChanged run on every add, remove and clear, including the
    ''' clear done by Dispose.
    ''' </summary>
    Private WithEvents m_Rules As Collections.ObjectModel.ObservableCollection(Of ArchiveRuleItem)

    ''' <summary>
    ''' Returns the live collection itself rather than a copy, so changes made through it raise
    ''' ArchiveRuleChanged.
    ''' </summary>
    Public ReadOnly Property ArchiveRules As Collections.ObjectModel.ObservableCollection(Of ArchiveRuleItem)
        Get
            Return m_Rules
        End Get
    End Property

    Private Sub LoadRules()
        Dim FuncName As Integer
        Try
            FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.LoadRules", -2)
            ' The mutex stays held through the fills and the empty-rule cleanup, and the Finally
            ' block releases it even when a step throws.
            cSyncCommon.LockTables.WaitOne()
            ' Detaches, disposes and clears any rules already held, so a repeated load does not
            ' leave duplicate items.
            Dispose(False)
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, True, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRules, False, 0)
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRuleIntervals, True, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRuleIntervals, False, 0)

            ' The empty filter selects every row, and sorting by ArchiveRuleName makes the
            ' collection start out in name order.
            Dim ArchiveRuleRows As DBTables.ArchiveRulesRow() = CType(cSyncDBAccess.Tables.ArchiveRules.Select(String.Empty, "ArchiveRuleName"), DBTables.ArchiveRulesRow())
            For RowIdx As Integer = 0 To ArchiveRuleRows.Length - 1
                Dim RuleRow As DBTables.ArchiveRulesRow = ArchiveRuleRows(RowIdx)
                Dim RuleItem As New ArchiveRuleItem(RuleRow)
                AddHandler RuleItem.PropertyChanged, AddressOf RuleItem_PropertyChanged
                AddHandler RuleItem.ArchiveRuleIntervalChanged, AddressOf RuleIntervalItem_PropertyChanged
                m_Rules.Add(RuleItem)
            Next RowIdx

            'Cleanup deleted/empty rules in case the user shutdown unexpectedly before deleted rules fully removed in db
            For RuleIdx As Integer = m_Rules.Count - 1 To 0 Step -1
                ' The loop runs backwards so that RemoveAt does not shift rules not yet checked. A
                ' rule with zero intervals is deleted through DeleteRule, unhooked, disposed and
                ' dropped.
                If m_Rules(RuleIdx).NumIntervals = 0 Then
                    m_Rules(RuleIdx).DeleteRule()
                    RemoveHandler m_Rules(RuleIdx).PropertyChanged, AddressOf RuleItem_PropertyChanged
                    RemoveHandler m_Rules(RuleIdx).ArchiveRuleIntervalChanged, AddressOf RuleIntervalItem_PropertyChanged
                    m_Rules(RuleIdx).Dispose()
                    m_Rules.RemoveAt(RuleIdx)
                End If
            Next RuleIdx

        Catch ex As Exception
            ' The error is reported and not rethrown, so the constructor finishes with whatever
            ' rules were loaded before the failure.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FuncName)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Does not take LockTables. The rule is deleted first, then unhooked, then removed from the
    ''' collection, which raises ArchiveRuleChanged with null arguments, and only then disposed.
    ''' </summary>
    Friend Sub DeleteArchiveRule(ArchiveRule As ArchiveRuleItem)
        Dim FuncName As Integer
        Try
            FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.DeleteArchiveRule", -2)
            ArchiveRule.DeleteRule()
            RemoveHandler ArchiveRule.PropertyChanged, AddressOf RuleItem_PropertyChanged
            RemoveHandler ArchiveRule.ArchiveRuleIntervalChanged, AddressOf RuleIntervalItem_PropertyChanged
            m_Rules.Remove(ArchiveRule)
            ArchiveRule.Dispose()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FuncName)
        End Try
    End Sub


    ''' <summary>
    ''' Does a linear search by id and returns the first matching rule, or Nothing when no rule has
    ''' that id.
    ''' </summary>
    Default Public ReadOnly Property ArchiveRule(RuleId As Integer) As ArchiveRuleItem
        Get
            Dim ReturnRule As ArchiveRuleItem = Nothing
            For Each Rule As ArchiveRuleItem In m_Rules
                If Rule.ArchiveRuleId = RuleId Then
                    ReturnRule = Rule
                    Exit For
                End If
            Next Rule
            Return ReturnRule
        End Get
    End Property

    Public Function NewRule() As ArchiveRuleItem
        Dim FuncName As Integer
        Try
            FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.NewRule", -2)
            cSyncCommon.LockTables.WaitOne()
            ' The rule id comes from the control-number increment before the name is chosen.
            Dim RuleId As Integer = cSyncDBAccess.ControlNumIncrement("ArchiveRuleId", 1, False, 0, 0)
            Dim RuleName As String
            Dim i As Integer = 0
            ' Tries numbered names until one is free, ignoring case. If "New Archive Rule 1" and
            ' "new archive rule 2" exist, passes 1 and 2 hit Continue Do and pass 3 reaches Exit
            ' Do.
            Do While True
                i += 1
                RuleName = $"New Archive Rule {i}"
                For Each Rule As ArchiveRuleItem In m_Rules
                    If Rule.ArchiveRuleName.ToUpperInvariant = RuleName.ToUpperInvariant Then
                        Continue Do
                    End If
                Next Rule
                Exit Do
            Loop
            ' The new rule is appended at the end, so it is not kept in name order.
            NewRule = New ArchiveRuleItem(RuleId, RuleName, 1)
            AddHandler NewRule.PropertyChanged, AddressOf RuleItem_PropertyChanged
            AddHandler NewRule.ArchiveRuleIntervalChanged, AddressOf RuleIntervalItem_PropertyChanged
            m_Rules.Add(NewRule)
        Catch ex As Exception
            ' The exception is rethrown to the caller after the Finally block has popped the
            ' routine and released the mutex.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FuncName)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Function

    Friend Function UpdateDatabase() As Boolean
        Dim FuncName As Integer
        Try
            FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.UpdateDatabase", -2)
            cSyncCommon.LockTables.WaitOne()
            UpdateDatabase = True
            ' The loop carries on after a failed write so that each rule is attempted. The result
            ' is False if any write fails.
            For Each RuleItem As ArchiveRuleItem In m_Rules
                If RuleItem.WriteArchiveRule() = False Then UpdateDatabase = False
            Next RuleItem
            ' After the per-rule writes, the pending changes in the ArchiveRules table are sent to
            ' the database.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)

        Catch ex As Exception
            UpdateDatabase = False
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FuncName)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Function

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal FromFinalize As Boolean) below.

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True the method only logs, and only if the shared code is initialised. The
    ''' False path, used by the public Dispose and by LoadRules, unhooks and disposes each rule and
    ''' then clears the collection.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim FuncName As Integer
        If FromFinalize Then
            If (Not IsMELRADEXCommonInitialized) Then Exit Sub
            cMELRADEX.cMELRADEXLog.InsertMsg($"ArchiveRuleSet.Finalize called", True, True)
        Else
            Try
                FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.Destructor", -2)
                'Perform destruct code here
                For Each Rule As ArchiveRuleItem In m_Rules
                    RemoveHandler Rule.PropertyChanged, AddressOf RuleItem_PropertyChanged
                    RemoveHandler Rule.ArchiveRuleIntervalChanged, AddressOf RuleIntervalItem_PropertyChanged
                    Rule.Dispose()
                Next Rule
                m_Rules.Clear()

            Catch ex As Exception
                cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            Finally
                cMELRADEX.MELRADEX_RoutinePop(FuncName)
            End Try
        End If
    End Sub
#End Region

#Region " New "
    Public Sub New()
        m_Rules = New Collections.ObjectModel.ObservableCollection(Of ArchiveRuleItem)
        LoadRules()
    End Sub

#End Region

#Region " ArchiveRuleChanged "
    Public Event ArchiveRuleChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
    Private Sub RuleItem_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ArchiveRuleChanged(sender, e)
    End Sub
#End Region

#Region " ArchiveRuleIntervalChanged "
    Public Event ArchiveRuleIntervalChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
    Private Sub RuleIntervalItem_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ArchiveRuleIntervalChanged(sender, e)
    End Sub

#End Region

#Region " m_Rules CollectionChanged "
    ''' <summary>
    ''' Here sender is the collection and e is Nothing, so ArchiveRuleChanged handlers must accept
    ''' null event arguments.
    ''' </summary>
    Private Sub m_Rules_CollectionChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs) Handles m_Rules.CollectionChanged
        RaiseEvent ArchiveRuleChanged(sender, Nothing)
    End Sub
#End Region

End Class
