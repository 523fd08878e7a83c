' Stand-in for the connection part of SQL Server Management Objects (SMO), whose served package does not
' load under Mono: a connection to one SQL Server instance through System.Data.SqlClient.
Namespace Global.Microsoft.SqlServer.Management.Common

    Public Enum ExecutionStatus
        Inactive
        InProgress
        Succeeded
        Failed
    End Enum

    Public Class ServerMessageEventArgs : Inherits EventArgs
    End Class

    Public Delegate Sub ServerMessageEventHandler(sender As Object, e As ServerMessageEventArgs)

    ''' <summary>Login settings of one instance; SqlConnectionObject is built from them on first use.</summary>
    Public Class ServerConnection
        Private m_Connection As SqlConnection

        Public Property ServerInstance As String = "(local)"
        Public Property LoginSecure As Boolean = True
        Public Property Login As String = ""
        Public Property Password As String = ""
        Public Property DatabaseName As String = ""
        Public Property ConnectTimeout As Integer = 15
        ''' <summary>Seconds a command may run; 0 waits without limit.</summary>
        Public Property StatementTimeout As Integer = 600
        ''' <summary>Seconds a statement waits for a lock; -1 waits without limit.</summary>
        Public Property LockTimeout As Integer = -1

        Public ReadOnly Property SqlConnectionObject As SqlConnection
            Get
                If m_Connection Is Nothing Then m_Connection = New SqlConnection(ConnectionString)
                Return m_Connection
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return m_Connection IsNot Nothing AndAlso m_Connection.State = ConnectionState.Open
            End Get
        End Property

        Friend ReadOnly Property ConnectionString As String
            Get
                Dim Csb As New SqlConnectionStringBuilder With {.DataSource = ServerInstance, .IntegratedSecurity = LoginSecure, .ConnectTimeout = ConnectTimeout}
                If Not LoginSecure Then
                    Csb.UserID = Login
                    Csb.Password = Password
                End If
                If Not String.IsNullOrEmpty(DatabaseName) Then Csb.InitialCatalog = DatabaseName
                Return Csb.ConnectionString
            End Get
        End Property

        ''' <summary>The same settings on a connection of its own.</summary>
        Public Function Copy() As ServerConnection
            Return New ServerConnection With {.ServerInstance = ServerInstance, .LoginSecure = LoginSecure, .Login = Login, .Password = Password,
                .DatabaseName = DatabaseName, .ConnectTimeout = ConnectTimeout, .StatementTimeout = StatementTimeout, .LockTimeout = LockTimeout}
        End Function

        ''' <summary>A command on a new connection, opened and set to LockTimeout; the caller disposes of its connection.</summary>
        Friend Function NewCommand(Sql As String, Optional Database As String = Nothing) As SqlCommand
            Dim Conn As New SqlConnection(ConnectionString)
            Conn.Open()
            If Database IsNot Nothing Then Conn.ChangeDatabase(Database)
            Using SetLock As New SqlCommand("SET LOCK_TIMEOUT " & If(LockTimeout < 0, -1, LockTimeout * 1000), Conn)
                SetLock.ExecuteNonQuery()
            End Using
            Return New SqlCommand(Sql, Conn) With {.CommandTimeout = StatementTimeout}
        End Function

        ''' <summary>Runs a query with its parameters (name, value pairs) and returns its first result set.</summary>
        Friend Function ExecuteWithResults(Sql As String, Database As String, ParamArray Params() As Object) As DataTable
            Using Cmd = NewCommand(Sql, Database), Conn = Cmd.Connection
                For i = 0 To Params.Length - 2 Step 2
                    Cmd.Parameters.AddWithValue(CStr(Params(i)), Params(i + 1))
                Next
                Dim Table As New DataTable
                Using Reader = Cmd.ExecuteReader
                    Table.Load(Reader)
                End Using
                Return Table
            End Using
        End Function
    End Class
End Namespace
