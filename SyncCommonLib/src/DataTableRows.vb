''' <summary>Row access by position on an untyped DataTable, as the purge reads its batches.</summary>
Friend Module DataTableRows
    <Runtime.CompilerServices.Extension>
    Public Function Item(Table As DataTable, Index As Integer) As DataRow
        Return Table.Rows(Index)
    End Function
End Module
