Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ServersRow
        Inherits Global.System.Data.DataRow
        
        Private tableServers As ServersDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SV_Type() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.SV_TypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SV_Type' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SV_TypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VersionMajor() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.VersionMajorColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'VersionMajor' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.VersionMajorColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VersionMinor() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.VersionMinorColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'VersionMinor' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.VersionMinorColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Provider() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.ProviderColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Provider' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.ProviderColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PriorityAdjust() As Short
            Get
                Try 
                    Return CType(Me(Me.tableServers.PriorityAdjustColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriorityAdjust' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.PriorityAdjustColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NetType() As Short
            Get
                Try 
                    Return CType(Me(Me.tableServers.NetTypeColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NetType' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.NetTypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NetSubType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.NetSubTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NetSubType' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.NetSubTypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SV_Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.SV_FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SV_Flags' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SV_FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Security() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.SecurityColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Security' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SecurityColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Security2() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.Security2Column),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Security2' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.Security2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DateChecked() As Date
            Get
                Try 
                    Return CType(Me(Me.tableServers.DateCheckedColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateChecked' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.DateCheckedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentReg1() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.AgentReg1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentReg1' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AgentReg1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentReg2() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.AgentReg2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentReg2' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AgentReg2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DBReg1() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.DBReg1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DBReg1' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.DBReg1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DBReg2() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.DBReg2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DBReg2' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.DBReg2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DomainName() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.DomainNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DomainName' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.DomainNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SID() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.SIDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SID' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CertFindType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.CertFindTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CertFindType' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.CertFindTypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CertMatchValue() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.CertMatchValueColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CertMatchValue' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.CertMatchValueColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ClientId() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.ClientIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ClientId' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.ClientIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ServiceConfigFlags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.ServiceConfigFlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ServiceConfigFlags' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.ServiceConfigFlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LicensedUse() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.LicensedUseColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LicensedUse' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.LicensedUseColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ProductUse() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.ProductUseColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ProductUse' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.ProductUseColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MaxFileCopies() As Short
            Get
                Try 
                    Return CType(Me(Me.tableServers.MaxFileCopiesColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MaxFileCopies' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.MaxFileCopiesColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MaxDiskBusy() As Single
            Get
                Try 
                    Return CType(Me(Me.tableServers.MaxDiskBusyColumn),Single)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MaxDiskBusy' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.MaxDiskBusyColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemLimitBytesPerMS() As Single
            Get
                Try 
                    Return CType(Me(Me.tableServers.SystemLimitBytesPerMSColumn),Single)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SystemLimitBytesPerMS' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SystemLimitBytesPerMSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemLimitPercentOfNet() As Single
            Get
                Try 
                    Return CType(Me(Me.tableServers.SystemLimitPercentOfNetColumn),Single)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SystemLimitPercentOfNet' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SystemLimitPercentOfNetColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentTracePath() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.AgentTracePathColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentTracePath' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AgentTracePathColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentOptions() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.AgentOptionsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentOptions' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AgentOptionsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ServiceVersion() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.ServiceVersionColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ServiceVersion' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.ServiceVersionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableServers.AlterDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterDate' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AlterDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterUser() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.AlterUserColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterUser' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.AlterUserColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property StorageType() As Short
            Get
                Try 
                    Return CType(Me(Me.tableServers.StorageTypeColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'StorageType' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.StorageTypeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property StorageAccessName() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.StorageAccessNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'StorageAccessName' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.StorageAccessNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SendIPAddress() As String
            Get
                Try 
                    Return CType(Me(Me.tableServers.SendIPAddressColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SendIPAddress' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SendIPAddressColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property HasScheduler() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableServers.HasSchedulerColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'HasScheduler' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.HasSchedulerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SchedBusyProcessId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.SchedBusyProcessIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SchedBusyProcessId' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.SchedBusyProcessIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MonitorId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableServers.MonitorIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MonitorId' in table 'Servers' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableServers.MonitorIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsServerNameNull() As Boolean
            Return Me.IsNull(Me.tableServers.ServerNameColumn)
        End Function
        
    End Class
    
End Class
