' NewCommon sets the program-wide common object cMELRADEX, so test classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A common object for tests, with a trace folder of its own.</summary>
Module TestCommon
    Function NewCommon() As MELRADEXCommon
        Dim Common As New MELRADEXCommon("SyncTest", MELRADEXCommon.ProductIds.Undefined, "1.0.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.SyncCmd)
        MELRADEXMsgManager4.cMELRADEX = Common
        Return Common
    End Function

    Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "synctest-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>Starts the SQL Server stand-in on a free loopback port and creates in it, through Ado,
    ''' a database with the schema of SyncDBLib.</summary>
    Function StartStandInDatabase(Ado As MELRADEXDBLib4.MELRADEXAdoNet) As SqlServerStandIn.StandInServer
        Dim Server As New SqlServerStandIn.StandInServer(NewFolder() & "sync.sqlite")
        Ado.SaveConnectionInfo(ServerName:="127.0.0.1," & Server.Start(0), DBName:="SyncTest")
        ' A SQL login, stored encoded, since Windows authentication can't be had under Mono; the stand-in takes any.
        Ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("sync", 1)
        Ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo("sync", 2)
        ' The schema ships with SyncDBLib beside its assembly.
        For Each Batch As String In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If Batch.Trim <> "" Then Ado.ExecuteCmd(Batch, CommandType.Text, 600, Nothing, Nothing, Nothing, False)
        Next
        Return Server
    End Function

    ''' <summary>Stores a row of Table as the program would: every column has a value, plain unless Values gives it.</summary>
    Sub StoreRow(Ado As MELRADEXDBLib4.MELRADEXAdoNet, Table As String, Values As Dictionary(Of String, Object))
        Dim Tbl As New DataTable(Table), daSQL As SqlDataAdapter = Nothing, daOle As OleDb.OleDbDataAdapter = Nothing
        Ado.DataAdapterInit(Tbl, True, daSQL, daOle, True)
        Dim Row As DataRow = Tbl.NewRow
        For Each Col As DataColumn In Tbl.Columns
            Row(Col) = If(Values.ContainsKey(Col.ColumnName), Values(Col.ColumnName),
                          If(Col.DataType Is GetType(String), "", If(Col.DataType Is GetType(Date), #1/1/2020#, Activator.CreateInstance(Col.DataType))))
        Next
        Tbl.Rows.Add(Row)
        Ado.DataAdapterUpdate(Tbl, daSQL, daOle)
    End Sub
End Module
