Option Strict Off
Option Explicit On

Imports ZendaTec
Imports SyncCommonLib
Imports SyncDBLib
Imports MELRADEXEnumLib
Imports DorleTra
Imports MELRADEXDBLib4
Imports SyncLicenseLib
Imports SyncQMgrLib
Imports MELRADEXLicenseLib4.MELRADEXLicenseBase
Imports MELRADEXWPFLib
Imports QuaroTo
Imports SyncObjSecurityLib
Imports FenraLia
Imports ValriRiaLib

Friend Class RuleSet
    Implements IDisposable

    Private Const ModuleName = "RuleSet"

    Private m_RelItem As JobItem

    Private m_Rules(0) As RuleItem

    Private m_HasMultiWayRule As Boolean
    Private m_HasRestoreRule As Boolean
    Private m_HasRuleProcessingSecurity As Boolean

    Private m_SecurityRequired As RuleItem.PermissionMaskEnum = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity

    Private Class ThreadVariables
        Public LastProcessDir As Boolean
        Public LastSubfolder As String
    End Class

    Private m_ThreadData As New Dictionary(Of Integer, ThreadVariables)

    Private m_ThreadDataLock As New Object

    Public NumValidRules As Integer

    ''' <summary>
    ''' True when any rule's directory masks refer to something other than the root "\".
    ''' </summary>
    Public ReadOnly Property HasSubfolderReferences As Boolean
        Get
            Static s_HasSubfolderReferencesProcessed As Boolean
            Static s_HasSubfolderReferences As Boolean
            If Not s_HasSubfolderReferencesProcessed Then
                s_HasSubfolderReferences = False
                For irule = 1 To Count
                    If (m_Rules(irule).FileMasks.AllDirMasks <> "\") Then
                        s_HasSubfolderReferences = True
                        Exit For
                    End If
                Next
            End If
            Return s_HasSubfolderReferences
        End Get
    End Property

    ''' <summary>
    ''' Logs at most one warning, for the first rule whose method is RuleFrom, naming both
    ''' methods.
    ''' </summary>
    Public Sub AddRuleMap(ByRef RuleFrom As SyncCommon.RuleMethods, ByRef RuleTo As SyncCommon.RuleMethods)
        Const RoutineName As String = "AddRuleMap"

        Dim iPush As Integer
        Dim sMsg As String
        Dim iRules As Integer
        Dim iRule As Integer

        Try
            iPush = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)

            iRules = UBound(m_Rules)
            For iRule = 1 To iRules
                If (m_Rules(iRule).Method = RuleFrom) Then
                    cMELRADEX.MELRADEX_ErrClear()
                    sMsg = MELRADEX_Msg(614)
                    sMsg = String.Format(sMsg, cSyncCommon.MethodName(RuleFrom, False), cSyncCommon.MethodName(RuleTo, False))
                    cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.SpiSyncObjectRules, _
                                         sMsg, #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.ID, _
                                         False, True, -1, -1, 0, "", MFTEnums.AlertFilter_FilterTypes.Default)
                    Exit For
                End If
            Next iRule
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iPush)
        End Try
    End Sub

    Public Function Initialize(ByVal RelationItem As JobItem) As Boolean
        Const RoutineName As String = "Initialize"

        Dim iPush As Integer

        Dim strFileMask As String
        Dim strSubDir As String
        Dim dtLow As Date
        Dim dtHigh As Date
        Dim iRules As Integer
        Dim rsRelationRules As DataView
        Dim bRecursive As Boolean
        Dim rsRelationRulePaths As DataView
        Dim bHasDeleteRuleWWalk As Boolean
        Dim ts As TimeSpan
        Try
            iPush = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)

            ' Reinitializing releases the previous rules first. The job-level flags are not
            ' reset here.
            If Count > 0 Then
                'Dispose any existing rules
                Me.Dispose(False)
            End If

            m_RelItem = RelationItem
            ' Rows are sorted by RuleNumber, so the array follows that order, and rules are
            ' renumbered 1..n in that order.
            rsRelationRules = New DataView(cSyncDBAccess.Tables.RelationRules, "RelationId=" & m_RelItem.Id, "RuleNumber", DataViewRowState.CurrentRows)
            If (rsRelationRules.Count = 0) Then
                ' A job with no rules is an error, not an empty rule set.
                Throw New Exception(String.Format(MELRADEX_Msg(5670), m_RelItem.Name))
            End If
            ' Rules are 1-based; slot 0 is never filled. Count is UBound, which equals the
            ' number of rules and is 0 before any rules are loaded.
            ReDim m_Rules(rsRelationRules.Count)
            NumValidRules = Count
            iRules = 0
            For Each drvRule As DataRowView In rsRelationRules
                Dim rr As DBTables.RelationRulesRow = DirectCast(drvRule.Row, DBTables.RelationRulesRow)
                iRules = iRules + 1
                m_Rules(iRules) = New RuleItem

                With m_Rules(iRules)
                    .RuleNumber = iRules
                    strFileMask = rr.FileMask
                    If (Len(strFileMask) = 0) Then strFileMask = "*"
                    strSubDir = rr.SubDir
                    If (Len(strSubDir) = 0) Then strSubDir = "\"

                    .Flags = rr.Flags
                    .Flags2 = rr.Flags2
                    .Method = rr.Method
                    bRecursive = False
                    ' The recursive qualifier is ignored for DeleteSelection rules.
                    If ((.Flags And SyncCommon.RulesFlags.RuleQual_Recursive) <> 0 And .Method <> SyncCommon.RuleMethods.DeleteSelection) Then bRecursive = True
                    .FileMasks = New RuleMasks
                    .FileMasks.Initialize(strSubDir, strFileMask, rr.DoSubs, True, False, bRecursive)
                    ' Multi-way rules are not allowed for file sync objects; the rule runs as
                    ' ArchReplace and a warning is logged.
                    If (.Method = SyncCommon.RuleMethods.MultiWay AndAlso SyncObjType = MELRADEXEnums.SyncObjectTypes.File) Then
                        .Method = SyncCommon.RuleMethods.ArchReplace
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.SpiSyncObjectRules, _
                                             MELRADEX_Msg(616), #1/1/1900#, "", False, "", False, 0, _
                                             0, m_RelItem.ID, False, True, -1, -1, 0, "", MFTEnums.AlertFilter_FilterTypes.Default)
                    End If
                    If (.Method = SyncCommon.RuleMethods.RecentMaster AndAlso CurJobItem.IsSQLProtectionJob) Then
                        .Method = SyncCommon.RuleMethods.Mirror
                        cMELRADEX.MELRADEX_ErrClear()
                        cMELRADEX.cMELRADEXLog.InsertMsg("RecentMaster changed to Mirror for SQL Rule", True, True)
                    End If
                    .DoSubs = rr.DoSubs
                    .IncludeAttr = rr.IncludeAttr
                    .ExcludeAttr = rr.ExcludeAttr
                    .ForceAttrOn = rr.ForceAttrOn
                    .ForceAttrOff = rr.ForceAttrOff
                    .FolderIncludeAttr = rr.FolderIncludeAttr
                    .FolderExcludeAttr = rr.FolderExcludeAttr
                    .FolderForceAttrOn = rr.FolderForceAttrOn
                    .FolderForceAttrOff = rr.FolderForceAttrOff

                    'Note: Only test for presence of multi-way rule for bi-lateral sync operations
                    '      This will trigger a bi-lateral sync to fail instead of always performing
                    '      a duplicate copy operation, in order to avoid unexpected results.
                    '      Because parent folder timestamps cannot be suppressed in the archived
                    '      copy of a folder (folder timestamps cannot be backed up with Mirror Methodology)
                    '      folder-based rules can never have a 1-1 correspondence in a near identical 2-way
                    '      sync (due to differences in folder timestamps).
                    If (.Method <> SyncCommon.RuleMethods.Archive) Then
                        m_HasMultiWayRule = m_HasMultiWayRule Or .MultiWayRule
                    End If
                    ' Restore-type methods set m_HasRestoreRule. Methods that walk and delete
                    ' set bHasDeleteRuleWWalk. A job with both is rejected after all rules are
                    ' loaded.
                    If .Method = SyncCommon.RuleMethods.CopyAll _
                            OrElse .Method = SyncCommon.RuleMethods.CopyAllButPreserve _
                            OrElse .Method = SyncCommon.RuleMethods.ArchiveReplace Then
                        m_HasRestoreRule = True
                    ElseIf (.Method = SyncCommon.RuleMethods.ArchReplace _
                            OrElse .Method = SyncCommon.RuleMethods.Journal _
                            OrElse .Method = SyncCommon.RuleMethods.MultiWay _
                            OrElse .Method = SyncCommon.RuleMethods.MultiWayFirst _
                            OrElse .Method = SyncCommon.RuleMethods.MultiWayLast _
                            OrElse .Method = SyncCommon.RuleMethods.Mirror _
                            OrElse .Method = SyncCommon.RuleMethods.ArchDelete _
                            OrElse .Method = SyncCommon.RuleMethods.Refresh _
                            OrElse .Method = SyncCommon.RuleMethods.RecentMaster) Then
                        bHasDeleteRuleWWalk = True
                    End If
                    'Copy rule retry controls
                    .RetryBusyCount = rr.RetryBusyCount
                    .RetryBusyWait = rr.RetryBusyWait
                    .DeleteFileSize = rr.DeleteFileSize
                    .RestoreDate = rr.RestoreDate
                    'This field obtains the prefix or suffix assoc w/ the MigrateObject rule
                    .MigratedSharePrefix = ""
                    .MigratedShareSuffix = ""
                    ' If both prefix and suffix flags are set, the prefix wins and the suffix
                    ' stays empty. The same applies to users and groups below.
                    If (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseSharePrefix) Then
                        .MigratedSharePrefix = rr.NewShareName
                    ElseIf (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseShareSuffix) Then
                        .MigratedShareSuffix = rr.NewShareName
                    End If
                    .MigratedUserPassword = rr.MigratedUserPassword
                    .MigratedUserPrefix = ""
                    .MigratedUserSuffix = ""
                    If (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseUserPrefix) Then
                        .MigratedUserPrefix = rr.NewUserName
                    ElseIf (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseUserSuffix) Then
                        .MigratedUserSuffix = rr.NewUserName
                    End If
                    .MigratedGroupSuffix = ""
                    .MigratedGroupPrefix = ""
                    If (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseGroupPrefix) Then
                        .MigratedGroupPrefix = rr.NewGroupName
                    ElseIf (.Flags2 And SyncCommon.RulesFlags2.RuleQual_UseGroupSuffix) Then
                        .MigratedGroupSuffix = rr.NewGroupName
                    End If


                    If (m_RelItem.HasArchiveRoots) Then
                        .ArchiveRuleId = rr.ArchiveRuleId
                    Else
                        .ArchiveRuleId = 0
                    End If
                    If (.ArchiveRuleId <> 0) Then
                        'Insure ArchiveRuleSet is instantiated. Performance hit is only suffered once, when
                        ' rule id is first requested.
                        If (cArchiveRuleSet Is Nothing) Then
                            cArchiveRuleSet = New ArchiveRuleSet
                        End If
                    Else
                        'Turn off ArchiveRuleQualifiers when rule Id is 0 (Default Archive Methodology)
                        .Flags = .Flags And Not (SyncCommon.RulesFlags.RuleQual_ArchGenerationLimit _
                                                  Or SyncCommon.RulesFlags.RuleQual_ArchIgnoreReadErr _
                                                  Or SyncCommon.RulesFlags.RuleQual_ProcessSecDataStreams)
                    End If
                    If ((.Flags And SyncCommon.RulesFlags.RuleQual_ExtAttr) <> 0) Then
                        ' ExtAttrInARule is only ever set here, never cleared.
                        ExtAttrInARule = True
                    End If


                    .PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity
                    If (.Flags And SyncCommon.RulesFlags.RuleQual_IncludePermissions) <> 0 Then .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyPermissions
                    If (.Flags And SyncCommon.RulesFlags.RuleQual_IncludeAuditing) <> 0 Then .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyAuditing
                    If (.Flags And SyncCommon.RulesFlags.RuleQual_IncludeOwner) <> 0 Then .PermissionMask = .PermissionMask Or RuleItem.PermissionMaskEnum.RuleCopyOwner
                    ' SecurityRequired accumulates the union of permission bits across all
                    ' rules.
                    If (CInt(.PermissionMask) <> 0) Then
                        m_HasRuleProcessingSecurity = True
                        m_SecurityRequired = m_SecurityRequired Or .PermissionMask
                    End If

                    Dim Include As WinAPIs.FileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                    ' HasQualifiers is set when any filter differs from the defaults: size
                    ' limits, no subfolders, excluded attributes, an include mask missing
                    ' hidden, system or normal, folder attribute filters, or a date range set
                    ' below.
                    .HasQualifiers = .DeleteFileSize <> 0 OrElse Not .DoSubs OrElse .ExcludeAttr <> 0 OrElse (.IncludeAttr And Include) <> Include OrElse
                        ((.FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 AndAlso ((.FolderIncludeAttr And Include) <> Include OrElse .FolderExcludeAttr <> 0)) OrElse
                        .FilterFileSize <> 0

                    dtLow = rr.DateLow
                    dtHigh = rr.DateHigh
                    ts = dtHigh - dtLow
                    ' Dates no more than one minute apart are treated as unset. Both revert to
                    ' the 1/1/1900 sentinel and the relative flag is cleared on the data row
                    ' itself.
                    If System.Math.Abs(ts.TotalMinutes) <= 1 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg($"Ignoring bad rule dates. LowDate={dtLow}, HighDate={dtHigh}", True, True)
                        End If
                        dtLow = #1/1/1900#
                        dtHigh = #1/1/1900#
                        rr.DateRelative = False
                    End If
                    If rr.DateRelative Then
                        .HasQualifiers = True
                        .IsDateQualified = True
                        .DateRelative = True
                        ' Relative dates are stored as offsets from 1/1/1900. A stored
                        ' 1/2/1900 means 86400 seconds, that is one day before now.
                        .RelDateHigh = (dtHigh - #1/1/1900#).TotalSeconds
                        .RelDateLow = (dtLow - #1/1/1900#).TotalSeconds
                        'Set dates to calculated dates to minimize processing impact during the search activity.
                        dtLow = Now.AddSeconds(-.RelDateLow)
                        dtHigh = Now.AddSeconds(-.RelDateHigh)
                    Else
                        If dtHigh = #1/1/1900# Then
                            ' An unset high date becomes an open upper bound of 12/31/2099.
                            dtHigh = #12/31/2099# 'High-Date was not selected
                        Else
                            .HasQualifiers = True
                            .IsDateQualified = True
                        End If
                        If dtLow <> #1/1/1900# Then  'Low-Date was selected
                            .HasQualifiers = True
                            .IsDateQualified = True
                        End If
                    End If

                    Dim dt As DateTime
                    'Insure that the specified date range is valid. 
                    If (dtLow > dtHigh) Then
                        'The dates weren't added in the correct order - swap them!
                        dt = dtLow
                        dtLow = dtHigh
                        dtHigh = dt
                    End If
                    'Set the selected DateHigh to the next day at midnight when the user has set the date / time to midnight.
                    If dtHigh = dtHigh.Date Then
                        dtHigh = dtHigh.AddDays(1)
                    End If
                    If dtLow > dtHigh Then
                        'The dates weren't added in the correct order - swap them!
                        dt = dtLow
                        dtLow = dtHigh
                        dtHigh = dt
                    End If
                    'Specify that both dates are LocalTime, then convert to utc time
                    dt = DateTime.SpecifyKind(dtLow, DateTimeKind.Local)
                    .DateLow = dt.ToFileTimeUtc()
                    dt = DateTime.SpecifyKind(dtHigh, DateTimeKind.Local)
                    .DateHigh = dt.ToFileTimeUtc()
                End With
                rsRelationRulePaths = New DataView(cSyncDBAccess.Tables.RelationRulePaths, "RelationId=" & m_RelItem.ID & " and RuleNumber=" & rr.RuleNumber, "RootNumber", DataViewRowState.CurrentRows)
                m_Rules(iRules).NumDestRoots = 0
                m_Rules(iRules).iSourceRoot = 0
                For Each drvPath As DataRowView In rsRelationRulePaths
                    Dim rrp As DBTables.RelationRulePathsRow = DirectCast(drvPath.Row, DBTables.RelationRulePathsRow)
                    'This maintains compatibilty with the original 2.x releases. 'Also used to map new SyncBidirectional into old SyncRefresh functionality mapping
                    If (m_Rules(iRules).Method = SyncCommon.RuleMethods.Refresh OrElse m_Rules(iRules).Method = SyncCommon.RuleMethods.Journal) Then
                        ' For Refresh and Journal rules, source roots (Action 4) are also
                        ' marked as replicas of the source in the in-memory row.
                        If (rrp.Action = 4 AndAlso (rrp.Flags And SyncCommon.RuleIncludeRootFlags.ReplicaOfSource) = 0) Then
                            rrp.Flags = rrp.Flags Or SyncCommon.RuleIncludeRootFlags.ReplicaOfSource
                        End If
                    End If
                    'Determine the root type: Action=5 Replica or Action=4 or 17 (source/both ends source)
                    If (rrp.Action = 4 OrElse rrp.Action = 17) Then
                        ' For Archive rules, a source root is rewritten in the database as a
                        ' replica target (Action 5), added as a destination, and skips the
                        ' remaining root checks.
                        If (m_Rules(iRules).Method = SyncCommon.RuleMethods.Archive) Then
                            cAdoNet.ExecuteCmd("Update RelationRulePaths Set [Action]=" & CByte(5) & ", Flags=" & (rrp.Flags Or SyncCommon.RuleIncludeRootFlags.ReplicaOfSource) & " Where RelationId=" & m_RelItem.Id & " And RuleNumber=" & iRules &
                                               " And [Action]=" & CByte(4), CommandType.Text, 600, Nothing, Nothing, Nothing, False)  'Target Replica
                            m_Rules(iRules).NumDestRoots += 1
                            m_Rules(iRules)(m_Rules(iRules).NumDestRoots) = m_RelItem.Roots.RootMap(rrp.RootNumber)
                            GoTo NextRootRow
                        End If
                    End If
                    If ((rrp.Flags And SyncCommon.RuleIncludeRootFlags.IncludeAsDestination) <> 0) Then
                        m_Rules(iRules).NumDestRoots += 1
                        m_Rules(iRules)(m_Rules(iRules).NumDestRoots) = m_RelItem.Roots.RootMap(rrp.RootNumber)
                        'Insure the source <Source ID> is available for all calls to RuleItem.TestOptionForIDs
                        If ((m_Rules(iRules).Method = SyncCommon.RuleMethods.Refresh OrElse m_Rules(iRules).Method = SyncCommon.RuleMethods.Journal) AndAlso rrp.Action = 4) Then
                            m_Rules(iRules).iSourceRoot = m_RelItem.Roots.RootMap(rrp.RootNumber)
                        End If
                    ElseIf (rrp.Action = 4 OrElse rrp.Action = 17) Then
                        m_Rules(iRules).iSourceRoot = m_RelItem.Roots.RootMap(rrp.RootNumber)
                    End If
NextRootRow:
                Next drvPath
                rsRelationRulePaths.Dispose()
                rsRelationRulePaths = Nothing
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(m_Rules(iRules).DisplayRule(), True, True)
                End If
            Next
            rsRelationRules.Dispose()
            rsRelationRules = Nothing

            ' Restore rules cannot be combined with rules that walk and delete within one job.
            If m_HasRestoreRule Then
                If bHasDeleteRuleWWalk Then
                    Throw New ApplicationException(MELRADEX_Msg(4791))
                End If
            End If

            Initialize = True
        Catch ex2 As Exception
            MELRADEX_AssertErrAttach(ex2, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iPush)
        End Try
    End Function


    Public ReadOnly Property Count As Integer
        'Returns the last index pointer for a rules list.
        Get
            Count = UBound(m_Rules)
        End Get
    End Property

    Public ReadOnly Property HasMultiWayRule As Boolean
        Get
            HasMultiWayRule = m_HasMultiWayRule
        End Get
    End Property

    Public ReadOnly Property HasRestoreRule As Boolean
        Get
            HasRestoreRule = m_HasRestoreRule
        End Get
    End Property

    Public ReadOnly Property HasRuleProcessingSecurity As Boolean
        Get
            HasRuleProcessingSecurity = m_HasRuleProcessingSecurity
        End Get
    End Property

    Public ReadOnly Property SecurityRequired As RuleItem.PermissionMaskEnum
        Get
            SecurityRequired = m_SecurityRequired
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As RuleItem
        Get
            Item = m_Rules(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as any rule's masks include the subfolder, and False when none do.
    ''' </summary>
    Private Function DetermineProcessDir(ByRef NewDirectory As String) As Boolean
        Dim iRule As Integer
        'Assume that this is the first time that this NewDirectory has been encountered (while processing the list of renamed folders)

        For iRule = 1 To Count
            If m_Rules(iRule).FileMasks.MaskIncludesSubfolder(NewDirectory) Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Synchronized locks the whole instance for each call, so only one ProcessFile runs at a
    ''' time per RuleSet.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Function ProcessFile(ByVal FileData As MELRADEXFindDataMember, ByVal FileName As String, ByRef IsParentDir As Boolean, ByRef UnNestDir As Boolean, ByRef RuleNumber As Integer, ByVal ArchiveType As MELRADEXEnums.ArchInternalTypes, ByVal Subfolder As String, ByRef NextRelDate As Date, Optional ByVal ForLocking As Boolean = False) As Boolean
        Dim RetValue As Boolean
        Dim RuleNbr As Integer

        Dim IncludeDir As Boolean

        Dim dRequestedDateLow As DateTime
        Dim dRequestedDateHigh As DateTime
        Dim otv As ThreadVariables = Nothing
        Dim fileAttr As WinAPIs.FileAttributes

        RetValue = False
        NextRelDate = #1/1/1900#
        ' The per-thread cache is keyed by managed thread id. The subfolder test is redone
        ' only when the upper-cased subfolder changes, so the cache ignores case.
        SyncLock m_ThreadDataLock
            If Not m_ThreadData.TryGetValue(System.Threading.Thread.CurrentThread.ManagedThreadId, otv) Then
                otv = New ThreadVariables With {.LastSubfolder = ""}
                m_ThreadData.Add(System.Threading.Thread.CurrentThread.ManagedThreadId, otv)
            End If

            If Subfolder.ToUpperInvariant <> otv.LastSubfolder Then
                otv.LastSubfolder = Subfolder.ToUpperInvariant
                otv.LastProcessDir = Me.DetermineProcessDir(otv.LastSubfolder)
            End If
        End SyncLock
        RuleNumber = 0
        IsParentDir = False
        UnNestDir = False  'When true, the directory is scanned (nested) to see if any file lower
        '                   in the directory tree qualifies for processing.

        Select Case ArchiveType
            ' Stub entries are forced to look like directories, so they follow the directory
            ' path below whatever their real attributes are.
            Case MELRADEXEnums.ArchInternalTypes.CAStub, MELRADEXEnums.ArchInternalTypes.CAStubFolder   'Call ignores all rules as processing is based on stub file existing...
                FileData.dwFileAttributes = CInt(FileData.dwFileAttributes) Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY
            Case Else
        End Select

        fileAttr = FileData.dwFileAttributes
        fileAttr = fileAttr Xor WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
        IncludeDir = (CInt(fileAttr) And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0
        ' Files in a subfolder that no rule covers are rejected without running the rule loop.
        ' Directories are always tested.
        If (otv.LastProcessDir) OrElse IncludeDir Then
            ' The loop does not stop at the first match. RuleNumber ends up as the
            ' highest-numbered rule that qualifies, so later rules take precedence over
            ' earlier ones.
            For RuleNbr = 1 To Count
                If (IncludeDir) Then
                    ' A directory that matches any rule's directory masks skips the file
                    ' checks and goes straight to the qualifier checks below.
                    If (m_Rules(RuleNbr).FileMasks.TestDirMasks(FileName, IsParentDir, m_Rules(RuleNbr).Method = SyncCommon.RuleMethods.DeleteSelection, otv.LastSubfolder)) Then GoTo NextStepRecurse
                    Continue For
                Else
                    IsParentDir = False
                    ' A file qualifies only if this rule covers its subfolder and its name
                    ' matches the file masks. When testing for locking, names starting with
                    ' "~$" also qualify for any rule except DeleteSelection.
                    If (Not (m_Rules(RuleNbr).FileMasks.MaskIncludesSubfolder(otv.LastSubfolder) AndAlso (m_Rules(RuleNbr).FileMasks.TestFileMasks(FileName) OrElse (ForLocking AndAlso FileName.StartsWith("~$") AndAlso m_Rules(RuleNbr).Method <> SyncCommon.RuleMethods.DeleteSelection)))) Then
                        Continue For
                    End If
                End If
NextStepRecurse:

                If (IncludeDir) Then
                    'The parent dir flag is cleared for a delete-selection rule that processes subfolders.
                    If (m_Rules(RuleNbr).Method = SyncCommon.RuleMethods.DeleteSelection AndAlso m_Rules(RuleNbr).FileMasks.ProcessSubDirs) Then
                        IsParentDir = False
                    End If

                    ' With a size or date limit, these methods qualify individual files only,
                    ' never the directory itself.
                    If (m_Rules(RuleNbr).Method = SyncCommon.RuleMethods.DelDupFiles OrElse m_Rules(RuleNbr).Method = SyncCommon.RuleMethods.ArchDelete) AndAlso (m_Rules(RuleNbr).FilterFileSize <> 0 OrElse m_Rules(RuleNbr).IsDateQualified) Then
                        'A DelDupFiles or ArchDelete rule with file size or date limitations does not qualify the directory.
                        Continue For
                    ElseIf (m_Rules(RuleNbr).FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                        ' Allow rule qualifiers to over-ride included/excluded folder attr settings.
                        ' These attributes may change between copies, therefore may not be duplicated.
                        If (fileAttr And (WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)) = 0 Then fileAttr = fileAttr Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL
                        Dim MaskAttr As WinAPIs.FileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY Or
                            WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_REPARSE_POINT Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_OFFLINE Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED
                        fileAttr = fileAttr And MaskAttr
                        ' Only attributes in MaskAttr count. The folder needs at least one
                        ' included attribute and none of the excluded ones.
                        If (Not ((fileAttr And (m_Rules(RuleNbr).FolderIncludeAttr And MaskAttr)) <> 0)) Then
                            Continue For
                        ElseIf ((fileAttr And (m_Rules(RuleNbr).FolderExcludeAttr And MaskAttr)) <> 0) Then
                            Continue For
                        End If
                    End If
                Else
                    ' Files with none of hidden, read-only or system are treated as NORMAL, so
                    ' an include mask containing NORMAL matches ordinary files.
                    If (fileAttr And (WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)) = 0 Then fileAttr = fileAttr Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_NORMAL

                    If (fileAttr And m_Rules(RuleNbr).IncludeAttr) = 0 _
                            OrElse (fileAttr And m_Rules(RuleNbr).ExcludeAttr) <> 0 Then
                        Continue For 'File attributes do not qualify for this rule
                    End If

                    'Qualify the date processing
                    If (0 <> FileData.ftLastWriteTime) Then
                        Dim dtDateLow As Long = m_Rules(RuleNbr).DateLow
                        Dim dtDateHigh As Long = m_Rules(RuleNbr).DateHigh
                        If (m_Rules(RuleNbr).DateRelative) Then
                            ' Relative windows are recomputed from the current UTC time on
                            ' every call, so a file's eligibility moves with the clock rather
                            ' than with the time the rules were loaded.
                            dRequestedDateLow = Date.UtcNow.AddSeconds(-m_Rules(RuleNbr).RelDateLow)
                            dRequestedDateHigh = Date.UtcNow.AddSeconds(-m_Rules(RuleNbr).RelDateHigh)
                            If (dRequestedDateLow > dRequestedDateHigh) Then
                                'Reversed dates must be swapped to low-high in order for processing to occur properly.
                                Dim dTemp As Date = dRequestedDateHigh
                                dRequestedDateHigh = dRequestedDateLow
                                dRequestedDateLow = dTemp
                            End If
                            dtDateLow = dRequestedDateLow.ToFileTime
                            dtDateHigh = dRequestedDateHigh.ToFileTime
                        End If
                        ' The date window is half-open: a write time equal to DateLow
                        ' qualifies, but one equal to DateHigh does not. A zero write time
                        ' skips the date test entirely.
                        If (FileData.ftLastWriteTime < dtDateLow) OrElse (FileData.ftLastWriteTime >= dtDateHigh) Then
                            'We will want to look at this file again later, when its date has 
                            'fallen into the scope of our rule.

                            If m_Rules(RuleNbr).DateRelative AndAlso Date.Compare(Date.UtcNow, dRequestedDateLow) > 0 Then
                                'Return the next date for test eligibility of a relative date rule.
                                '  This field is easy to understand with this example:
                                '  A rule is set to archive files with a relative lastmodify date of between 1 to 2 years ago.
                                '  The calculation is based on the equation: Next Qualification Date = CurrentDateTime + (FileItem.ModifyDate - RequestedDateHigh)
                                NextRelDate = Date.UtcNow + (Date.FromFileTimeUtc(FileData.ftLastWriteTime) - dRequestedDateHigh)
                            End If
                            Continue For
                        End If
                    End If
                End If

                'Use the qualifying rule to set the RuleNumber.
                RuleNumber = RuleNbr
            Next

            If (IncludeDir) Then
                ' Nesting into a directory is needed when it is only a parent of a matched
                ' path, or when the qualifying rule processes subfolders.
                UnNestDir = IsParentDir OrElse (RuleNumber <> 0 AndAlso m_Rules(RuleNumber).DoSubs)
                ' A directory matched directly by a DeleteSelection rule is handled as a whole
                ' and is not nested into.
                If (RuleNumber <> 0 AndAlso Not IsParentDir AndAlso m_Rules(RuleNumber).Method = SyncCommon.RuleMethods.DeleteSelection) Then UnNestDir = False  'A rule was defined for the directory.
                'A non-parent dir had a rule set for a delete-selection rule
            End If

            ' A file that failed only the relative-date test still returns True through
            ' NextRelDate, so the caller keeps it for a later pass.
            RetValue = RetValue OrElse UnNestDir OrElse IsParentDir OrElse RuleNumber > 0 OrElse NextRelDate <> #1/1/1900#

            'Log and quickly determine IncludeDir calls...
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If (IncludeDir) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("ProcessFile=" & RetValue & ", " &
                                           "UnNestDir=" & UnNestDir & ", " &
                                           "IsParentDir=" & IsParentDir & ", " &
                                           "RuleNumber=" & RuleNumber, True, True)
                End If
            End If 'cSPI.cSPILog.LogIsActive
        End If 'LastProcessDir OrElse IncludeDir 

        Return RetValue
    End Function

    ''' <summary>
    ''' Mirror, ArchReplace and MultiWay rules can each make the folder qualify. The result is
    ''' False when there are no such rules.
    ''' </summary>
    Public Function TestSubFolder(ByRef NewDirectory As String) As Boolean
        Dim RuleNumber As Integer
        'Since rule methods supported for folder rename only return backup folders that are identically
        ' named with the proposed new folder name, we must take into account if files will fall within
        ' the scope of a folder that has been renamed.
        'Rule methods for rename include copy operations and delete operations. For copy oeprations
        ' any qualified singular include-folder operation that qualifies also means that destination
        ' folders matching the muster should be present for all added or renamed source folders.
        ' But for deleted folder rules, if one rule qualifies, and an auto-location on the
        ' destination occurs with the same folder name, the folder is not to be deleted during a
        ' refresh or bi-directional job. For this reason, all rules must fail to allow a delete.

        TestSubFolder = False
        For RuleNumber = 1 To Count
            If (m_Rules(RuleNumber).Method = SyncCommon.RuleMethods.Mirror _
                    Or m_Rules(RuleNumber).Method = SyncCommon.RuleMethods.ArchReplace _
                    Or m_Rules(RuleNumber).Method = SyncCommon.RuleMethods.MultiWay) Then
                TestSubFolder = TestSubFolder Or _
                m_Rules(RuleNumber).FileMasks.TestSubFolder(NewDirectory)
            ElseIf (m_Rules(RuleNumber).Method = SyncCommon.RuleMethods.DeleteSelection) Then
                TestSubFolder = TestSubFolder And Not _
                m_Rules(RuleNumber).FileMasks.TestSubFolder(NewDirectory)
            End If
        Next
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        'Call to dispose the FileMasks and Rules in the rulesets. Used primarily as a memory aid.
        Dispose(False)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' A call from finalization only logs. Otherwise the job reference is dropped and each rule
    ''' is disposed and its slot cleared, so the method can run more than once.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Const RoutineName As String = "Dispose"

        Dim iPush As Integer
        Dim indexRule As Integer

        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("RuleSet.Finalize called", True, True) 'Typically used to log memory optimization.
                Exit Sub
            End If
            iPush = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)

            m_RelItem = Nothing
            For indexRule = 1 To UBound(m_Rules)
                If (m_Rules(indexRule) IsNot Nothing) Then
                    m_Rules(indexRule).Dispose()
                    m_Rules(indexRule) = Nothing
                End If
            Next
            cMELRADEX.MELRADEX_RoutinePop(iPush)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

    ''' <summary>
    ''' Any MultiWay, Archive, CopyAll, CopyAllButPreserve or ArchiveReplace rule requires a
    ''' full scan instead of the journal. The result is computed on the first read and cached
    ''' after that.
    ''' </summary>
    Public ReadOnly Property MustScanRelation As Boolean
        'Verify whether the relation has been set with an incompatible rule.
        Get
            Static s_MustScanRelationProcessed As Boolean
            Static s_MustScanRelation As Boolean
            Try
                If Not s_MustScanRelationProcessed Then
                    s_MustScanRelationProcessed = True
                    For iRule = 1 To UBound(m_Rules)
                        If m_Rules(iRule).Method = SyncCommon.RuleMethods.MultiWay _
                                OrElse m_Rules(iRule).Method = SyncCommon.RuleMethods.Archive _
                                OrElse m_Rules(iRule).Method = SyncCommon.RuleMethods.CopyAll _
                                OrElse m_Rules(iRule).Method = SyncCommon.RuleMethods.CopyAllButPreserve _
                                OrElse m_Rules(iRule).Method = SyncCommon.RuleMethods.ArchiveReplace Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Must scan Job and cannot use Journal because Rule=" & m_Rules(iRule).Method.ToString(), True, True)
                            s_MustScanRelation = True
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            End Try
            Return s_MustScanRelation
        End Get
    End Property
End Class
