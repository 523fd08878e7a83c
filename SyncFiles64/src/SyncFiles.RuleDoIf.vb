' Decides per-file sync actions when a rule's DoIf condition fires, and lists the archived
' versions of a file under an archive root. ProcessRuleDoIf handles the logging conditions by
' marking all history items through SetFileActionAll. Otherwise it sets FileAction on the source
' and destination entries of the shared Hist array from the rule's Copy, Move, Delete or Stamp
' targets. ArchiveVersions looks up the job by relation id and keeps it and its rules in the
' shared CurJobItem and cRuleSet. It opens the file's directory, copies each qualifying archive
' entry into the caller's arrays, leaves ActnFileName and ActnRuleNum set, and clears CurJobItem
' and cRuleSet before returning.
Imports Microsoft.VisualBasic
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports DorleTra
Imports MELRADEXDBLib4
Imports ZendaTec
Imports SyncQMgrLib
Imports MELRADEXEnumLib
Imports SyncDBLib
Imports SyncLicenseLib

Imports System.IO
Imports System.Security
Imports System.Security.Principal
Imports System.Security.AccessControl

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Module SyncFiles
  '****************************************************************************
  ' The following are the methods/functions/event handler(s) defined in this
  '    module.
  ' PRIVATE:
  '   Function      ProcessRuleDoIf
  ' PUBLIC:
  '   Sub      ArchiveVersions
  '****************************************************************************
  '****************************************************************************
  '****************************************************************************
  ' Apply the indicated DoIf command to the src and dst history items.
  '****************************************************************************
  '****************************************************************************
  Private Function ProcessRuleDoIf(ByVal DoIfType As RuleDefinition.DoIfTypes,
                                   ByVal TODO As RuleActions,
                                   ByVal iSrc As Integer, ByVal iDst As Integer) As Boolean
    Dim Act As SyncCommon.SyncActions
    Dim Flag As ZendaTec.ActionPath.FileHistoryFlags
    Dim Force As Boolean


    ' The three logging DoIf cases exit early with a False result. ifSizeDiff instead falls
    ' through to the target checks when Log is off or the rule is limited to files with
    ' differences.
    With TODO
      Select Case DoIfType
        '************************************************************************
        ' Won't actually ever call this with ifNone DoIfType, so no need to
        '    check here for ifNone
        '************************************************************************
        Case RuleDefinition.DoIfTypes.ifMismatch
          Act = SyncCommon.SyncActions.eMismatch
          Flag = ActionPath.FileHistoryFlags.None
          Force = False
          Call SetFileActionAll(Act, Flag, Force)
          GoTo RuleDoIfExit
        Case RuleDefinition.DoIfTypes.ifMultiChange
          If .Log = True Then
            Act = SyncCommon.SyncActions.eRecord
            Flag = ActionPath.FileHistoryFlags.eKeepMultiChange
            Force = False
            Call SetFileActionAll(Act, Flag, Force)
          End If
          ' ifMultiChange always exits here, so its Copy, Move or Delete targets are never
          ' applied, whether or not Log is set.
          GoTo RuleDoIfExit
        Case RuleDefinition.DoIfTypes.ifSizeDiff
          ' OnlyFilesWithDiffs suppresses recording, so a size difference is then handled by the
          ' target chain below like any other DoIf.
          If (.Log = True) AndAlso (CType(CurJobItem.Rules(ActnRuleNum).Flags, RuleDefinition.RuleDefFlags) _
              And RuleDefinition.RuleDefFlags.OnlyFilesWithDiffs) = 0 Then
            Act = SyncCommon.SyncActions.eRecord
            Flag = ActionPath.FileHistoryFlags.eKeepSizeDiff
            Force = False
            Call SetFileActionAll(Act, Flag, Force)
            GoTo RuleDoIfExit
          End If
      End Select

      ' Targets are tested in this fixed order and only the first match applies, so a rule with
      ' both CopyTo and DelFrom set to dst only copies. The function returns True exactly on the
      ' branches that assign Hist(iDst).FileAction; every other path leaves the default False,
      ' which the BC42105 suppression covers.
      If .CopyTo = RuleDefinition.DoToTypes.eDest Then
        '*****************************************************
        ' Only do this if dst is new or is not a directory
        '*****************************************************
        If Hist(iDst).AlterDate = 0 Then
          ' An AlterDate of zero marks a dst that does not exist yet, so nothing is replaced; for
          ' example, a new dst gives dst eNone, src eCopySrcToDst and a True result.
          Hist(iDst).FileAction = SyncCommon.SyncActions.eNone
        ElseIf (Hist(iDst).Attr And FileAttributes.Directory) <> 0 Then
          ' A dst directory is left untouched, the source gets no copy action, and the result
          ' stays False.
          GoTo RuleDoIfExit
        Else
          Hist(iDst).FileAction = SyncCommon.SyncActions.eReplace
        End If
        Hist(iSrc).FileAction = SyncCommon.SyncActions.eCopySrcToDst
        ProcessRuleDoIf = True
      ElseIf .MoveTo = RuleDefinition.DoToTypes.eDest Then
        If Hist(iDst).AlterDate = 0 Then
          Hist(iDst).FileAction = SyncCommon.SyncActions.eNone
        ElseIf (Hist(iDst).Attr And FileAttributes.Directory) <> 0 Then
          ' Unlike a copy, a move onto a dst directory still sets that directory's attributes
          ' while the source file is marked for deletion.
          Hist(iDst).FileAction = SyncCommon.SyncActions.eSetAttrs
        Else
          Hist(iDst).FileAction = SyncCommon.SyncActions.eReplace
        End If
        Hist(iSrc).FileAction = SyncCommon.SyncActions.eDeleteFile
        ProcessRuleDoIf = True
      ElseIf .DelFrom = RuleDefinition.DoToTypes.eDest Then
        If Hist(iDst).AlterDate = 0 Then
          ' With nothing at dst, eNothing is used instead of eDelete.
          Hist(iDst).FileAction = SyncCommon.SyncActions.eNothing
        Else
          Hist(iDst).FileAction = SyncCommon.SyncActions.eDelete
        End If
        ProcessRuleDoIf = True
      ElseIf .DelFrom = RuleDefinition.DoToTypes.eSrc Then
        ' Only the source is marked, so Hist(iDst) keeps its action and the result stays False.
        Hist(iSrc).FileAction = SyncCommon.SyncActions.eDeleteFile
      ElseIf (.StampAttr = RuleDefinition.DoToTypes.eDest) AndAlso
             (Hist(iDst).Differ And (Globals.FileDifferences.eAttr Or
                                     Globals.FileDifferences.eSecurity Or
                                     Globals.FileDifferences.eShare)) <> 0 Then
        '*****************************************************
        ' StampAttr just does SetAttrs
        '*****************************************************
        Hist(iDst).FileAction = SyncCommon.SyncActions.eSetAttrs
        ProcessRuleDoIf = True
      ' Also reached when StampAttr is set but dst has no attribute, security or share difference,
      ' so StampCase may still stamp it.
      ElseIf .StampCase = RuleDefinition.DoToTypes.eDest Then
        '*****************************************************
        ' StampCase just does SetAttrs
        '*****************************************************
        Hist(iDst).FileAction = SyncCommon.SyncActions.eSetAttrs
        ProcessRuleDoIf = True
      ElseIf (.StampDate = RuleDefinition.DoToTypes.eDest) AndAlso
             (Hist(iDst).Attr And FileAttributes.Directory) <> 0 Then
        '*****************************************************
        ' StampDate makes a dst directory just do SetAttrs
        '*****************************************************
        Hist(iDst).FileAction = SyncCommon.SyncActions.eSetAttrs
        ProcessRuleDoIf = True
      End If

