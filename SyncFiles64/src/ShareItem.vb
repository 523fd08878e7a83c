''' <summary>A network share of a computer: its name and local path, whether the migration made it,
''' and the destination computers it has been migrated to.</summary>
Friend Class ShareItem
    Public Property Netname As String = ""
    Public Property Path As String = ""
    ''' <summary>True for a share the migration made (its remark ends with "**MPRO**").</summary>
    Public Property MProCreated As Boolean
    Private ReadOnly m_DestServersProcessed As New HashSet(Of Integer)

    Public Function WasDestServerProcessed(ServerId As Integer) As Boolean
        Return m_DestServersProcessed.Contains(ServerId)
    End Function

    Public Sub SetDestServerProcessed(ServerId As Integer)
        m_DestServersProcessed.Add(ServerId)
    End Sub
End Class
