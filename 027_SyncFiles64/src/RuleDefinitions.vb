''' <summary>The definition of each rule method, indexed by the method. A method defined here
''' copies what the source has and the destination lacks; the others do nothing.</summary>
Friend Class RuleDefinitions
    Private ReadOnly m_Defs([Enum].GetValues(GetType(SyncCommon.RuleMethods)).Cast(Of Integer).Max) As RuleDefinition

    Public Sub New()
        For Method = 0 To UBound(m_Defs)
            m_Defs(Method) = New RuleDefinition
        Next
        ' Copying methods: new and changed source files go to the destination.
        For Each Method In {SyncCommon.RuleMethods.Mirror, SyncCommon.RuleMethods.Refresh, SyncCommon.RuleMethods.Journal, SyncCommon.RuleMethods.CopyAll, SyncCommon.RuleMethods.CopyAllButPreserve,
                            SyncCommon.RuleMethods.Archive, SyncCommon.RuleMethods.ArchReplace, SyncCommon.RuleMethods.ArchiveReplace, SyncCommon.RuleMethods.ArchDelete, SyncCommon.RuleMethods.Migrate,
                            SyncCommon.RuleMethods.eMigrateMove, SyncCommon.RuleMethods.MigrateAlways, SyncCommon.RuleMethods.MigrateOnReadOnly, SyncCommon.RuleMethods.CopyToIfNewer, SyncCommon.RuleMethods.CopyToIfDifferent}
            With m_Defs(Method)
                .DoIfNoDst = True : .DoIfBothExist = True
                .NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
                .BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
                .BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
                .BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
                .DstExists.StampAttr = RuleDefinition.DoToTypes.eDest
                ' All but the refreshing methods also replace a destination that is newer or of another size.
                If Method <> SyncCommon.RuleMethods.Refresh AndAlso Method <> SyncCommon.RuleMethods.Journal AndAlso Method <> SyncCommon.RuleMethods.CopyAllButPreserve AndAlso Method <> SyncCommon.RuleMethods.CopyToIfNewer Then
                    .BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
                    .BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
                End If
            End With
        Next
        ' A mirror also deletes from the destination what the source no longer has.
        With m_Defs(SyncCommon.RuleMethods.Mirror)
            .DoIfNoSrc = True
            .NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
            .AnyDeleted.DelFrom = RuleDefinition.DoToTypes.eDest
        End With
        ' Archive and delete moves the source to the destination.
        With m_Defs(SyncCommon.RuleMethods.ArchDelete)
            .NoDst = New RuleActions With {.MoveTo = RuleDefinition.DoToTypes.eDest}
        End With
        ' Multi-way methods: the root with the newest change is the source for the others, deletes included.
        For Each Method In {SyncCommon.RuleMethods.MultiWay, SyncCommon.RuleMethods.MultiWayFirst, SyncCommon.RuleMethods.MultiWayLast, SyncCommon.RuleMethods.RecentMaster,
                            SyncCommon.RuleMethods.ForcedMaster, SyncCommon.RuleMethods.eMoveFilesToOneFolder, SyncCommon.RuleMethods.eUpdateFromSource}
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
        For Each Method In {SyncCommon.RuleMethods.DeleteSelection, SyncCommon.RuleMethods.Delete, SyncCommon.RuleMethods.DelDupFiles}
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
