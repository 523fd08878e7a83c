Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class JobStatisticsDataTable
        Inherits Global.System.Data.TypedTableBase(Of JobStatisticsRow)
        
        Private columnExecId As Global.System.Data.DataColumn
        
        Private columnEventNum As Global.System.Data.DataColumn
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnScheduleId As Global.System.Data.DataColumn
        
        Private columnStartTime As Global.System.Data.DataColumn
        
        Private columnCompletionTime As Global.System.Data.DataColumn
        
        Private columnDuration As Global.System.Data.DataColumn
        
        Private columnBytesCopied As Global.System.Data.DataColumn
        
        Private columnBytesDeleted As Global.System.Data.DataColumn
        
        Private columnBytesTransmitted As Global.System.Data.DataColumn
        
        Private columnSourceBytes As Global.System.Data.DataColumn
        
        Private columnSourceBytesForDelta As Global.System.Data.DataColumn
        
        Private columnLocalDeltaBytes As Global.System.Data.DataColumn
        
        Private columnDeltaEfficiency As Global.System.Data.DataColumn
        
        Private columnFoldersAdded As Global.System.Data.DataColumn
        
        Private columnFoldersAltered As Global.System.Data.DataColumn
        
        Private columnFoldersRemoved As Global.System.Data.DataColumn
        
        Private columnFoldersScanned As Global.System.Data.DataColumn
        
        Private columnFilesAdded As Global.System.Data.DataColumn
        
        Private columnFilesReplaced As Global.System.Data.DataColumn
        
        Private columnFilesAltered As Global.System.Data.DataColumn
        
        Private columnFilesRemoved As Global.System.Data.DataColumn
        
        Private columnFilesScanned As Global.System.Data.DataColumn
        
        Private columnNumErrors As Global.System.Data.DataColumn
        
        Private columnNumExceptions As Global.System.Data.DataColumn
        
        Private columnServer As Global.System.Data.DataColumn
        
        Private columnUserId As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnRootNum As Global.System.Data.DataColumn
        
        Private columnSubfolder As Global.System.Data.DataColumn
        
        Private columnFileName As Global.System.Data.DataColumn
        
        Private columnIsSource As Global.System.Data.DataColumn
        
        Private columnUsedDeltas As Global.System.Data.DataColumn
        
        Private columnFileAction As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "JobStatistics"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ExecIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnExecId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property EventNumColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnEventNum
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RelationIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRelationId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ScheduleIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnScheduleId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property StartTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnStartTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CompletionTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCompletionTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DurationColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDuration
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property BytesCopiedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBytesCopied
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property BytesDeletedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBytesDeleted
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property BytesTransmittedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBytesTransmitted
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SourceBytesColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSourceBytes
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SourceBytesForDeltaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSourceBytesForDelta
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LocalDeltaBytesColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLocalDeltaBytes
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DeltaEfficiencyColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDeltaEfficiency
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FoldersAddedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFoldersAdded
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FoldersAlteredColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFoldersAltered
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FoldersRemovedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFoldersRemoved
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FoldersScannedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFoldersScanned
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilesAddedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilesAdded
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilesReplacedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilesReplaced
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilesAlteredColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilesAltered
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilesRemovedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilesRemoved
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilesScannedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilesScanned
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NumErrorsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumErrors
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NumExceptionsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumExceptions
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ServerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServer
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UserIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUserId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RootNumColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRootNum
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SubfolderColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSubfolder
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FileNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFileName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IsSourceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsSource
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UsedDeltasColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUsedDeltas
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FileActionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFileAction
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As JobStatisticsRow
            Get
                Return CType(Me.Rows(index),JobStatisticsRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobStatisticsRowChanging As JobStatisticsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobStatisticsRowChanged As JobStatisticsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobStatisticsRowDeleting As JobStatisticsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobStatisticsRowDeleted As JobStatisticsRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddJobStatisticsRow(ByVal row As JobStatisticsRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddJobStatisticsRow( _
                    ByVal ExecId As Integer,  _
                    ByVal EventNum As Integer,  _
                    ByVal RelationId As Integer,  _
                    ByVal ScheduleId As Integer,  _
                    ByVal StartTime As Date,  _
                    ByVal CompletionTime As Date,  _
                    ByVal Duration As Double,  _
                    ByVal BytesCopied As Decimal,  _
                    ByVal BytesDeleted As Decimal,  _
                    ByVal BytesTransmitted As Decimal,  _
                    ByVal SourceBytes As Decimal,  _
                    ByVal SourceBytesForDelta As Decimal,  _
                    ByVal LocalDeltaBytes As Decimal,  _
                    ByVal DeltaEfficiency As Single,  _
                    ByVal FoldersAdded As Integer,  _
                    ByVal FoldersAltered As Integer,  _
                    ByVal FoldersRemoved As Integer,  _
                    ByVal FoldersScanned As Integer,  _
                    ByVal FilesAdded As Integer,  _
                    ByVal FilesReplaced As Integer,  _
                    ByVal FilesAltered As Integer,  _
                    ByVal FilesRemoved As Integer,  _
                    ByVal FilesScanned As Integer,  _
                    ByVal NumErrors As Integer,  _
                    ByVal NumExceptions As Integer,  _
                    ByVal Server As String,  _
                    ByVal UserId As String,  _
                    ByVal Flags As Integer,  _
                    ByVal RootNum As Integer,  _
                    ByVal Subfolder As String,  _
                    ByVal FileName As String,  _
                    ByVal IsSource As Boolean,  _
                    ByVal UsedDeltas As Boolean,  _
                    ByVal FileAction As Integer) As JobStatisticsRow
            Dim rowJobStatisticsRow As JobStatisticsRow = CType(Me.NewRow,JobStatisticsRow)
            Dim columnValuesArray() As Object = New Object() {ExecId, EventNum, RelationId, ScheduleId, StartTime, CompletionTime, Duration, BytesCopied, BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaEfficiency, FoldersAdded, FoldersAltered, FoldersRemoved, FoldersScanned, FilesAdded, FilesReplaced, FilesAltered, FilesRemoved, FilesScanned, NumErrors, NumExceptions, Server, UserId, Flags, RootNum, Subfolder, FileName, IsSource, UsedDeltas, FileAction}
            rowJobStatisticsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowJobStatisticsRow)
            Return rowJobStatisticsRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByExecIdEventNum(ByVal ExecId As Integer, ByVal EventNum As Integer) As JobStatisticsRow
            Return CType(Me.Rows.Find(New Object() {ExecId, EventNum}),JobStatisticsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As JobStatisticsDataTable = CType(MyBase.Clone,JobStatisticsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New JobStatisticsDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnExecId = MyBase.Columns("ExecId")
            Me.columnEventNum = MyBase.Columns("EventNum")
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnScheduleId = MyBase.Columns("ScheduleId")
            Me.columnStartTime = MyBase.Columns("StartTime")
            Me.columnCompletionTime = MyBase.Columns("CompletionTime")
            Me.columnDuration = MyBase.Columns("Duration")
            Me.columnBytesCopied = MyBase.Columns("BytesCopied")
            Me.columnBytesDeleted = MyBase.Columns("BytesDeleted")
            Me.columnBytesTransmitted = MyBase.Columns("BytesTransmitted")
            Me.columnSourceBytes = MyBase.Columns("SourceBytes")
            Me.columnSourceBytesForDelta = MyBase.Columns("SourceBytesForDelta")
            Me.columnLocalDeltaBytes = MyBase.Columns("LocalDeltaBytes")
            Me.columnDeltaEfficiency = MyBase.Columns("DeltaEfficiency")
            Me.columnFoldersAdded = MyBase.Columns("FoldersAdded")
            Me.columnFoldersAltered = MyBase.Columns("FoldersAltered")
            Me.columnFoldersRemoved = MyBase.Columns("FoldersRemoved")
            Me.columnFoldersScanned = MyBase.Columns("FoldersScanned")
            Me.columnFilesAdded = MyBase.Columns("FilesAdded")
            Me.columnFilesReplaced = MyBase.Columns("FilesReplaced")
            Me.columnFilesAltered = MyBase.Columns("FilesAltered")
            Me.columnFilesRemoved = MyBase.Columns("FilesRemoved")
            Me.columnFilesScanned = MyBase.Columns("FilesScanned")
            Me.columnNumErrors = MyBase.Columns("NumErrors")
            Me.columnNumExceptions = MyBase.Columns("NumExceptions")
            Me.columnServer = MyBase.Columns("Server")
            Me.columnUserId = MyBase.Columns("UserId")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnRootNum = MyBase.Columns("RootNum")
            Me.columnSubfolder = MyBase.Columns("Subfolder")
            Me.columnFileName = MyBase.Columns("FileName")
            Me.columnIsSource = MyBase.Columns("IsSource")
            Me.columnUsedDeltas = MyBase.Columns("UsedDeltas")
            Me.columnFileAction = MyBase.Columns("FileAction")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnExecId = New Global.System.Data.DataColumn("ExecId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnExecId)
            Me.columnEventNum = New Global.System.Data.DataColumn("EventNum", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventNum)
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnStartTime = New Global.System.Data.DataColumn("StartTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStartTime)
            Me.columnCompletionTime = New Global.System.Data.DataColumn("CompletionTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCompletionTime)
            Me.columnDuration = New Global.System.Data.DataColumn("Duration", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDuration)
            Me.columnBytesCopied = New Global.System.Data.DataColumn("BytesCopied", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBytesCopied)
            Me.columnBytesDeleted = New Global.System.Data.DataColumn("BytesDeleted", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBytesDeleted)
            Me.columnBytesTransmitted = New Global.System.Data.DataColumn("BytesTransmitted", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBytesTransmitted)
            Me.columnSourceBytes = New Global.System.Data.DataColumn("SourceBytes", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSourceBytes)
            Me.columnSourceBytesForDelta = New Global.System.Data.DataColumn("SourceBytesForDelta", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSourceBytesForDelta)
            Me.columnLocalDeltaBytes = New Global.System.Data.DataColumn("LocalDeltaBytes", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLocalDeltaBytes)
            Me.columnDeltaEfficiency = New Global.System.Data.DataColumn("DeltaEfficiency", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDeltaEfficiency)
            Me.columnFoldersAdded = New Global.System.Data.DataColumn("FoldersAdded", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFoldersAdded)
            Me.columnFoldersAltered = New Global.System.Data.DataColumn("FoldersAltered", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFoldersAltered)
            Me.columnFoldersRemoved = New Global.System.Data.DataColumn("FoldersRemoved", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFoldersRemoved)
            Me.columnFoldersScanned = New Global.System.Data.DataColumn("FoldersScanned", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFoldersScanned)
            Me.columnFilesAdded = New Global.System.Data.DataColumn("FilesAdded", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilesAdded)
            Me.columnFilesReplaced = New Global.System.Data.DataColumn("FilesReplaced", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilesReplaced)
            Me.columnFilesAltered = New Global.System.Data.DataColumn("FilesAltered", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilesAltered)
            Me.columnFilesRemoved = New Global.System.Data.DataColumn("FilesRemoved", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilesRemoved)
            Me.columnFilesScanned = New Global.System.Data.DataColumn("FilesScanned", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilesScanned)
            Me.columnNumErrors = New Global.System.Data.DataColumn("NumErrors", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumErrors)
            Me.columnNumExceptions = New Global.System.Data.DataColumn("NumExceptions", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumExceptions)
            Me.columnServer = New Global.System.Data.DataColumn("Server", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServer)
            Me.columnUserId = New Global.System.Data.DataColumn("UserId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUserId)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnRootNum = New Global.System.Data.DataColumn("RootNum", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRootNum)
            Me.columnSubfolder = New Global.System.Data.DataColumn("Subfolder", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSubfolder)
            Me.columnFileName = New Global.System.Data.DataColumn("FileName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileName)
            Me.columnIsSource = New Global.System.Data.DataColumn("IsSource", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsSource)
            Me.columnUsedDeltas = New Global.System.Data.DataColumn("UsedDeltas", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUsedDeltas)
            Me.columnFileAction = New Global.System.Data.DataColumn("FileAction", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileAction)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnExecId, Me.columnEventNum}, true))
            Me.columnExecId.AllowDBNull = false
            Me.columnEventNum.AllowDBNull = false
            Me.columnServer.MaxLength = 254
            Me.columnUserId.MaxLength = 254
            Me.columnSubfolder.MaxLength = 255
            Me.columnFileName.MaxLength = 255
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewJobStatisticsRow() As JobStatisticsRow
            Return CType(Me.NewRow,JobStatisticsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New JobStatisticsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(JobStatisticsRow)
        End Function
        
    End Class
    
End Class
