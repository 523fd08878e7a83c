Option Explicit On

''' <summary>
''' The program's database connection: SQL Server through SqlClient (with a failover partner) when
''' SQLDBName is set, else a Jet file through OleDb. The connection settings live in the file
''' DBInfoFileName (MELRADEXAdoNet.xml) in DBInfoFolder, one row of the table MELRADEXAdoNet.
''' </summary>
Public Class MELRADEXAdoNet
    Implements IDisposable

    Private m_cMELRADEX As MELRADEXCommon
    Private m_ConnString As String = ""
    Private m_SQLConnection As SqlConnection
    Private m_OleConnection As OleDbConnection
    Private m_Transaction As DbTransaction

    Public Sub New(clsMELRADEX As MELRADEXCommon)
        m_cMELRADEX = clsMELRADEX
    End Sub

    ''' <summary>Callers that run several commands as one step hold this lock; each command takes it too.</summary>
    Public ReadOnly Property ClassLock As New Threading.Mutex(False)

    Public Property JetPath As String = ""
    Public Property SQLServerName As String = ""
    Public Property SQLDBName As String = ""
    Public Property SQLFailoverPartner As String = ""
    ''' <summary>The encoded SQL Server login name; empty means a trusted connection.</summary>
    Public Property Register1 As String = ""
    ''' <summary>The encoded SQL Server password.</summary>
    Public Property Register2 As String = ""
    Public Property ConnectionPooling As Boolean = True
    Private m_DBInfoFileName As String = "MELRADEXAdoNet.xml"
    ''' <summary>The settings file's name; an empty name, as the programs hand it to ValidateDB, is MELRADEXAdoNet.xml.</summary>
    Public Property DBInfoFileName As String
        Get
            Return m_DBInfoFileName
        End Get
        Set(value As String)
            m_DBInfoFileName = If(Len(value) > 0, value, "MELRADEXAdoNet.xml")
        End Set
    End Property

    Public ReadOnly Property DBInfoFolder As String
        Get
            Return m_cMELRADEX.SharedDataFolderForProductVersion
        End Get
    End Property

    ''' <summary>The database's name: the SQL Server database, or the Jet file's name without its extension.</summary>
    Public ReadOnly Property DatabaseName As String
        Get
            Return If(IsSqlServer, SQLDBName, IO.Path.GetFileNameWithoutExtension(JetPath))
        End Get
    End Property

    ''' <summary>The Jet file of the database.</summary>
    Public ReadOnly Property DatabasePath As String
        Get
            Return JetPath
        End Get
    End Property

    ''' <summary>The folder of the database's lock files, which the programs on every computer share,
    ''' ending with a backslash: the control value LockFolder, or the settings' folder without one.</summary>
    Public ReadOnly Property LockPath As String
        Get
            Dim Folder As Object = Nothing
            ExecuteCmd("Select StringValue from MELRADEX_Control where ItemName=" & If(IsJet, "?", "@ItemName"), CommandType.Text, 600, {"LockFolder"}, {"@ItemName"}, Folder, True)
            Dim Text As String = m_cMELRADEX.MELRADEX_StringFromObj(Folder)
            Return m_cMELRADEX.MELRADEX_BackslashAtEnd(If(Len(Text) > 0, Text, DBInfoFolder))
        End Get
    End Property

    Public ReadOnly Property IsSqlServer As Boolean
        Get
            Return Len(SQLDBName) > 0
        End Get
    End Property

    Public ReadOnly Property IsJet As Boolean
        Get
            Return Not IsSqlServer
        End Get
    End Property

    Public ReadOnly Property SQLDBConnection As SqlConnection
        Get
            Return m_SQLConnection
        End Get
    End Property

    Public ReadOnly Property OleDBConnection As OleDbConnection
        Get
            Return m_OleConnection
        End Get
    End Property

    ''' <summary>Longest text a column or parameter holds: 4000 characters on SQL Server, 255 on Jet.</summary>
    Public ReadOnly Property MaxTextLengthNum(SqlServer As Boolean) As Integer
        Get
            Return If(SqlServer, 4000, 255)
        End Get
    End Property

    ''' <summary>The connection string built from the settings, unless one was set.</summary>
    Public Property DBConnString As String
        Get
            If Len(m_ConnString) > 0 Then Return m_ConnString
            If IsSqlServer Then
                Dim sb As New SqlConnectionStringBuilder
                sb.DataSource = SQLServerName
                If Len(SQLFailoverPartner) > 0 Then sb.FailoverPartner = SQLFailoverPartner
                sb.InitialCatalog = SQLDBName
                If Len(Register1) = 0 Then
                    sb.IntegratedSecurity = True
                Else
                    sb.UserID = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Register1, 1)
                    sb.Password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Register2, 2)
                End If
                ' Kept, so that a second connection can be made from SQLDBConnection.ConnectionString.
                sb.PersistSecurityInfo = True
                sb.Pooling = ConnectionPooling
                ' The program uses no ambient transactions: one that a service call leaves on the thread
                ' is not joined.
                sb.Enlist = False
                Return sb.ConnectionString
            End If
            Dim ob As New OleDbConnectionStringBuilder
            ob.Provider = "Microsoft.Jet.OLEDB.4.0"
            ob.DataSource = JetPath
            If Not ConnectionPooling Then ob("OLE DB Services") = -2
            Return ob.ConnectionString
        End Get
        Set(value As String)
            m_ConnString = value
        End Set
    End Property

#Region " Connection settings"
    Private Function NewInfoTable() As DataTable
        Dim dt As New DataTable("MELRADEXAdoNet")
        For Each Name As String In {"JetPath", "SQLServerName", "SQLDBName", "Register1", "Register2", "SQLFailoverPartner"}
            dt.Columns.Add(Name, GetType(String))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Takes the database to use: a Jet file (DataSource or JetPath) or a SQL Server database. With
    ''' neither given, the settings saved in DBInfoFolder &amp; DBInfoFileName are read back, the
    ''' encoded login included; a missing file leaves the settings as they are.
    ''' </summary>
    Public Sub SaveConnectionInfo(Optional DataSource As String = "", Optional FailoverPartner As String = "", Optional JetPath As String = "",
                                  Optional ServerName As String = "", Optional DBName As String = "")
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.SaveConnectionInfo", -2)
        Try
            m_ConnString = ""
            If Len(JetPath) = 0 Then JetPath = DataSource
            If Len(JetPath) > 0 OrElse Len(DBName) > 0 Then
                Me.JetPath = JetPath
                SQLServerName = ServerName
                SQLDBName = DBName
                SQLFailoverPartner = FailoverPartner
                Return
            End If
            Dim FileName As String = DBInfoFolder & DBInfoFileName
            If Not IO.File.Exists(FileName) Then Return
            Using dt As DataTable = NewInfoTable()
                dt.ReadXml(FileName)
                If dt.Rows.Count = 0 Then Return
                With dt.Rows(0)
                    Me.JetPath = m_cMELRADEX.MELRADEX_StringFromObj(.Item("JetPath"))
                    SQLServerName = m_cMELRADEX.MELRADEX_StringFromObj(.Item("SQLServerName"))
                    SQLDBName = m_cMELRADEX.MELRADEX_StringFromObj(.Item("SQLDBName"))
                    Register1 = m_cMELRADEX.MELRADEX_StringFromObj(.Item("Register1"))
                    Register2 = m_cMELRADEX.MELRADEX_StringFromObj(.Item("Register2"))
                    SQLFailoverPartner = m_cMELRADEX.MELRADEX_StringFromObj(.Item("SQLFailoverPartner"))
                End With
            End Using
        Finally
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>Writes the settings to Folder &amp; FileName, by default DBInfoFolder &amp; DBInfoFileName.</summary>
    Public Sub WriteConnectionInfo(Optional Folder As String = "", Optional FileName As String = "")
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.WriteConnectionInfo", -2)
        Try
            If Len(Folder) = 0 Then Folder = DBInfoFolder
            If Len(FileName) = 0 Then FileName = DBInfoFileName
            IO.Directory.CreateDirectory(Folder)
            Using dt As DataTable = NewInfoTable()
                dt.Rows.Add(JetPath, SQLServerName, SQLDBName, Register1, Register2, SQLFailoverPartner)
                dt.WriteXml(m_cMELRADEX.MELRADEX_BackslashAtEnd(Folder) & FileName)
            End Using
        Finally
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub
#End Region

