''' <summary>The definition of each rule method, indexed by the method. A method defined here
''' copies what the source has and the destination lacks; the others do nothing.</summary>
Friend Class RuleDefinitions
    Private ReadOnly m_Defs([Enum].GetValues(GetType(SyncCommonLib.SyncCommon.RuleMethods)).Cast(Of Integer).Max) As RuleDefinition

    Public Sub New()
        For Method = 0 To UBound(m_Defs)
            m_Defs(Method) = New RuleDefinition
        Next
        ' Copying methods: new and changed source files go to the destination.
        For Each Method In {SyncCommonLib.SyncCommon.RuleMethods.Mirror, SyncCommonLib.SyncCommon.RuleMethods.Refresh, SyncCommonLib.SyncCommon.RuleMethods.Journal, SyncCommonLib.SyncCommon.RuleMethods.CopyAll, SyncCommonLib.SyncCommon.RuleMethods.CopyAllButPreserve,
                            SyncCommonLib.SyncCommon.RuleMethods.Archive, SyncCommonLib.SyncCommon.RuleMethods.ArchReplace, SyncCommonLib.SyncCommon.RuleMethods.ArchiveReplace, SyncCommonLib.SyncCommon.RuleMethods.ArchDelete, SyncCommonLib.SyncCommon.RuleMethods.Migrate,
                            SyncCommonLib.SyncCommon.RuleMethods.eMigrateMove, SyncCommonLib.SyncCommon.RuleMethods.MigrateAlways, SyncCommonLib.SyncCommon.RuleMethods.MigrateOnReadOnly, SyncCommonLib.SyncCommon.RuleMethods.CopyToIfNewer, SyncCommonLib.SyncCommon.RuleMethods.CopyToIfDifferent}
            With m_Defs(Method)
                .DoIfNoDst = True : .DoIfBothExist = True
                .NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
                .BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
                .BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
                .DstExists.StampAttr = RuleDefinition.DoToTypes.eDest
                ' All but the refreshing methods also replace a destination that is newer or of another size.
                If Method <> SyncCommonLib.SyncCommon.RuleMethods.Refresh AndAlso Method <> SyncCommonLib.SyncCommon.RuleMethods.Journal AndAlso Method <> SyncCommonLib.SyncCommon.RuleMethods.CopyAllButPreserve AndAlso Method <> SyncCommonLib.SyncCommon.RuleMethods.CopyToIfNewer Then
                    .BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
                    .BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
                End If
            End With
        Next
        ' A mirror also deletes from the destination what the source no longer has.
        With m_Defs(SyncCommonLib.SyncCommon.RuleMethods.Mirror)
            .DoIfNoSrc = True
            .NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
            .AnyDeleted.DelFrom = RuleDefinition.DoToTypes.eDest
        End With
        ' Archive and delete moves the source to the destination.
        With m_Defs(SyncCommonLib.SyncCommon.RuleMethods.ArchDelete)
            .NoDst = New RuleActions With {.MoveTo = RuleDefinition.DoToTypes.eDest}
        End With
        ' Multi-way methods: the root with the newest change is the source for the others, deletes included.
        For Each Method In {SyncCommonLib.SyncCommon.RuleMethods.MultiWay, SyncCommonLib.SyncCommon.RuleMethods.MultiWayFirst, SyncCommonLib.SyncCommon.RuleMethods.MultiWayLast, SyncCommonLib.SyncCommon.RuleMethods.RecentMaster,
                            SyncCommonLib.SyncCommon.RuleMethods.ForcedMaster, SyncCommonLib.SyncCommon.RuleMethods.eMoveFilesToOneFolder, SyncCommonLib.SyncCommon.RuleMethods.eUpdateFromSource}
            With m_Defs(Method)
                .Direction = RuleDefinition.SyncDirections.eMulti
                .DoIfNoDst = True : .DoIfBothExist = True
                .NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
                .AnyDeleted.DelFrom = RuleDefinition.DoToTypes.eDest
                .BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
            End With
        Next
        ' Deleting methods remove the selected files from the destination.
        For Each Method In {SyncCommonLib.SyncCommon.RuleMethods.DeleteSelection, SyncCommonLib.SyncCommon.RuleMethods.Delete, SyncCommonLib.SyncCommon.RuleMethods.DelDupFiles}
            With m_Defs(Method)
                .Direction = RuleDefinition.SyncDirections.eDestOnly
                .DoIfDstExists = True
                .DstExists.DelFrom = RuleDefinition.DoToTypes.eDest
            End With
        Next
    End Sub

    Default Public ReadOnly Property Item(Method As Integer) As RuleDefinition
        Get
            Return m_Defs(Method)
        End Get
    End Property
End Class
