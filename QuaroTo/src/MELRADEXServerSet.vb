Imports DorleTra
Imports MELRADEXMsgManager4

''' <summary>
''' The computers of the Servers table as MELRADEXServerItems, with their agent configs. A stored
''' server row that reaches the table is placed in Servers by the table's RowChanged event, and a
''' deleted one leaves it by the RowDeleting event. The process holds one set, in g_ServerSet.
''' </summary>
Public Class MELRADEXServerSet
    Implements IDisposable
    Private Const ModuleName As String = "MELRADEXServerSet"

    Friend Shared cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet
    Friend Shared g_ServersTables As DBServers
    Friend Shared g_ServerSet As MELRADEXServerSet

    Friend m_ComServiceSet As MELRADEXComServiceSetLib.ComServiceSet
    Private WithEvents m_ServersTable As DBServers.ServersDataTable
    Private ReadOnly m_daSQL As New Dictionary(Of DataTable, SqlClient.SqlDataAdapter)
    Private ReadOnly m_daOle As New Dictionary(Of DataTable, OleDb.OleDbDataAdapter)

    Public Sub New(cMELRADEX As MELRADEXCommon, ComServiceSet As MELRADEXComServiceSetLib.ComServiceSet, AdoNet As MELRADEXDBLib4.MELRADEXAdoNet)
        Me.m_ComServiceSet = ComServiceSet
        cAdoNet = AdoNet
        g_ServersTables = New DBServers
        Me.m_ServersTable = g_ServersTables.Servers
        Me.Dispatcher = Windows.Threading.Dispatcher.FromThread(Threading.Thread.CurrentThread)
        g_ServerSet = Me
    End Sub

    ''' <summary>An event of the set for the program's log; the set itself raises none.</summary>
    Public Event ServerSet_LogEvent(EventSeverity As MELRADEXCommon.EventSeverity, EventCategory As MELRADEXCommon.EventCategory, EventDesc As String,
                                    FileName As String, ForceEntry As Boolean, AgentName As String, MELRADEXException As MELRADEXException)

    Public ReadOnly Property Servers As New ObjectModel.ObservableCollection(Of MELRADEXServerItem)

    ''' <summary>The dispatcher of the thread that made the set, whose views show its items; Nothing without one.</summary>
    Public ReadOnly Property Dispatcher As Windows.Threading.Dispatcher

    ''' <summary>How many times an item has queried its computer again.</summary>
    Public Property ServerRecReChecks As Integer

    Default Public ReadOnly Property Item(ServerId As Integer) As MELRADEXServerItem
        Get
            Return Me.Servers.FirstOrDefault(Function(s) s.ServerId = ServerId)
        End Get
    End Property

    ''' <summary>The item of this computer; Nothing when there is none.</summary>
    Public ReadOnly Property LocalServer As MELRADEXServerItem
        Get
            Return FindServer(DorleTra.MachineName.LocalMachineName)
        End Get
    End Property

    ''' <summary>The item named ComputerName, ignoring case; Nothing when there is none.</summary>
    Public Function FindServer(ComputerName As String) As MELRADEXServerItem
        Return Me.Servers.FirstOrDefault(Function(s) s.ServerName.Equals(ComputerName, StringComparison.InvariantCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' Reads the agent configs, connections and servers from the database. Configs come first, so
    ''' each server item finds its configs when its row arrives. Each item then holds the database's
    ''' GUID, its control value DatabaseGUID, as its DBGuid.
    ''' </summary>
    Public Sub InitializeFromDatabase()
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InitializeFromDatabase", -2)
            For Each Tbl As DataTable In ServerTables()
                Dim daSQL As SqlClient.SqlDataAdapter = Nothing
                Dim daOle As OleDb.OleDbDataAdapter = Nothing
                cAdoNet.DataAdapterInit(Tbl, True, daSQL, daOle, False, "")
                Me.m_daSQL(Tbl) = daSQL
                Me.m_daOle(Tbl) = daOle
                cAdoNet.DataAdapterFill(Tbl, g_ServersTables, daSQL, daOle, False, 0)
            Next
            Dim DatabaseGUID As Object = Nothing
            cAdoNet.ExecuteCmd("SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName", CommandType.Text, 600, New Object() {"DatabaseGUID"}, New String() {"@ItemName"}, DatabaseGUID, True)
            For Each Server As MELRADEXServerItem In Me.Servers
                Guid.TryParse(Convert.ToString(DatabaseGUID), Server.DBGuid)
            Next
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Sub

    ''' <summary>Prepares every item for writing and writes the changed rows. True when anything was written.</summary>
    Public Function UpdateDatabase() As Boolean
        Dim PushCount As Integer
        Try
            PushCount = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".UpdateDatabase", -2)
            For Each Server As MELRADEXServerItem In Me.Servers.ToList
                Server.PrepareForWrite()
            Next
            If Not g_ServersTables.HasChanges Then Return False
            For Each Tbl As DataTable In Enumerable.Reverse(ServerTables())
                Try
                    cAdoNet.DataAdapterUpdate(Tbl, Me.m_daSQL(Tbl), Me.m_daOle(Tbl))
                Catch ex As DBConcurrencyException
                    ' Another process wrote these rows since they were read: read them again as stored, put
                    ' this process's changed values back on them, then write again. A server row that passed its
                    ' check as stored gets its check value from the values written.
                    Dim Mine As DataTable = Tbl.GetChanges(DataRowState.Modified Or DataRowState.Deleted)
                    cAdoNet.DataAdapterFill(Tbl, g_ServersTables, Me.m_daSQL(Tbl), Me.m_daOle(Tbl), True)
                    For Each Row As DataRow In Mine.Rows
                        Dim Stored As DataRow = Tbl.Rows.Find(Tbl.PrimaryKey.Select(Function(Key) Row(Key.ColumnName, DataRowVersion.Original)).ToArray)
                        If Row.RowState = DataRowState.Deleted Then
                            Stored.Delete()
                            Continue For
                        End If
                        Dim Server As DBServers.ServersRow = TryCast(Stored, DBServers.ServersRow)
                        Dim Valid As Boolean = Server IsNot Nothing AndAlso Security2Of(Server) = Server.Security2
                        For Each Col As DataColumn In Mine.Columns
                            If Not Equals(Row(Col, DataRowVersion.Original), Row(Col)) Then Stored(Col.ColumnName) = Row(Col)
                        Next
                        If Valid Then Server.Security2 = Security2Of(Server)
                    Next
                    cAdoNet.DataAdapterUpdate(Tbl, Me.m_daSQL(Tbl), Me.m_daOle(Tbl))
                End Try
            Next
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushCount)
        End Try
    End Function

    ''' <summary>Disposes of the items and the data adapters; the process is left without a server set.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Server As MELRADEXServerItem In Me.Servers
            Server.Dispose()
        Next
        For Each Adapter As IDisposable In Me.m_daSQL.Values.Cast(Of IDisposable).Concat(Me.m_daOle.Values)
            If Adapter IsNot Nothing Then Adapter.Dispose()
        Next
        If g_ServerSet Is Me Then g_ServerSet = Nothing
    End Sub

    Private Shared Function ServerTables() As DataTable()
        Return New DataTable() {g_ServersTables.AgentConfigs, g_ServersTables.AgentConnections, g_ServersTables.Servers}
    End Function

    Private Sub ServersRowChanged(sender As Object, e As DBServers.ServersRowChangeEvent) Handles m_ServersTable.ServersRowChanged
        ' Only a stored row makes an item here: one filled or merged in, and so Unchanged. A row
        ' still Added has never been saved, and its item is made by whoever adds it.
        If e.Row.RowState <> DataRowState.Unchanged OrElse Me.Item(e.Row.ServerId) IsNot Nothing Then Exit Sub
        Dim Server As New MELRADEXServerItem(e.Row.ServerName, e.Row.ServerId, e.Row, False, Me, False)
        For Each Config As DBServers.AgentConfigsRow In g_ServersTables.AgentConfigs
            If Config.RowState <> DataRowState.Deleted AndAlso Config.AgentId = Server.ServerId Then Server.AgentConfigs.Add(New AgentConfig(Server, Config))
        Next
        Me.Servers.Add(Server)
    End Sub

    Private Sub ServersRowDeleting(sender As Object, e As DBServers.ServersRowChangeEvent) Handles m_ServersTable.ServersRowDeleting
        Me.Servers.Remove(Me.Item(e.Row.ServerId))
    End Sub

    ''' <summary>True when Row differs from its stored form; a Modified row whose values are all back to the stored ones is first made Unchanged.</summary>
    Friend Shared Function RowHasChanges(Tbl As DataTable, Row As DataRow) As Boolean
        If Row.RowState = DataRowState.Modified Then cAdoNet.VerifyRowChanged(Tbl, Row)
        Return Row.RowState <> DataRowState.Unchanged
    End Function

    ''' <summary>Stamps AlterDate and AlterUser on a changed row that is still to be written.</summary>
    Friend Shared Sub StampChangedRow(Tbl As DataTable, Row As DataRow)
        If RowHasChanges(Tbl, Row) AndAlso Row.RowState <> DataRowState.Deleted Then
            Row("AlterDate") = Date.UtcNow
            Row("AlterUser") = MELRADEXCommon.UserAndMachineNames
        End If
    End Sub

    ''' <summary>Marks a stored row Deleted and returns True; a row never stored is removed from Tbl.</summary>
    Friend Shared Function DeleteRow(Tbl As DataTable, Row As DataRow) As Boolean
        Select Case Row.RowState
            Case DataRowState.Added
                Tbl.Rows.Remove(Row)
            Case DataRowState.Unchanged, DataRowState.Modified
                Row.Delete()
                Return True
        End Select
        Return False
    End Function

    Private Shared Function Security2Of(Row As DBServers.ServersRow) As Integer
        Return Servers_Security2_Calc(Row.ServerId, Row.NetType, Row.NetSubType, Row.DateChecked, Row.Flags, Row.VersionMajor, Row.VersionMinor, Row.SV_Type, Row.SV_Flags, Row.LicensedUse, Row.ProductUse)
    End Function

    ''' <summary>
    ''' The check value of a Servers row, over the columns that say what the computer is and what it
    ''' may run. A row whose stored Security2 differs from this was changed outside the program.
    ''' DateChecked counts by its day, which survives the database's rounding of times.
    ''' </summary>
    Public Shared Function Servers_Security2_Calc(ServerId As Integer, NetType As Short, NetSubType As Integer, DateChecked As Date, Flags As Integer,
                                                  VersionMajor As Integer, VersionMinor As Integer, SV_Type As Integer, SV_Flags As Integer,
                                                  LicensedUse As Integer, ProductUse As Integer) As Integer
        Dim Values As String = FormattableString.Invariant($"{ServerId}|{NetType}|{NetSubType}|{DateChecked:yyyyMMdd}|{Flags}|{VersionMajor}|{VersionMinor}|{SV_Type}|{SV_Flags}|{LicensedUse}|{ProductUse}")
        Using Sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Return BitConverter.ToInt32(Sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Values)), 0)
        End Using
    End Function
End Class