#Region " Open and close"
    Private ReadOnly Property IsOpen As Boolean
        Get
            If IsSqlServer Then Return m_SQLConnection IsNot Nothing AndAlso m_SQLConnection.State <> ConnectionState.Closed
            Return m_OleConnection IsNot Nothing AndAlso m_OleConnection.State <> ConnectionState.Closed
        End Get
    End Property

    ''' <summary>The connection of the active provider, holding the current settings while it is closed.</summary>
    Private Function Connection() As DbConnection
        If IsSqlServer Then
            If m_SQLConnection Is Nothing Then m_SQLConnection = New SqlConnection
            If m_SQLConnection.State = ConnectionState.Closed Then m_SQLConnection.ConnectionString = DBConnString
            Return m_SQLConnection
        End If
        If m_OleConnection Is Nothing Then m_OleConnection = New OleDbConnection
        If m_OleConnection.State = ConnectionState.Closed Then m_OleConnection.ConnectionString = DBConnString
        Return m_OleConnection
    End Function

    ''' <summary>
    ''' Opens the database; WasOpen tells whether it was open already. Returns 0, or the number of
    ''' the error that is then the common object's current error (and thrown when ThrowOnError).
    ''' </summary>
    Public Function OpenDatabase(Optional ConnectString As String = "", Optional ByRef WasOpen As Boolean = False, Optional ThrowOnError As Boolean = False) As Integer
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.OpenDatabase", -2)
        Try
            ClassLock.WaitOne()
            If Len(ConnectString) > 0 Then m_ConnString = ConnectString
            WasOpen = IsOpen
            If Not WasOpen Then Connection().Open()
            Return 0
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_ErrAttach(0, "JetPath=" & JetPath & ", SQLServerName=" & SQLServerName & ", SQLDBName=" & SQLDBName,
                                           True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, ex)
            If ThrowOnError Then Throw
            Return m_cMELRADEX.MELRADEXErr_Number
        Finally
            ClassLock.ReleaseMutex()
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Function

    ''' <summary>Closes the database; ClearPool also drops the pooled connections, so the database is let go.</summary>
    Public Sub CloseDB(Optional ClearPool As Boolean = False)
        Try
            ClassLock.WaitOne()
            If m_SQLConnection IsNot Nothing Then
                m_SQLConnection.Close()
                If ClearPool Then SqlConnection.ClearPool(m_SQLConnection)
            End If
            If m_OleConnection IsNot Nothing Then
                m_OleConnection.Close()
                If ClearPool Then OleDbConnection.ReleaseObjectPool()
            End If
        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseDB()
        If m_SQLConnection IsNot Nothing Then m_SQLConnection.Dispose()
        If m_OleConnection IsNot Nothing Then m_OleConnection.Dispose()
        m_SQLConnection = Nothing
        m_OleConnection = Nothing
        ClassLock.Close()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Commands"
    ''' <summary>A command on the open connection; Values are bound in order, named by Names.</summary>
    Private Function NewCommand(SQL As String, CmdType As CommandType, Timeout As Integer, Values As Object(), Names As String()) As DbCommand
        If Not IsOpen Then OpenDatabase("", Nothing, True)
        Dim Cmd As DbCommand = Connection().CreateCommand()
        Cmd.Transaction = m_Transaction
        Cmd.CommandText = SQL
        Cmd.CommandType = CmdType
        Cmd.CommandTimeout = Timeout
        If Values IsNot Nothing Then
            For i As Integer = 0 To Values.Length - 1
                Dim Param As DbParameter = Cmd.CreateParameter()
                Param.ParameterName = If(Names IsNot Nothing AndAlso i < Names.Length, Names(i), "@P" & i)
                Param.Value = If(Values(i), DBNull.Value)
                ' Jet takes no fractions of a second in a time stamp parameter.
                If TypeOf Param Is OleDbParameter AndAlso TypeOf Values(i) Is Date Then CType(Param, OleDbParameter).OleDbType = OleDbType.Date
                Cmd.Parameters.Add(Param)
            Next
        End If
        Return Cmd
    End Function

    ''' <summary>
    ''' Runs SQL. Result gets the first column of the first row it returns (Nothing when no row comes
    ''' back). Returns the number of rows the command changed; with Scalar, 1 or 0 for a row read.
    ''' </summary>
    Public Function ExecuteCmd(SQL As String, Optional CmdType As CommandType = CommandType.Text, Optional Timeout As Integer = 600,
                               Optional Values As Object() = Nothing, Optional Names As String() = Nothing,
                               Optional ByRef Result As Object = Nothing, Optional Scalar As Boolean = False) As Integer
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ExecuteCmd", -2)
        Try
            ClassLock.WaitOne()
            Using Cmd As DbCommand = NewCommand(SQL, CmdType, Timeout, Values, Names)
                If Scalar Then
                    Result = Cmd.ExecuteScalar()
                    Return If(Result Is Nothing, 0, 1)
                End If
                Result = Nothing
                Using Reader As DbDataReader = Cmd.ExecuteReader()
                    If Reader.FieldCount > 0 AndAlso Reader.Read() Then Result = Reader.GetValue(0)
                    Reader.Close()
                    Return Reader.RecordsAffected
                End Using
            End Using
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" & SQL, True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, ex)
            Throw
        Finally
            ClassLock.ReleaseMutex()
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Function

    ''' <summary>
    ''' Fills Table (a new one when Nothing, handed back in ResultTable) with the rows of SQL, after
    ''' emptying it unless Append. Returns the rows read, also in Records; SqlCmd or OleCmd hands
    ''' back the command. LoadSchema adds missing columns with their keys.
    ''' </summary>
    Public Function FillDataTable(SQL As String, Optional ByRef ResultTable As DataTable = Nothing, Optional CmdType As CommandType = CommandType.Text,
                                  Optional Timeout As Integer = 600, Optional Values As Object() = Nothing, Optional Names As String() = Nothing,
                                  Optional Append As Boolean = False, Optional Table As DataTable = Nothing, Optional ByRef Records As Integer = 0,
                                  Optional ByRef SqlCmd As SqlCommand = Nothing, Optional ByRef OleCmd As OleDbCommand = Nothing,
                                  Optional LoadSchema As Boolean = False) As Integer
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.FillDataTable", -2)
        Dim da As DbDataAdapter
        Try
            ClassLock.WaitOne()
            If Table Is Nothing Then Table = New DataTable
            Dim Cmd As DbCommand = NewCommand(SQL, CmdType, Timeout, Values, Names)
            If IsSqlServer Then
                SqlCmd = CType(Cmd, SqlCommand)
                da = New SqlDataAdapter(SqlCmd)
            Else
                OleCmd = CType(Cmd, OleDbCommand)
                da = New OleDbDataAdapter(OleCmd)
            End If
            Using da
                If LoadSchema Then da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                If Not Append Then Table.Clear()
                Records = da.Fill(Table)
            End Using
            ResultTable = Table
            Return Records
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" & SQL, True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, ex)
            Throw
        Finally
            ClassLock.ReleaseMutex()
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Function

    ''' <summary>Puts the provider's own words in place of the tokens in SQL: &lt;DELETE *&gt; is "DELETE *" on Jet and "DELETE" on SQL Server.</summary>
    Public Function FormatSQLCommands(SQL As String, Optional ParamVals As Object() = Nothing, Optional ForProcedure As Boolean = False,
                                      Optional ParamNames As String() = Nothing) As String
        Return SQL.Replace("<DELETE *>", If(IsJet, "DELETE *", "DELETE"))
    End Function

    ''' <summary>Value as a date literal in SQL text: 'yyyy-MM-ddTHH:mm:ss.fff' on SQL Server, #MM/dd/yyyy HH:mm:ss# on Jet.</summary>
    ''' <param name="ToUtc">True to turn a local time into UTC first.</param>
    Public Function SQLDateTime(Value As Date, Optional ToUtc As Boolean = False) As String
        If ToUtc Then Value = Value.ToUniversalTime
        If IsJet Then Return Value.ToString("\#MM\/dd\/yyyy HH\:mm\:ss\#", Globalization.CultureInfo.InvariantCulture)
        Return Value.ToString("\'yyyy-MM-dd\THH\:mm\:ss.fff\'", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The Jet form of a SQL Server command: each @name in its text becomes ?, and its
    ''' parameters follow in the order the text names them.</summary>
    Public Sub OleCmdFromSQLCmd(ByRef OleCmd As OleDbCommand, SqlCmd As SqlCommand)
        OleCmd = New OleDbCommand(Text.RegularExpressions.Regex.Replace(SqlCmd.CommandText, "@\w+", "?"))
        For Each Name As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(SqlCmd.CommandText, "@\w+")
            Dim Param As SqlParameter = SqlCmd.Parameters(Name.Value)
            OleCmd.Parameters.Add(New OleDbParameter(Param.ParameterName, Nothing) With {.DbType = Param.DbType, .Size = Param.Size, .Direction = Param.Direction,
                                  .SourceColumn = Param.SourceColumn, .SourceVersion = Param.SourceVersion, .IsNullable = Param.IsNullable})
        Next
    End Sub
