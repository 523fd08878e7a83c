Partial Public Class MELRADEXAdoNet
    ''' <summary>True when the database is on SQL Server 2005 (version 9) or later.</summary>
    Public ReadOnly Property IsSqlServer2005 As Boolean
        Get
            Return IsSqlServer AndAlso m_SQLConnection IsNot Nothing AndAlso m_SQLConnection.State = ConnectionState.Open AndAlso
                New Version(m_SQLConnection.ServerVersion).Major >= 9
        End Get
    End Property

    ''' <summary>Text with the wildcard characters of a LIKE pattern (%, _ and [) escaped, so it matches itself.</summary>
    Public Function SqlRemoveLikeCharacters(Text As String) As String
        Return Text.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
    End Function

    ''' <summary>A row of Tbl as "Column=Value" pairs, for the trace.</summary>
    Public Function DisplayRow(Tbl As DataTable, Row As DataRow) As String
        Return String.Join(", ", Tbl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & Convert.ToString(Row(c))))
    End Function
End Class
