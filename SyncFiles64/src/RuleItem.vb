' Holds one sync rule's settings: its method, source and destination root indexes, file and folder
' attribute filters, masks, size and date limits, busy retry values, security copy mask and
' migration naming strings. Most members are plain properties or public fields that a caller fills
' in. Behavior comes from AllowTruncateDelete, which combines the folder include attributes, the
' method, the file masks and HasQualifiers, and from DestRoots, which grows its backing array in
' chunks. DisplayRule renders everything as multi-line text and calls AllowTruncateDelete, so
' logging a rule also logs its truncate-delete reason. Dispose drops the file mask reference,
' while the FromFinalize branch only logs.
Imports SyncCommonLib
Imports MELRADEXEnumLib.WinAPIs

Friend Class RuleItem
    Implements IDisposable

    <Flags()>
    Public Enum PermissionMaskEnum As Int32
        RuleCopyNoSecurity = 0 'Copy files but do not set any security. Destination permissions can not be set to source permissions using this setting.
        RuleCopyPermissions = 1 'Copy security descriptor, basic owner/rights
        RuleCopyAuditing = 2 'Copy security, try to copy primary object owner, and apply SACL -- throwing away any existing SACL
        RuleCopyOwner = 4 'Copy security and primary object owner
        ''' <summary>
        ''' The value 7 is 1 Or 2 Or 4, so this member sets all three copy bits at once.
        ''' </summary>
        RuleCopyAllSecurityObj = 7 'Copy all objects, basic owner/rights and primary object owner and SACL
    End Enum
    ''' <summary>Bits of the rule's Flags beyond its qualifiers (SyncCommon.RulesFlags).</summary>
    <Flags()>
    Public Enum RuleFlags As Int64
        ''' <summary>
        ''' &amp;H200000000 is bit 33, which lies beyond Int32, so this enum has to be Int64.
        ''' </summary>
        DeleteExtraPaths = &H200000000L 'The journal monitor removes paths the rule does not hold
    End Enum
    ''' <summary>Bits of the rule's Flags2 beyond its naming qualifiers (SyncCommon.RulesFlags2) for migration.</summary>
    <Flags()>
    Public Enum Flags2Enum As Int32
        MigrateSameStation = &H40 'Migrate the share of the source to the destination computer
        MigrateEnableRule = &H80 'The migrated share enables the rule
    End Enum
    ''' <summary>Bits of the rule's Flags2 for the copy of a file.</summary>
    <Flags()>
    Public Enum RuleFlagsEnum As Int32
        LockCopy = &H100 'Lock the file while it is copied
        AddSecurity = &H200 'Let the copy take the security of its destination folder
    End Enum
    ''' <summary>Bits of a file's actions (FileActions.Flags) that a rule's processing sets.</summary>
    <Flags()>
    Public Enum ActnFlagsEnum As Int32
        CleanStorage = &H2000 'Delete the archive copies of a file no rule holds
    End Enum
    Const ModuleName = "RuleItem"
    ''' <summary>
    ''' This is the step by which pDestRoots grows, and also its first upper bound, so the array
    ''' starts with slots 0 to 10.
    ''' </summary>
    Private Const ChunkSize As Integer = 10

    Private _RuleNumber As Integer
    Private _Flags As SyncCommon.RulesFlags
    ''' <summary>
    ''' Returns True only when folders are included, the method is Delete, Mirror or Migrate, every
    ''' file mask is in TempFileMasks, and HasQualifiers is False. Each failed test writes its
    ''' reason to the log, and the first two tests return at once.
    ''' </summary>
    ReadOnly Property AllowTruncateDelete() As Boolean
        Get
            Dim Result As Boolean
            'If there are any restrictive folder attributes, then no truncate delete is allowed
            If (FolderIncludeAttr And FileAttributes.Directory) = 0 Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("AllowTruncateDelete=False because folders are not included in rule. ", True, True)
                Return False
            End If

            Result = True
            Select Case Method
                Case SyncCommon.RuleMethods.Delete, SyncCommon.RuleMethods.Mirror, SyncCommon.RuleMethods.Migrate
                    'This is the only valid case, just break
                Case Else
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("AllowTruncateDelete=False because rule type is not Delete, Mirror, or Migrate.", True, True)
                    Return False
            End Select

            ' The masks are 1-based and compared in lower case. Masks "*.*" and "-*.TMP" both
            ' pass, while "*.docx" fails. With zero masks the loop does not run and Result stays
            ' True.
            For i As Integer = 1 To FileMasks.FileMaskCount
                If Not TempFileMasks.Contains(FileMasks(i).ToLower) Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("AllowTruncateDelete=False because of file masks.", True, True)
                    Result = False
                    Exit For
                End If
            Next

            'Check other parameters than file masks.
            If Result AndAlso HasQualifiers Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("AllowTruncateDelete=False because rule has attribute or other qualifiers.", True, True)
                Result = False
            End If

            Return Result
        End Get
    End Property

    Property RuleNumber() As Integer
        Get
            Return _RuleNumber
        End Get
        Set(ByVal RuleNum As Integer)
            _RuleNumber = RuleNum
        End Set
    End Property

    Property Flags() As SyncCommon.RulesFlags
        Get
            Return _Flags
        End Get
        Set(ByVal Fl As SyncCommon.RulesFlags)
            _Flags = Fl
        End Set
    End Property

    Property Flags2() As SyncCommon.RulesFlags2
        Get
            Return _Flags2
        End Get
        Set(ByVal Fl As SyncCommon.RulesFlags2)
            _Flags2 = Fl
        End Set
    End Property

    Dim _HasQualifiers As Boolean
    Property HasQualifiers() As Boolean
        Get
            Return _HasQualifiers
        End Get
        Set(ByVal value As Boolean)
            _HasQualifiers = value
        End Set
    End Property

    Dim _IsDateQualified As Boolean
    Property IsDateQualified() As Boolean
        Get
            Return _IsDateQualified
        End Get
        Set(ByVal value As Boolean)
            _IsDateQualified = value
        End Set
    End Property

    ReadOnly Property MultiWayRule() As Boolean
        Get
            ' Looks up the definition registered for the current Method in Globals.RuleDefs and
            ' compares its direction with eMulti.
            Return Globals.RuleDefs.Item(Method).Direction = RuleDefinition.SyncDirections.eMulti
        End Get
    End Property
    Private _FileMasks As RuleMasks
    Property FileMasks() As RuleMasks
        Get
            Return _FileMasks
        End Get
        Set(ByVal value As RuleMasks)
            _FileMasks = value
        End Set
    End Property

    Property DoSubs() As Boolean
        Get
            Return _DoSubs
        End Get
        Set(ByVal Value As Boolean)
            _DoSubs = Value
        End Set
    End Property

    Property Method() As SyncCommon.RuleMethods
        Get
            Return _Method
        End Get
        Set(ByVal Value As SyncCommon.RuleMethods)
            _Method = Value
        End Set
    End Property

    Property IncludeAttr() As FileAttributes
        Get
            Return _IncludeAttr
        End Get
        Set(ByVal Value As FileAttributes)
            _IncludeAttr = Value
        End Set
    End Property

    Property ExcludeAttr() As FileAttributes
        Get
            Return _ExcludeAttr
        End Get
        Set(ByVal Value As FileAttributes)
            _ExcludeAttr = Value
        End Set
    End Property

    Property ForceAttrOn() As FileAttributes
        Get
            Return _ForceAttrOn
        End Get
        Set(ByVal Value As FileAttributes)
            _ForceAttrOn = Value
        End Set
    End Property

    Property ForceAttrOff() As FileAttributes
        Get
            Return _ForceAttrOff
        End Get
        Set(ByVal Value As FileAttributes)
            _ForceAttrOff = Value
        End Set
    End Property

    Property FolderIncludeAttr() As FileAttributes
        Get
            Return _FolderIncludeAttr
        End Get
        Set(ByVal Value As FileAttributes)
            _FolderIncludeAttr = Value
        End Set
    End Property

    Property FolderExcludeAttr() As FileAttributes
        Get
            Return _FolderExcludeAttr
        End Get
        Set(ByVal Value As FileAttributes)
            _FolderExcludeAttr = Value
        End Set
    End Property

    Property FolderForceAttrOn() As FileAttributes
        Get
            Return _FolderForceAttrOn
        End Get
        Set(ByVal Value As FileAttributes)
            _FolderForceAttrOn = Value
        End Set
    End Property

    Property FolderForceAttrOff() As FileAttributes
        Get
            Return _FolderForceAttrOff
        End Get
        Set(ByVal Value As FileAttributes)
            _FolderForceAttrOff = Value
        End Set
    End Property

    Dim _Flags2 As SyncCommon.RulesFlags2

    Private _DoSubs As Boolean
    Private _Method As SyncCommon.RuleMethods
    Private _IncludeAttr As FileAttributes
    Private _ExcludeAttr As FileAttributes
    Private _ForceAttrOn As FileAttributes
    Private _ForceAttrOff As FileAttributes
    Private _FolderIncludeAttr As FileAttributes
    Private _FolderExcludeAttr As FileAttributes
    Private _FolderForceAttrOn As FileAttributes
    Private _FolderForceAttrOff As FileAttributes
    Public iSourceRoot As Short
    ''' <summary>
    ''' Declared with upper bound ChunkSize, so indexes 0 to 10 exist. DisplayRule reads only 1 to
    ''' NumDestRoots, so slot 0 is never printed.
    ''' </summary>
    Private pDestRoots(ChunkSize) As Integer
    ''' <summary>
    ''' The DestRoots setter does not update this count. Whoever fills the roots must keep it in
    ''' step, or DisplayRule will print too few roots or read past the array.
    ''' </summary>
    Public NumDestRoots As Integer
    Public RetryBusyCount As Integer
    Public RetryBusyWait As Double
    Public FilterFileSize As Long
    Public DeleteFileSize As Long
    Public PermissionMask As PermissionMaskEnum
    ''' <summary>
    ''' DisplayRule converts DateLow and DateHigh with FromFileTimeUtc, so they hold file-time ticks
    ''' in UTC. DisplayRule prints them only when DateRelative is False; otherwise it prints
    ''' RelDateLow and RelDateHigh instead.
    ''' </summary>
    Public DateLow As Long
    Public DateHigh As Long
    Public DateRelative As Boolean
    Public RelDateLow As Double
    Public RelDateHigh As Double
    ''' <summary>
    ''' These are the lowercase masks that AllowTruncateDelete accepts. Any rule mask outside this
    ''' list, after lowercasing, denies truncate delete. The array is Shared, so all instances use
    ''' the same list.
    ''' </summary>
    Private Shared TempFileMasks As String() = {"*", "*.*", "-*.tmp", "-~*.doc", "-~$*.doc?", "-~$*.xls?", "-~$*.ppt?", "-*.bak", "-*.dwl"}

    Public ArchiveRuleId As Integer
    Public RestoreDate As Date
    Public MigratedSharePrefix As String
    Public MigratedShareSuffix As String
    Public MigratedUserPassword As String
    Public MigratedUserPrefix As String
    Public MigratedUserSuffix As String
    Public MigratedGroupPrefix As String
    Public MigratedGroupSuffix As String

    ''' <summary>
    ''' Builds the rule's settings as lines separated by vbCrLf. If any step throws, the error is
    ''' reported and the text built up to that point is returned, not an empty string.
    ''' </summary>
    Public Function DisplayRule() As String
        Dim Dest As System.Text.StringBuilder = New System.Text.StringBuilder(512)
        Dim i As Integer
        Try
            Dest.Append("--Rule #")
            Dest.Append(RuleNumber)
            Dest.Append("  Method=")
            Dest.Append(Method.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("IdxSource=")
            Dest.Append(iSourceRoot)
            Dest.Append(", DestIndexes=")
            ' Destination indexes are joined with commas. For example, NumDestRoots = 2 with slots
            ' 1 and 2 holding 3 and 5 gives "3,5".
            For i = 1 To NumDestRoots
                If (i > 1) Then
                    Dest.Append(",")
                End If
                Dest.Append(pDestRoots(i))
            Next
            Dest.Append(vbCrLf)
            Dest.Append("DoSubs=")
            Dest.Append(DoSubs)
            Dest.Append(", SubFolders=")
            ' After Dispose, FileMasks is Nothing, so this line throws into the Catch and the
            ' returned text ends after the DoSubs value.
            Dest.Append(FileMasks.AllDirMasks)
            Dest.Append(vbCrLf)
            ' Reading AllowTruncateDelete here also writes its log messages, so each call to
            ' DisplayRule can add a log line.
            Dest.AppendFormat("AllowTruncateDelete={0}", AllowTruncateDelete)
            Dest.Append(", FileMasks=")
            Dest.Append(FileMasks.AllFileMasks)
            Dest.Append(vbCrLf)
            Dest.Append("IncludeAttr=")
            Dest.Append(IncludeAttr.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("ExcludeAttr=")
            Dest.Append(ExcludeAttr.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("ForceAttrOn=")
            Dest.Append(ForceAttrOn.ToString)
            Dest.Append(", ForceAttrOff=")
            Dest.Append(ForceAttrOff.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("FolderIncludeAttr=")
            Dest.Append(FolderIncludeAttr.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("FolderExcludeAttr=")
            Dest.Append(FolderExcludeAttr.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("FolderForceAttrOn=")
            Dest.Append(FolderForceAttrOn.ToString)
            Dest.Append(", FolderForceAttrOff=")
            Dest.Append(FolderForceAttrOff.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("FilterFileSize=")
            Dest.Append(FilterFileSize)
            Dest.Append(", DeleteFileSize=")
            Dest.Append(DeleteFileSize)
            Dest.Append(vbCrLf)
            Dest.Append("PermissionMask=")
            Dest.Append(PermissionMask.ToString)
            Dest.Append(", RetryBusyCount=")
            Dest.Append(RetryBusyCount.ToString)
            Dest.Append(", RetryBusyWait=")
            Dest.Append(RetryBusyWait.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("ArchiveRuleId=")
            Dest.Append(ArchiveRuleId.ToString)
            Dest.Append(", RestoreDate=")
            Dest.Append(RestoreDate.ToString)
            Dest.Append(vbCrLf)
            Dest.Append("HasQualifiers=")
            Dest.Append(HasQualifiers.ToString)
            Dest.Append(", DateRelative=")
            Dest.Append(DateRelative.ToString)
            ' DateRelative chooses which pair of date fields is shown, matching which pair the
            ' rule holds.
            If DateRelative Then
                Dest.Append(", RelDateLow=")
                Dest.Append(RelDateLow.ToString)
                Dest.Append(", RelDateHigh=")
                Dest.Append(RelDateHigh.ToString)
            Else
                Dest.Append(", UTC DateLow=")
                Dest.Append(Date.FromFileTimeUtc(DateLow).ToString)
                Dest.Append(", UTC DateHigh=")
                Dest.Append(Date.FromFileTimeUtc(DateHigh).ToString)
            End If
            Dest.Append(vbCrLf)
            Dest.AppendFormat("Flags={0}, Flags2={1}", Flags.ToString, Flags2.ToString)
        Catch ex As Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
        End Try
        Return Dest.ToString
    End Function

    ''' <summary>
    ''' This is the default property, so an instance can be indexed directly as Rule(i). The getter
    ''' does no growth, so reading past the current bound throws IndexOutOfRangeException.
    ''' </summary>
    Default Property DestRoots(ByVal Index As Integer) As Integer
        Get
            Return pDestRoots(Index)
        End Get
        Set(ByVal value As Integer)
            ' Growth happens once the index reaches the current bound and adds one chunk. With an
            ' upper bound of 10, setting index 10 grows the array to 20 before storing. Index 25
            ' would grow it only to 20 and still fall outside, so indexes must arrive no more than
            ' one chunk past the bound.
            If Index >= UBound(pDestRoots) Then
                ReDim Preserve pDestRoots(UBound(pDestRoots) + ChunkSize)
            End If
            pDestRoots(Index) = value
        End Set
    End Property

#Region "IDisposable"
    ''' <summary>
    ''' Passes False to take the managed cleanup path, then suppresses finalization because cleanup
    ''' has already run.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' When FromFinalize is True, the method only logs, and only if the message manager is still
    ''' initialized. When it is False, it releases FileMasks between a RoutinePush and its matching
    ''' RoutinePop.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                If MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("RuleItem.Finalize called", True, True)
            Else
                ' The handle returned by RoutinePush is what RoutinePop needs to close the same
                ' routine entry.
                Dim ThisRtn As Integer = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("RuleItem.Dispose", -2)
                'Free Unmanaged objects
                'Free Managed objects
                FileMasks = Nothing
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
            End If
        Catch ex As Exception
            ' Any failure during disposal is reported and then raised as a critical debug notice
            ' rather than rethrown.
            Call MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_DebugNotify("", vbCritical, False)
        End Try
    End Sub

#End Region


End Class
