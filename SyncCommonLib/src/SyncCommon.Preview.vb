Partial Public Class SyncCommon
    ''' <summary>
    ''' Waits, up to a minute, until the database's counter "Token" reaches Token, so that what another
    ''' program wrote for the relation RelationId before it drew that token can be read: a Jet database
    ''' shows another connection's writes late. Token 0, as on SQL Server, needs no wait.
    ''' </summary>
    Public Sub WaitForToken(RelationId As Integer, Token As Integer)
        If Token = 0 OrElse Not cADONet.IsJet Then Exit Sub
        Dim Until As Date = Date.UtcNow.AddMinutes(1)
        Do While cSyncDBAccess.ControlValueGet("Token", 0) < Token AndAlso Date.UtcNow < Until
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Shows the job log of the execution that Switches name (/X and its execution id): its entries in
    ''' order, in a text file of the temporary folder, opened with the program the system has for it.
    ''' </summary>
    Public Sub ShowJobLog(Switches As String)
        Dim ExecId As Integer = CInt(Val(Mid(Switches, InStr(1, Switches, "/X", CompareMethod.Text) + 2)))
        Dim Rows As DataTable = Nothing
        cADONet.FillDataTable("Select EventTime, EventSeverity, EventDesc, EventDesc2, FileName from JobLog Where ExecId=@ExecId Order By EventNum",
                              Rows, CommandType.Text, 600, New Object() {ExecId}, New String() {"@ExecId"})
        Dim Log As New Text.StringBuilder
        For Each Row As DataRow In Rows.Rows
            Log.AppendLine(String.Join(vbTab, Row.ItemArray))
        Next
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath(), "JobLog" & ExecId & ".txt")
        IO.File.WriteAllText(FileName, Log.ToString)
        Process.Start(FileName)
    End Sub
End Class
