Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class RelationRulesRow
        Inherits Global.System.Data.DataRow
        
        Private tableRelationRules As RelationRulesDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableRelationRules = CType(Me.Table,RelationRulesDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RelationId() As Integer
            Get
                Return CType(Me(Me.tableRelationRules.RelationIdColumn),Integer)
            End Get
            Set
                Me(Me.tableRelationRules.RelationIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RuleNumber() As Short
            Get
                Return CType(Me(Me.tableRelationRules.RuleNumberColumn),Short)
            End Get
            Set
                Me(Me.tableRelationRules.RuleNumberColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SubDir() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.SubDirColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SubDir' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.SubDirColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Method() As Short
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.MethodColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Method' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.MethodColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SaveHistory() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.SaveHistoryColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'SaveHistory' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.SaveHistoryColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DoSubs() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.DoSubsColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DoSubs' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.DoSubsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FileMask() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FileMaskColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FileMask' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FileMaskColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IncludeAttr() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.IncludeAttrColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'IncludeAttr' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.IncludeAttrColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ExcludeAttr() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.ExcludeAttrColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ExcludeAttr' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.ExcludeAttrColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ForceAttrOn() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.ForceAttrOnColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ForceAttrOn' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.ForceAttrOnColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ForceAttrOff() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.ForceAttrOffColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ForceAttrOff' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.ForceAttrOffColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DateLow() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.DateLowColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateLow' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.DateLowColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DateHigh() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.DateHighColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateHigh' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.DateHighColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DateRelative() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.DateRelativeColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DateRelative' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.DateRelativeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.AlterDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterDate' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.AlterDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterUser() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.AlterUserColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterUser' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.AlterUserColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RetryBusyCount() As Short
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.RetryBusyCountColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RetryBusyCount' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.RetryBusyCountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RetryBusyWait() As Double
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.RetryBusyWaitColumn),Double)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RetryBusyWait' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.RetryBusyWaitColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FilterFileSize() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FilterFileSizeColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FilterFileSize' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FilterFileSizeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DeleteFileSize() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.DeleteFileSizeColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DeleteFileSize' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.DeleteFileSizeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ArchiveRuleId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.ArchiveRuleIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ArchiveRuleId' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.ArchiveRuleIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RestoreDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.RestoreDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RestoreDate' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.RestoreDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags2() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.Flags2Column),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags2' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.Flags2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MigratedUserPassword() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.MigratedUserPasswordColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'MigratedUserPassword' in table 'RelationRules' is DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.MigratedUserPasswordColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NewUserName() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.NewUserNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NewUserName' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.NewUserNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NewGroupName() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.NewGroupNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NewGroupName' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.NewGroupNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NewShareName() As String
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.NewShareNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NewShareName' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.NewShareNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FolderIncludeAttr() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FolderIncludeAttrColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FolderIncludeAttr' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FolderIncludeAttrColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FolderExcludeAttr() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FolderExcludeAttrColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FolderExcludeAttr' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FolderExcludeAttrColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FolderForceAttrOn() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FolderForceAttrOnColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FolderForceAttrOn' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FolderForceAttrOnColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FolderForceAttrOff() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.FolderForceAttrOffColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'FolderForceAttrOff' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.FolderForceAttrOffColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PriorityAdjust() As Short
            Get
                Try 
                    Return CType(Me(Me.tableRelationRules.PriorityAdjustColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PriorityAdjust' in table 'RelationRules' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableRelationRules.PriorityAdjustColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RelationRootsRow() As RelationRootsRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}")),RelationRootsRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("{58229F14-ACF9-11D3-9BE8-0050DA6BFA5E}"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsSubDirNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.SubDirColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetSubDirNull()
            Me(Me.tableRelationRules.SubDirColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMethodNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.MethodColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMethodNull()
            Me(Me.tableRelationRules.MethodColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsSaveHistoryNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.SaveHistoryColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetSaveHistoryNull()
            Me(Me.tableRelationRules.SaveHistoryColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDoSubsNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.DoSubsColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDoSubsNull()
            Me(Me.tableRelationRules.DoSubsColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsFileMaskNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.FileMaskColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetFileMaskNull()
            Me(Me.tableRelationRules.FileMaskColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsIncludeAttrNull() As Boolean
            Return Me.IsNull(Me.tableRelationRules.IncludeAttrColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetIncludeAttrNull()
            Me(Me.tableRelationRules.IncludeAttrColumn) = Global.System.Convert.DBNull
        End Sub
        
    End Class
    
End Class
