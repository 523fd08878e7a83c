Option Explicit On

''' <summary>Tables taken from another computer's database: their rows copied, their times brought to this computer's clock.</summary>
Partial Public Class MELRADEXAdoNet
    ''' <summary>Adds to ToTable a copy of each row of FromTable, column by column of the same name.</summary>
    Public Shared Sub CopyDataTable(FromTable As DataTable, ToTable As DataTable)
        For Each Row As DataRow In FromTable.Rows
            If Row.RowState = DataRowState.Deleted Then Continue For
            Dim Copy As DataRow = ToTable.NewRow
            For Each Col As DataColumn In FromTable.Columns
                If ToTable.Columns.Contains(Col.ColumnName) Then Copy(Col.ColumnName) = Row(Col)
            Next
            ToTable.Rows.Add(Copy)
        Next
    End Sub

    ''' <summary>
    ''' The shift that brings the times of Tables to this computer's clock, found from the times its
    ''' rows were changed (the columns AlterDate and LastAlterDate), which can't lie ahead of now: the
    ''' whole hours by which the latest of them lies ahead, taken back; none when none lies ahead.
    ''' </summary>
    Public Shared Function FindAdjustTime(Tables As DataSet) As TimeSpan
        Dim Ahead As TimeSpan = TimeSpan.Zero
        For Each Table As DataTable In Tables.Tables
            For Each Col As DataColumn In Table.Columns
                If Col.DataType IsNot GetType(Date) OrElse Not Col.ColumnName.EndsWith("AlterDate") Then Continue For
                For Each Row As DataRow In Table.Rows
                    If Not IsDBNull(Row(Col)) AndAlso CDate(Row(Col)) - Date.UtcNow > Ahead Then Ahead = CDate(Row(Col)) - Date.UtcNow
                Next
            Next
        Next
        Return -TimeSpan.FromHours(Math.Floor(Ahead.TotalHours))
    End Function

    ''' <summary>Adds Adjustment to every time of Tables; 1/1/1900 and earlier, "no time", stay.</summary>
    Public Shared Sub AdjustTimeValues(Adjustment As TimeSpan, Tables As DataSet)
        For Each Table As DataTable In Tables.Tables
            For Each Col As DataColumn In Table.Columns
                If Col.DataType IsNot GetType(Date) OrElse Col.ReadOnly Then Continue For
                For Each Row As DataRow In Table.Rows
                    If Not IsDBNull(Row(Col)) AndAlso CDate(Row(Col)) > #1/1/1900# Then Row(Col) = CDate(Row(Col)) + Adjustment
                Next
            Next
        Next
    End Sub
End Class