#End Region

#Region " Data adapters"
    ''' <summary>
    ''' Makes the adapter of the active provider for Tbl, selecting SelectStmt (by default every row
    ''' of the table); BuildCmds adds its insert, update and delete commands, LoadSchema reads the
    ''' table's schema from the database.
    ''' </summary>
    Public Sub DataAdapterInit(Tbl As DataTable, BuildCmds As Boolean, ByRef daSQL As SqlDataAdapter, ByRef daOle As OleDbDataAdapter,
                               Optional LoadSchema As Boolean = False, Optional SelectStmt As String = "")
        Dim RtnLevel As Integer = m_cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterInit " & Tbl.TableName, -2)
        Dim da As DbDataAdapter
        Try
            ClassLock.WaitOne()
            If Len(SelectStmt) = 0 Then SelectStmt = "Select * from " & Tbl.TableName
            If Not IsOpen Then OpenDatabase("", Nothing, True)
            If IsSqlServer Then
                If daSQL Is Nothing Then daSQL = New SqlDataAdapter(New SqlCommand("", m_SQLConnection))
                daSQL.SelectCommand.CommandText = SelectStmt
                If BuildCmds Then
                    Dim cb As New SqlCommandBuilder(daSQL)
                    daSQL.InsertCommand = cb.GetInsertCommand(True)
                    daSQL.UpdateCommand = cb.GetUpdateCommand(True)
                    daSQL.DeleteCommand = cb.GetDeleteCommand(True)
                End If
                da = daSQL
            Else
                If daOle Is Nothing Then daOle = New OleDbDataAdapter(New OleDbCommand("", m_OleConnection))
                daOle.SelectCommand.CommandText = SelectStmt
                If BuildCmds Then
                    Dim cb As New OleDbCommandBuilder(daOle)
                    daOle.InsertCommand = cb.GetInsertCommand()
                    daOle.UpdateCommand = cb.GetUpdateCommand()
                    daOle.DeleteCommand = cb.GetDeleteCommand()
                End If
                da = daOle
            End If
            If LoadSchema Then da.FillSchema(Tbl, SchemaType.Source)
        Catch ex As Exception
            m_cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" & SelectStmt, True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, ex)
            Throw
        Finally
            ClassLock.ReleaseMutex()
            m_cMELRADEX.MELRADEX_RoutinePop(RtnLevel)
        End Try
    End Sub

    ''' <summary>Reads the rows of the adapter into Tbl, after emptying it unless Append.</summary>
    Public Sub DataAdapterFill(Tbl As DataTable, Tables As DataSet, daSQL As SqlDataAdapter, daOle As OleDbDataAdapter,
                               Optional Append As Boolean = False, Optional ByRef RecordsLoaded As Integer = 0)
        Try
            ClassLock.WaitOne()
            If Not Append Then Tbl.Clear()
            Enlist(If(IsSqlServer, CType(daSQL, DbDataAdapter), daOle))
            RecordsLoaded = If(IsSqlServer, daSQL.Fill(Tbl), daOle.Fill(Tbl))
        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Writes the changed rows of Tbl through the adapter; returns the rows written. A table that
    ''' was never loaded (no adapter) and holds no change has none to write.</summary>
    Public Function DataAdapterUpdate(Tbl As DataTable, daSQL As SqlDataAdapter, daOle As OleDbDataAdapter) As Integer
        If daSQL Is Nothing AndAlso daOle Is Nothing AndAlso Tbl.GetChanges() Is Nothing Then Return 0
        Try
            ClassLock.WaitOne()
            Enlist(If(IsSqlServer, CType(daSQL, DbDataAdapter), daOle))
            Return If(IsSqlServer, daSQL.Update(Tbl), daOle.Update(Tbl))
        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Function
#End Region

#Region " Transactions"
    ''' <summary>Starts a transaction on the open database (opening it when closed); the commands and adapters of
    ''' this object take part in it until CommitTransaction or RollbackTransaction. Timeout is the seconds each
    ''' adapter command of the transaction may take.</summary>
    Public Sub BeginTransaction(Optional IsolationLevel As Transactions.IsolationLevel = Transactions.IsolationLevel.Unspecified,
                                Optional Timeout As Integer = 600)
        Try
            ClassLock.WaitOne()
            If Not IsOpen Then OpenDatabase("", Nothing, True)
            m_Transaction = Connection().BeginTransaction(CType([Enum].Parse(GetType(Data.IsolationLevel), IsolationLevel.ToString), Data.IsolationLevel))
            m_TransactionTimeout = Timeout
        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub
    Private m_TransactionTimeout As Integer

    ''' <summary>Makes what the transaction wrote lasting; a transaction the database has ended already (after a
    ''' failure) is only let go. CloseDatabase closes the database afterwards.</summary>
    Public Sub CommitTransaction(Optional CloseDatabase As Boolean = False)
        EndTransaction(True, CloseDatabase)
    End Sub

    ''' <summary>Undoes what the transaction wrote. CloseDatabase closes the database afterwards.</summary>
    Public Sub RollbackTransaction(Optional CloseDatabase As Boolean = False)
        EndTransaction(False, CloseDatabase)
    End Sub

    Private Sub EndTransaction(Commit As Boolean, CloseDatabase As Boolean)
        Try
            ClassLock.WaitOne()
            If m_Transaction IsNot Nothing Then
                If m_Transaction.Connection IsNot Nothing Then
                    If Commit Then m_Transaction.Commit() Else m_Transaction.Rollback()
                End If
                m_Transaction.Dispose()
                m_Transaction = Nothing
            End If
            If CloseDatabase Then CloseDB()
        Finally
            ClassLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Gives the commands of an adapter the current transaction (Nothing when there is none).</summary>
    Private Sub Enlist(da As DbDataAdapter)
        For Each Cmd As DbCommand In {da.SelectCommand, da.InsertCommand, da.UpdateCommand, da.DeleteCommand}
            If Cmd Is Nothing Then Continue For
            Cmd.Transaction = m_Transaction
            If m_Transaction IsNot Nothing Then Cmd.CommandTimeout = m_TransactionTimeout
        Next
    End Sub
#End Region

#Region " Rows and values"
    ''' <summary>A modified row whose every column holds its original value again is marked unchanged.</summary>
    Public Sub VerifyRowChanged(Tbl As DataTable, Row As DataRow)
        VerifyRowChanged(m_cMELRADEX, Tbl, Row)
    End Sub

    ''' <summary>A modified row whose every column holds its original value again is marked unchanged.</summary>
    Public Shared Sub VerifyRowChanged(clsMELRADEX As MELRADEXCommon, Tbl As DataTable, Row As DataRow)
        If Row.RowState <> DataRowState.Modified Then Return
        For Each Col As DataColumn In Tbl.Columns
            If Not Object.Equals(Row(Col, DataRowVersion.Original), Row(Col, DataRowVersion.Current)) Then Return
        Next
        Row.AcceptChanges()
    End Sub

    ''' <summary>Makes WriteXml write the times of every table as they are held (UTC), not shifted to local time.</summary>
    Public Shared Sub ForceAllUTCTimes(Tables As DataSet)
        For Each Tbl As DataTable In Tables.Tables
            ForceAllUTCTimes(Tbl)
        Next
    End Sub

    Public Shared Sub ForceAllUTCTimes(Tbl As DataTable)
        For Each Col As DataColumn In Tbl.Columns
            If Col.DataType Is GetType(Date) AndAlso Col.DateTimeMode = DataSetDateTime.UnspecifiedLocal Then Col.DateTimeMode = DataSetDateTime.Unspecified
        Next
    End Sub

    ''' <summary>Copies the value of each column of Table from FromRow into ToRow, a row of a table with the same columns.</summary>
    Public Shared Sub CopyDataRow(Table As DataTable, FromRow As DataRow, ToRow As DataRow)
        For Each Col As DataColumn In Table.Columns
            ToRow(Col.ColumnName) = FromRow(Col)
        Next
    End Sub

    ''' <summary>The rows of Tbl as text, a line each; WithNames puts each column's name before its value.</summary>
    Public Shared Function DisplayTableRows(Tbl As DataTable, WithNames As Boolean) As String
        Dim Text As New System.Text.StringBuilder(Tbl.TableName & ": " & Tbl.Rows.Count & " rows")
        For Each Row As DataRow In Tbl.Rows
            Text.AppendLine()
            If Row.RowState = DataRowState.Deleted Then Text.Append("(deleted)") : Continue For
            Text.Append(String.Join(", ", Tbl.Columns.Cast(Of DataColumn).Select(Function(c) If(WithNames, c.ColumnName & "=", "") & Convert.ToString(Row(c)))))
        Next
        Return Text.ToString
    End Function

    Public Shared Function DisplayDatasetRows(Tables As DataSet, WithNames As Boolean) As String
        Return String.Join(Environment.NewLine, Tables.Tables.Cast(Of DataTable).Select(Function(t) DisplayTableRows(t, WithNames)))
    End Function

    ''' <summary>The next number above Number whose last digit is the modulus 11 check digit of the others.</summary>
    Public Function CheckDigitMod11Next(Number As Integer) As Integer
        Dim Base As Integer = Number \ 10
        Do
            Dim Sum As Integer = 0, Weight As Integer = 2
            Dim Rest As Integer = Base
            Do While Rest > 0
                Sum += (Rest Mod 10) * Weight
                Rest \= 10
                Weight += 1
            Loop
            Dim Check As Integer = (11 - Sum Mod 11) Mod 11
            If Check < 10 AndAlso Base * 10 + Check > Number Then Return Base * 10 + Check
            Base += 1
        Loop
    End Function
#End Region

End Class
