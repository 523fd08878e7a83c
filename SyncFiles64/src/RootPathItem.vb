''' <summary>One root path of a job: where it is, the agent that serves it and the computer that holds
''' it, its volume and its options from the RootPaths row. Its files are reached through the file I/O
''' service of its agent, one request at a time.</summary>
Friend Class RootPathItem : Implements IDisposable
    Private Const ModuleName As String = "RootPathItem"

    Friend Delegate Sub AsyncReadFolderContents()
    Friend Delegate Sub AsyncBrowseFolderContents()

    Public Property RelItem As JobItem
    ''' <summary>The computer whose agent serves the root.</summary>
    Public Property AgentServer As QuaroTo.MELRADEXServerItem
    ''' <summary>The computer that holds the root: the one a UNC or FTP path names, else the agent's.</summary>
    Public Property Server As QuaroTo.MELRADEXServerItem
    Public Property ComService As MELRADEXComServiceSetLib.ComServiceItem
    Public Property Volume As VolumeInfo
    Public Property RootPathInfo As New ZendaTec.MELRADEXPathInfo("")
    ''' <summary>The root number (RootPaths.RootNumber).</summary>
    Public Property PathNum As Short
    ''' <summary>The index of the root in its job's root set.</summary>
    Public Property RootIndex As Integer
    ''' <summary>The root folder, ending with a backslash.</summary>
    Public Property Path As String = ""
    Public Property AltRootPath As String = ""
    Public Property BackupRootPath As String = ""
    Public Property PathUserId As String = ""
    Public Property PathPassword As String = ""
    Public Property BackupPathReg1 As String = ""
    Public Property BackupPathReg2 As String = ""
    Public Property BackupRetention As Integer
    Public Property Flags As MELRADEXEnumLib.MFTEnums.RootPathFlags
    Public Property CreateRoot As Boolean
    Public Property NoDates As Boolean
    Public Property IgnoreCase As Boolean
    Public Property Permissions As Boolean
    Public Property SuprsVolCheck As Boolean
    Public Property DateCreated As Boolean
    Public Property PathFirstUse As Boolean
    Public Property IsArchiveRoot As Boolean
    Public Property ArchiveClean As Boolean
    Public Property FtpPathIsAbsolute As Boolean
    Public Property IsSQLProtectionPath As Boolean
    Public Property IsSQLProtectSource As Boolean
    Public Property SqlAuthorizationType As FenraLia.MELRADEXSql.DBAuthenticationCodes
    Public Property SqlServerName As String = ""
    Public Property SqlDbName As String = ""
    Public Property LastVolumeSerial As Integer
    Public Property LastVolumeName As String = ""
    Public Property FtpProfileId As Integer
    Public Property FTPInfo As ZendaTec.MELRADEXFtpProperties
    Public Property IsFtp As Boolean
    Public Property MonitorDir As Boolean
    Public Property OriginalMonitorDir As Boolean
    Public Property UseChangeJournal As Boolean
    Public Property IsValid As Boolean
    Public Property Validated As Boolean
    Public Property BackupPathIsValid As Boolean
    Public Property ReportedAsOffline As Boolean
    ''' <summary>Set when the root is to be taken out of service; the job does it on the main thread.</summary>
    Public Property InvalidateRequested As Boolean
    Public Property InvalidateForConnectionLoss As Boolean
    ''' <summary>True once the root was found valid.</summary>
    Public Property HadValidConnection As Boolean
    Public Property NextPathRetryTime As Date
    Public Property PathRetries As Integer
    ''' <summary>A subfolder below which this root is not scanned; empty for none.</summary>
    Public Property NoScanSubDir As String = ""
    Public Property ReadFolderException As Exception
    Public Property RootPathParts_NetType As Integer
    Public Property RootPathParts_ServerName As String = ""
    ''' <summary>Event filters of changes the job caused itself end at this time.</summary>
    Public Property SelfGenFilterPurgeTime As Date
    ''' <summary>The cache index of the archive version being read.</summary>
    Public Property CacheNext As Integer
    Public Property SqlDatabase As ZendaTec.MELRADEXSqlDatabase
    Public Property MostRecentFullSQLBackup As ZendaTec.ActionPath

    Private m_ArchiveVersion As ArchiveNativeVersion

    ''' <summary>The root as shown: its path, after its agent's name when WithAgent is True.</summary>
    Default Public ReadOnly Property Item(WithAgent As Boolean) As String
        Get
            If WithAgent AndAlso ComService IsNot Nothing Then Return "[" & ComService.DisplayName(False) & "]" & Path
            Return Path
        End Get
    End Property

    Public ReadOnly Property ComServiceName As String
        Get
            Return If(ComService Is Nothing, "", ComService.DisplayName(False))
        End Get
    End Property

    ''' <summary>True when the root is valid and the folder being processed exists on it.</summary>
    Public ReadOnly Property IsFolderValid As Boolean
        Get
            If Not IsValid Then Return False
            Dim Node As NodeItem = If(RelItem Is Nothing, Nothing, RelItem.CurrentNodeItem)
            Return Node Is Nothing OrElse Not Node.FolderInfoByPath(RootIndex).FolderTested OrElse Node.FolderInfoByPath(RootIndex).FolderExists
        End Get
    End Property

    ''' <summary>The path of the file being processed on this root: the root folder when IncludeRoot,
    ''' the current subfolder, and the file's name on this root when IncludeFile (its historical name
    ''' when UseHistoricalName), or the name of its archive version ArchiveVersion of ArchiveType.</summary>
    Public Function PathFromRoot(Optional IncludeRoot As Boolean = True, Optional IncludeFile As Boolean = True, Optional UseHistoricalName As Boolean = False,
                                 Optional IsSourcePath As Boolean = False, Optional ArchiveVersion As Integer = 0,
                                 Optional ArchiveType As ArchInternalTypes = ArchInternalTypes.None) As String
        Dim Result As String = If(IncludeRoot, Path, "") & If(RelItem Is Nothing OrElse RelItem.CurrentNodeItem Is Nothing, "", RelItem.SubDir)
        If IncludeFile Then
            Dim FileName As String = If(Hist IsNot Nothing AndAlso RootIndex <= UBound(Hist) AndAlso Len(Hist(RootIndex).FileName) > 0, Hist(RootIndex).FileName, ActnFileName)
            If UseHistoricalName AndAlso Len(HistoricalFileName) > 0 Then FileName = HistoricalFileName
            If ArchiveVersion <> 0 Then FileName = ArchiveBuildName(FileName, ArchiveVersion, ArchiveType)
            Result &= FileName
        End If
        Return Result
    End Function

    ''' <summary>Sets up the root once its row is read: its index, job, paths, computer and agent.</summary>
    Public Sub FinishRootPathInit(Index As Integer, RelationItem As JobItem, RootPath As String, AltPath As String, BackupPath As String,
                                  PathServer As QuaroTo.MELRADEXServerItem, Service As MELRADEXComServiceSetLib.ComServiceItem)
        RootIndex = Index
        RelItem = RelationItem
        Path = cMELRADEX.MELRADEX_BackslashAtEnd(RootPath)
        AltRootPath = If(AltPath, "")
        BackupRootPath = If(BackupPath, "")
        Server = PathServer
        ComService = Service
        RootPathInfo = New ZendaTec.MELRADEXPathInfo(Path)
        IsFtp = RootPathInfo.IsURL
    End Sub

    ''' <summary>Expands the environment variables (%NAME%) of the path.</summary>
    Public Sub ReparsePath()
        Path = cMELRADEX.MELRADEX_BackslashAtEnd(Environment.ExpandEnvironmentVariables(Path))
        RootPathInfo = New ZendaTec.MELRADEXPathInfo(Path)
        IsFtp = RootPathInfo.IsURL
    End Sub

    ''' <summary>The FTP server of an FTP root: its address from the path, the login of the root and
    ''' the passive mode and proxy of its FTP profile.</summary>
    Public Sub LoadFTPProfile()
        Dim Profile As New FtpSettings
        Profile.LoadProfile(FtpProfileId)
        Dim Url As New Uri(Path)
        FTPInfo = New ZendaTec.MELRADEXFtpProperties With {
            .IsSftp = Url.Scheme.Equals("sftp", StringComparison.OrdinalIgnoreCase),
            .FtpConnectionType = If(Url.Scheme.Equals("sftp", StringComparison.OrdinalIgnoreCase), ZendaTec.MELRADEXFtpProperties.ConnectionType.Sftp, ZendaTec.MELRADEXFtpProperties.ConnectionType.Ftp),
            .HostName = Url.Host, .PortNumber = If(Url.IsDefaultPort, 0, Url.Port),
            .UserName = PathUserId, .UserPassword = PathPassword,
            .UsePassive = Profile.Passive, .FtpPathIsAbsolute = FtpPathIsAbsolute,
            .ProxyHostName = If(Profile.ProfileID <> 0, Profile.ProxyName, "")}
    End Sub

    ''' <summary>The database of a SQL Server protection root.</summary>
    Public Sub GetSQLDatabase()
        SqlDatabase = New ZendaTec.MELRADEXSqlDatabase With {.DBName = SqlDbName}
    End Sub

    ''' <summary>The physical files of the root's database, for a restore that relocates them.</summary>
    Public Function GetSqlDbFiles() As ZendaTec.SqlFileItem()
        If SqlDatabase Is Nothing OrElse SqlDatabase.FileList Is Nothing Then Return New ZendaTec.SqlFileItem() {}
        Return SqlDatabase.FileList.ToArray
    End Function

    ''' <summary>A request of Action on FileName, addressed to the root's agent with the root's login.</summary>
    Private Function NewRequest(Action As ZendaTec.FileTaskRequest.ActionRequests, FileName As String, IsFolder As Boolean) As ZendaTec.FileTaskRequest
        Dim Request As New ZendaTec.FileTaskRequest(1) With {.FileAction = Action, .IsFolder = IsFolder,
            .ComServiceAccessName = ComService.AccessName, .ComServerName = ComService.ComServerName, .JobDisplayId = ServiceSet.JobDisplayId}
        With Request.ActionPaths(0)
            .ActionResult = ZendaTec.ActionPath.ActionResults.Pending
            .ComServiceAccessName = Request.ComServiceAccessName
            .ComServerName = Request.ComServerName
            .RootIndex = RootIndex
            .FileName = FileName
            .IsFTP = IsFtp
            .FtpProperties = FTPInfo
            .PathUserId = PathUserId
            .PathPassword = PathPassword
            If Server IsNot Nothing Then .ServerName = Server.ServerName : .RequiredPrivileges = Server.PrivilegesNeeded
            If AgentServer IsNot Nothing Then .AgentReg1 = AgentServer.AgentReg1S : .AgentReg2 = AgentServer.AgentReg2S
        End With
        Return Request
    End Function

    ''' <summary>Sends Request to the root's agent and waits for it; True when it completed.</summary>
    Private Function Send(ByRef Request As ZendaTec.FileTaskRequest) As Boolean
        Request = ComService.FileIOFileTaskRequest(Request, True)
        Return Request IsNot Nothing AndAlso Request.ex Is Nothing AndAlso
            (Request.ActionPaths(0).ActionResult = ZendaTec.ActionPath.ActionResults.Completed OrElse Request.ActionPaths(0).ActionResult = ZendaTec.ActionPath.ActionResults.Success)
    End Function

    Public Function DirExists(FolderPath As String) As Boolean
        Return Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.FolderExists, FolderPath, True))
    End Function

    ''' <summary>True when FileName exists in the current folder of the root.</summary>
    Public Function FileExists(FileName As String) As Boolean
        Return Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.FileExists, PathFromRoot(True, False) & FileName, False))
    End Function

    ''' <summary>Reads the directory entry of FilePath into Data (Nothing when there is none); returns
    ''' the Windows error of the read, 0 when it succeeded.</summary>
    Public Function GetFindData(FilePath As String, ByRef Data As ZendaTec.MELRADEXFindDataMember, IncludeSecurity As Boolean,
                                Optional SecurityFlags As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION = 0) As Integer
        Dim Ex As DorleTra.MELRADEXException = Nothing
        Dim Found As ZendaTec.MELRADEXFindData = ComService.FindDataRequest(NewFindData(FilePath, 1, If(IncludeSecurity, SecurityFlags, 0)), AgentServer.AgentReg1S, AgentServer.AgentReg2S, Ex)
        Data = If(Found.FindDataMembers IsNot Nothing AndAlso Found.FindDataMembers.Count > 0, Found.FindDataMembers(0), Nothing)
        If Ex IsNot Nothing Then Return MELRADEXEnumLib.WinAPIs.APIErrors.ERROR_BAD_NETPATH
        Return Found.ErrorCode
    End Function

    ''' <summary>A listing request of SearchPath on this root, for up to FilesToReturn entries.</summary>
    Private Function NewFindData(SearchPath As String, FilesToReturn As Integer, SecurityToReturn As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION) As ZendaTec.MELRADEXFindData
        Return New ZendaTec.MELRADEXFindData With {.SearchPath = New ZendaTec.MELRADEXPathInfo(SearchPath), .FilesToReturn = FilesToReturn, .SecurityToReturn = SecurityToReturn,
            .ServerName = If(Server Is Nothing, "", Server.ServerName), .PathUserName = PathUserId, .PathPassword = PathPassword, .IsFTPPath = IsFtp,
            .FtpProperties = FTPInfo, .IsArchivePath = IsArchiveRoot, .RequiredPrivileges = If(Server Is Nothing, 0, Server.PrivilegesNeeded)}
    End Function

    ''' <summary>Sets the attributes of FilePath; True when it was done.</summary>
    Public Function SetFileAttributes(FilePath As String, Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes, SuperOpenParams As ZendaTec.MELRADEXFileRequest2) As Boolean
        Dim Request = NewRequest(ZendaTec.FileTaskRequest.ActionRequests.SetMELRADEXFileInfo, FilePath, False)
        Request.ActionPaths(0).SuperOpenParams = If(SuperOpenParams, New ZendaTec.MELRADEXFileRequest2)
        Request.ActionPaths(0).SuperOpenParams.NewAttributes = Attributes
        Return Send(Request)
    End Function

    ''' <summary>Connects the agent to the root's share with the root's login; a failure asks for the root to be taken out of service.</summary>
    Public Function ConnectToPath() As Boolean
        If Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.ConnectToNewPaths, Path, True)) Then Return True
        InvalidateRequested = True
        Return False
    End Function

    ''' <summary>True when the root folder can be reached (or, with CreateRoot, created).</summary>
    Public Function ValidateRootPath(LogErrors As Boolean) As Boolean
        Dim Ok As Boolean = DirExists(Path)
        If Not Ok AndAlso CreateRoot Then Ok = Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.CreateFolder, Path, True))
        If Ok Then
            HadValidConnection = True
        ElseIf LogErrors Then
            cMELRADEX.MELRADEX_ErrClear()
            cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.FolderPathAccessDenied, MELRADEX_Msg(625), #1/1/1900#, Path, True, ComServiceName, False, 0, 0,
                                 If(RelItem Is Nothing, -1, RelItem.Id), False, True, -1, PathNum, 0, Me(True))
        End If
        Return Ok
    End Function

    ''' <summary>The archive versions of the file being read start over.</summary>
    Public Sub ArchiveNewFile()
        m_ArchiveVersion = New ArchiveNativeVersion With {.FileCacheIdx = -1, .SelVerIdx = -1}
        CacheNext = -1
    End Sub

    ''' <summary>Finds, among the archive versions of the current file on this root, the newest one and
    ''' the one selected for a restore: the newest not later than the rule's restore date.</summary>
    Public Sub ArchiveBuildAVInfo()
        Dim Node As NodeItem = RelItem.CurrentNodeItem
        Dim RestoreDate As Date = If(ActnRuleNum > 0, RelItem.Rules(ActnRuleNum).RestoreDate, #1/1/1900#)
        With m_ArchiveVersion
            .VersionCount = Node.NumArchiveVersions(RootIndex)
            For Index = 0 To .VersionCount - 1
                Dim Entry As NodeItem.CacheEntry = Node.ArchiveVersionInfo(RootIndex, Index)
                If Entry Is Nothing OrElse Entry.ArchVersion = 0 Then Continue For
                If .FileCacheIdx < 0 OrElse Entry.AlterDate > Node.ArchiveVersionInfo(RootIndex, .FileCacheIdx).AlterDate Then
                    .FileCacheIdx = Index : .FileVersionNum = Entry.ArchVersion
                End If
                If RestoreDate > #1/1/1900# AndAlso Date.FromFileTimeUtc(Entry.AlterDate) <= RestoreDate AndAlso
                   (.SelVerIdx < 0 OrElse Entry.AlterDate > Node.ArchiveVersionInfo(RootIndex, .SelVerIdx).AlterDate) Then
                    .SelVerIdx = Index : .SelVersionNum = Entry.ArchVersion : .SelArchiveType = Entry.ArchiveType : .SelAttr = Entry.Attr
                End If
            Next
        End With
    End Sub

    Public ReadOnly Property ArchiveVersionInfo As ArchiveNativeVersion
        Get
            Return m_ArchiveVersion
        End Get
    End Property

    ''' <summary>Archive version Index of the current file on this root.</summary>
    Public ReadOnly Property ArchiveVersionInfo(Index As Integer) As NodeItem.CacheEntry
        Get
            Return RelItem.CurrentNodeItem.ArchiveVersionInfo(RootIndex, Index)
        End Get
    End Property

    Public ReadOnly Property ArchiveSelVerIdx As Integer
        Get
            Return m_ArchiveVersion.SelVerIdx
        End Get
    End Property
    Public ReadOnly Property ArchiveSelVersionNum As Integer
        Get
            Return m_ArchiveVersion.SelVersionNum
        End Get
    End Property
    Public ReadOnly Property ArchiveSelAttr As Integer
        Get
            Return m_ArchiveVersion.SelAttr
        End Get
    End Property
    Public ReadOnly Property ArchiveFileVerIdx As Integer
        Get
            Return m_ArchiveVersion.FileCacheIdx
        End Get
    End Property
    Public ReadOnly Property ArchiveFileVersionNum As Integer
        Get
            Return m_ArchiveVersion.FileVersionNum
        End Get
    End Property

    ''' <summary>Deletes archive version Entry of the current file from this root.</summary>
    Private Function DeleteArchiveVersion(Entry As NodeItem.CacheEntry) As Boolean
        Return Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.ArchiveDelete,
                               Path & RelItem.SubDir & ArchiveBuildName(Entry.FileName, Entry.ArchVersion, Entry.ArchiveType), (Entry.Attr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> 0))
    End Function

    ''' <summary>Thins the archive versions of the current file by the archive rule of its rule: the
    ''' newest RecentVersions are kept, then each retention interval keeps at most its MaxVersions
    ''' versions younger than its end, and versions older than the retention are deleted. Ages run
    ''' back from Now (the time the file was last copied).</summary>
    Public Sub ArchiveThinFromCache(Now As Date)
        If ActnRuleNum = 0 OrElse RelItem.Rules(ActnRuleNum).ArchiveRuleId = 0 OrElse cArchiveRuleSet Is Nothing Then Exit Sub
        Dim Rule As ArchiveRuleItem = cArchiveRuleSet(RelItem.Rules(ActnRuleNum).ArchiveRuleId)
        If Rule Is Nothing Then Exit Sub
        Dim Node As NodeItem = RelItem.CurrentNodeItem
        Dim Versions = Enumerable.Range(0, Node.NumArchiveVersions(RootIndex)).Select(Function(i) Node.ArchiveVersionInfo(RootIndex, i)).
            Where(Function(e) e IsNot Nothing AndAlso e.ArchVersion <> 0).OrderByDescending(Function(e) e.AlterDate).ToList
        If Now <= #1/1/1900# Then Now = Date.UtcNow
        Dim Intervals = Enumerable.Range(0, Rule.NumIntervals).Select(Function(i) Rule(i)).OrderBy(Function(i) i.IntervalEnd).ToList
        Dim KeptIn(Intervals.Count - 1) As Integer
        For Index = Rule.RecentVersions To Versions.Count - 1
            Dim AgeDays As Double = (Now - Date.FromFileTimeUtc(Versions(Index).AlterDate)).TotalDays
            Dim Keep As Boolean = Rule.ArchiveRetentionDays = 0 OrElse AgeDays <= Rule.ArchiveRetentionDays
            If Keep AndAlso Intervals.Count > 0 Then
                Dim Slot As Integer = Intervals.FindIndex(Function(i) AgeDays <= i.IntervalEnd)
                Keep = Slot >= 0 AndAlso (Intervals(Slot).MaxVersions = 0 OrElse KeptIn(Slot) < Intervals(Slot).MaxVersions)
                If Keep Then KeptIn(Slot) += 1
            End If
            If Not Keep Then DeleteArchiveVersion(Versions(Index))
        Next
    End Sub

    ''' <summary>Deletes the archive versions of the current file, which no rule covers any more.</summary>
    Public Sub DeleteNoRuleArchiveFiles()
        Dim Node As NodeItem = RelItem.CurrentNodeItem
        For Index = 0 To Node.NumArchiveVersions(RootIndex) - 1
            Dim Entry As NodeItem.CacheEntry = Node.ArchiveVersionInfo(RootIndex, Index)
            If Entry IsNot Nothing AndAlso Entry.ArchVersion <> 0 Then DeleteArchiveVersion(Entry)
        Next
    End Sub

    ''' <summary>Deletes this database's backup files (named "... &lt;database&gt;.bak") in the root
    ''' folder that are older than the backup retention (days); a retention of 0 keeps them all.</summary>
    Public Sub TrimSQLBackupFiles()
        If BackupRetention <= 0 Then Exit Sub
        Dim Ex As DorleTra.MELRADEXException = Nothing
        Dim Found As ZendaTec.MELRADEXFindData = ComService.FindDataRequest(NewFindData(Path & "* " & SqlDbName & ".bak", Integer.MaxValue, 0), AgentServer.AgentReg1S, AgentServer.AgentReg2S, Ex)
        If Ex IsNot Nothing OrElse Found.FindDataMembers Is Nothing Then Exit Sub
        For Each Entry In Found.FindDataMembers
            If (Date.UtcNow - Date.FromFileTimeUtc(Entry.ftLastWriteTime)).TotalDays > BackupRetention Then
                Send(NewRequest(ZendaTec.FileTaskRequest.ActionRequests.DeleteFile, Path & Entry.FileName, False))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Volume = Nothing
        Server = Nothing
        AgentServer = Nothing
        ComService = Nothing
        RelItem = Nothing
    End Sub
End Class
