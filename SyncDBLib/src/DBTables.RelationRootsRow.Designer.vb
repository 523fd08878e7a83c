Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class RelationRootsRow
        Inherits Global.System.Data.DataRow
        
        Private tableRelationRoots As RelationRootsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastScheduleId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastScheduleIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastScheduleId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastScheduleIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BusyScheduleId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.BusyScheduleIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BusyScheduleId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.BusyScheduleIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BusyExecId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.BusyExecIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BusyExecId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.BusyExecIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BusyMachine() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.BusyMachineColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BusyMachine' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.BusyMachineColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BusyProcessId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.BusyProcessIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BusyProcessId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.BusyProcessIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UserId() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.UserIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'UserId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.UserIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.AlterDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterDate' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.AlterDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterUser() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.AlterUserColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterUser' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.AlterUserColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SchedulerUsed() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.SchedulerUsedColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SchedulerUsed' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.SchedulerUsedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastDuration() As Double
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastDurationColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastDuration' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastDurationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastBlocksize() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastBlocksizeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastBlocksize' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastBlocksizeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastNumFiles() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastNumFilesColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastNumFiles' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastNumFilesColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastNumScanned() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastNumScannedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastNumScanned' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastNumScannedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastBytesPerSecond() As Double
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastBytesPerSecondColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastBytesPerSecond' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastBytesPerSecondColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RetryFileCount() As Short
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.RetryFileCountColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RetryFileCount' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.RetryFileCountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RetryFileWait() As Double
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.RetryFileWaitColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RetryFileWait' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.RetryFileWaitColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PriorityId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.PriorityIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriorityId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.PriorityIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Compression() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.CompressionColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Compression' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.CompressionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Encryption() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.EncryptionColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Encryption' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.EncryptionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MaxDeletesWarning() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.MaxDeletesWarningColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MaxDeletesWarning' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.MaxDeletesWarningColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MaxDeletesCancel() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.MaxDeletesCancelColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MaxDeletesCancel' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.MaxDeletesCancelColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BusyAgentId() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.BusyAgentIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'BusyAgentId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.BusyAgentIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ScanSecurDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.ScanSecurDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ScanSecurDate' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.ScanSecurDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NextSecurityId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.NextSecurityIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NextSecurityId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.NextSecurityIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NextNodeId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.NextNodeIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NextNodeId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.NextNodeIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NextFileId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.NextFileIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NextFileId' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.NextFileIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastCompleted() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastCompletedColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastCompleted' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastCompletedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastFullScanDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastFullScanDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastFullScanDate' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastFullScanDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastFullScanFiles() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastFullScanFilesColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastFullScanFiles' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastFullScanFilesColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LastFullScanDuration() As Double
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.LastFullScanDurationColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LastFullScanDuration' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.LastFullScanDurationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IsLPJob() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableRelationRoots.IsLPJobColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IsLPJob' in table 'RelationRoots' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRoots.IsLPJobColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDesktopFolderIdNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.DesktopFolderIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDesktopFolderIdNull()
            Me(Me.tableRelationRoots.DesktopFolderIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRelationNameNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.RelationNameColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRelationNameNull()
            Me(Me.tableRelationRoots.RelationNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRelationDescNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.RelationDescColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRelationDescNull()
            Me(Me.tableRelationRoots.RelationDescColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsLastExecutedNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.LastExecutedColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetLastExecutedNull()
            Me(Me.tableRelationRoots.LastExecutedColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsLastScheduleIdNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.LastScheduleIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetLastScheduleIdNull()
            Me(Me.tableRelationRoots.LastScheduleIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsBusyScheduleIdNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.BusyScheduleIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetBusyScheduleIdNull()
            Me(Me.tableRelationRoots.BusyScheduleIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsBusyExecIdNull() As Boolean
            Return Me.IsNull(Me.tableRelationRoots.BusyExecIdColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetBusyExecIdNull()
            Me(Me.tableRelationRoots.BusyExecIdColumn) = Global.System.Convert.DBNull
        End Sub
        
    End Class
    
End Class