' Every early GoTo lands here. A StampDate on a dst file, or a rule with no matching target, also
' ends here with Hist unchanged.
RuleDoIfExit:
    End With
  End Function

  '****************************************************************************
  ' Routine to find out what versions are in the archive for the
  '    file/directory specified.
  ' The TriggerRequest is passed on when the directory of the file is opened.
  '****************************************************************************
  Public Sub ArchiveVersions(ByVal Path As String, ByVal RelationId As Integer,
                             ByVal RootNumber As Short, ByRef NumVersions As Integer,
                             ByRef VersionNumbers() As Integer, ByRef ModDates() As Long,
                             ByRef CreateDates() As Long, ByRef FileSizes(,) As Long,
                             ByRef EntryTypes() As String,
                             ByVal TriggerRequest As FileTaskRequest)
    Dim ArchVers As Globals.ArchiveNativeVersion
    Dim Idx As Integer
    Dim Index As Integer
    Dim RootIdx As Integer
    Dim Stck As Integer

    Dim FileSize As Long


    Try
      '***************************************************
      ' Add this routine to the SPI manager
      '***************************************************
      Stck = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.ArchiveVersions", -2)

      Index = JobSet.FindRelIndexFromId(RelationId)
      CurJobItem = JobSet.Item(Index, False)

      ' CurJobItem and cRuleSet are shared state read by the directory code called below, and both
      ' are cleared in Finally.
      cRuleSet = CurJobItem.Rules

      ' RootMap turns the caller's root number into the index used by Roots and by
      ' NumArchiveVersions.
      RootIdx = CurJobItem.Roots.RootMap(RootNumber)
      '***************************************************
      ' Exit if this is NOT an archive root
      '***************************************************
      If CurJobItem.Roots.Item(RootIdx).IsArchiveRoot = False Then
        Exit Sub
      End If

      '***********************************************
      ' The Path is passed in as the ARCHIVE path
      '***********************************************
      ActnFileName = cMELRADEX.MELRADEX_GetFileFromPath(Path)

      NumVersions = 0

      ' The subfolder is set from the directory part of the archive path before StartNewDirectory
      ' opens it for the file name. Both that call and NextFile must succeed for any versions to
      ' be read.
      CurJobItem.InitSubfolder(cMELRADEX.MELRADEX_GetDirFromPath(Path, True))
      ' Start the path and open the RootIdx # passed in
      If StartNewDirectory(cMELRADEX.MELRADEX_GetFileFromPath(Path), TriggerRequest) = True _
          AndAlso CurJobItem.CurrentNodeItem.NextFile Then
        ' Ok found this file, get the list of versions
        ArchVers = CurJobItem.Roots.Item(RootIdx).ArchiveVersionInfo

        ' NumVersions reports VersionCount, not the number of entries copied below, so slots left
        ' by skipped entries keep their default values.
        NumVersions = ArchVers.VersionCount

      End If

      If NumVersions = 0 Then
        ' Nothing to do, return immediately because there are none
        Exit Sub
      End If

      '***********************************************
      ' Initialize the array with the archives
      '***********************************************
      ReDim VersionNumbers(ArchVers.VersionCount)
      ReDim ModDates(ArchVers.VersionCount)
      ReDim CreateDates(ArchVers.VersionCount)
      ReDim FileSizes(ArchVers.VersionCount, 2)
      ReDim EntryTypes(ArchVers.VersionCount)

      ' Idx counts copied entries and is incremented before each write, so results occupy 1 to
      ' Idx. The arrays are sized VersionCount+1 with index 0 unused; FileSizes column 1 holds the
      ' size and column 2 the attributes.
      Idx = 0

      ' The loop bound is the node's NumArchiveVersions for this root, not VersionCount.
      For Index = 0 To CurJobItem.CurrentNodeItem.NumArchiveVersions(RootIdx) - 1
        With CurJobItem.Roots.Item(RootIdx).ArchiveVersionInfo(Index)
          ' Entries with ArchVersion zero are skipped, as are directories whose ArchiveType is
          ' Not_Set.
          If .ArchVersion <> 0 Then
            If ((.Attr And FileAttributes.Directory) = 0) OrElse (.ArchiveType <> MELRADEXEnums.ArchInternalTypes.Not_Set) Then
              Idx += 1
              VersionNumbers(Idx) = .ArchVersion
              ModDates(Idx) = .AlterDate
              CreateDates(Idx) = .CreateDate
              ' Only Partial_Cp, Full_Cp and Full_Renamed entries report their FileSize; for
              ' example, a Deleted entry for a 100-byte file gets size 0 and type "D".
              Select Case .ArchiveType
                Case MELRADEXEnums.ArchInternalTypes.Partial_Cp,
                     MELRADEXEnums.ArchInternalTypes.Full_Cp,
                     MELRADEXEnums.ArchInternalTypes.Full_Renamed
                  FileSize = .FileSize
                Case Else
                  FileSize = 0
              End Select
              FileSizes(Idx, 1) = FileSize
              FileSizes(Idx, 2) = .Attr
              ' Any ArchiveType not listed here leaves EntryTypes(Idx) as Nothing.
              Select Case .ArchiveType
                Case MELRADEXEnums.ArchInternalTypes.Full_Cp
                  EntryTypes(Idx) = "F"
                Case MELRADEXEnums.ArchInternalTypes.Not_Archived
                  EntryTypes(Idx) = "A"
                Case MELRADEXEnums.ArchInternalTypes.Deleted
                  EntryTypes(Idx) = "D"
                Case MELRADEXEnums.ArchInternalTypes.Copied_Dest
                  EntryTypes(Idx) = "C"
                Case MELRADEXEnums.ArchInternalTypes.Full_Renamed
                  EntryTypes(Idx) = "B"
                Case MELRADEXEnums.ArchInternalTypes.Renamed
                  EntryTypes(Idx) = "R"
                Case MELRADEXEnums.ArchInternalTypes.Partial_Cp
                  EntryTypes(Idx) = "P"
              End Select
              ' Overwritten for each copied entry, so ActnRuleNum ends as the rule number of the
              ' last entry copied; if none is copied, it keeps its earlier value.
              ActnRuleNum = .RuleNumber   'Get the rule number for this entry
            End If
          End If
        End With
      Next Index

      If ActnRuleNum = 0 Then
        ' Just to be safe
        ActnRuleNum = 1
      End If

      Exit Sub

    Catch ex As System.Exception
      ' Errors are reported through AssertDebugNotify and not rethrown, so the caller gets
      ' whatever the ByRef outputs held when the failure occurred.
      Call AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
    Finally
      ' Finally also runs after each Exit Sub, so the shared job and rule references are released
      ' and the routine entry popped on every return path.
      CurJobItem = Nothing
      cRuleSet = Nothing
      Call cMELRADEX.MELRADEX_RoutinePop(Stck)
    End Try
  End Sub


End Module
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
