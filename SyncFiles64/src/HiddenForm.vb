''' <summary>The engine's hidden form. It holds the SQL Server data adapters of the tables the engine
''' keeps up to date while it runs; LoadDBTables hands them to SyncDBAccess and points their
''' commands at the open connection.</summary>
Friend Class HiddenForm
    Inherits System.Windows.Forms.Form

    Friend FdaSQLSchedules As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.Schedules)
    Friend FdaSQLRelationRoots As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.RelationRoots)
    Friend FdaSQLQueue As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.Queue)
    Friend FdaSQLNodes As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.Nodes)
    Friend FdaSQLFileActions As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.FileActions)
    Friend FdaSQLFileHistory As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.FileHistory)
    Friend FdaSQLMELRADEX_Control As SqlClient.SqlDataAdapter = NewAdapter(cSyncDBAccess.Tables.MELRADEX_Control)

    ''' <summary>An adapter of Table with its select, insert, update and delete commands, each row
    ''' found by the table's primary key; the commands have no connection yet.</summary>
    Private Shared Function NewAdapter(Table As DataTable) As SqlClient.SqlDataAdapter
        Dim Cols = Table.Columns.Cast(Of DataColumn).ToList, Keys = Table.PrimaryKey
        Dim Where As String = " Where " & String.Join(" And ", Keys.Select(Function(c) $"[{c.ColumnName}] = @Original_{c.ColumnName}"))
        Dim da As New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand("Select * from " & Table.TableName)) With {
            .InsertCommand = New SqlClient.SqlCommand($"Insert into {Table.TableName} ({String.Join(", ", Cols.Select(Function(c) $"[{c.ColumnName}]"))}) Values ({String.Join(", ", Cols.Select(Function(c) "@" & c.ColumnName))})"),
            .UpdateCommand = New SqlClient.SqlCommand($"Update {Table.TableName} Set {String.Join(", ", Cols.Select(Function(c) $"[{c.ColumnName}] = @{c.ColumnName}"))}" & Where),
            .DeleteCommand = New SqlClient.SqlCommand("Delete from " & Table.TableName & Where)}
        For Each Cmd In {da.InsertCommand, da.UpdateCommand}
            For Each Col In Cols
                Cmd.Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@" & Col.ColumnName, .SourceColumn = Col.ColumnName})
            Next
        Next
        For Each Cmd In {da.UpdateCommand, da.DeleteCommand}
            For Each Col In Keys
                Cmd.Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@Original_" & Col.ColumnName, .SourceColumn = Col.ColumnName, .SourceVersion = DataRowVersion.Original})
            Next
        Next
        Return da
    End Function
End Class
