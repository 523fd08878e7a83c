' Part of a typed ADO.NET DataSet that describes two in-memory tables: a job log table (its column
' schema, composite key, typed row creation, change events and XML schema export) and an FTP
' profiles table (constructors, column accessors, typed row access, adding rows, lookup by ID and
' cloning). New rows start from the base NewRow, which calls back into NewRowFromBuilder, so every
' row in the job log table is a JobLogRow, and the typed casts in the event overrides depend on
' that. Base DataTable change notifications go through the On* overrides first and are then raised
' again as typed events. GetTypedTableSchema is the hook XML serialization calls; it adds the
' owning DataSet's schema to the caller's schema set only when an identical copy is not already
' there. The column properties return per-table column fields, so those fields must be set before
' any accessor is used.
Option Strict Off
Option Explicit On

Imports System

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class JobLogDataTable
        Inherits Global.System.Data.TypedTableBase(Of JobLogRow)
        
        ''' <summary>
        ''' Builds the job log schema: it creates each column with its CLR type, adds it to the
        ''' table in a fixed order, then sets the key and the nullability and length rules. The
        ''' order in which columns are added is the order positional access uses, such as ItemArray.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnExecId = New Global.System.Data.DataColumn("ExecId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnExecId)
            Me.columnEventNum = New Global.System.Data.DataColumn("EventNum", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventNum)
            ' EventTime is part of the composite key set below, so two events can share an ExecId
            ' and EventNum as long as their times differ.
            Me.columnEventTime = New Global.System.Data.DataColumn("EventTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventTime)
            ' Severity and category are stored as Short (16-bit), so assigned values must fit in
            ' -32768 to 32767 or the conversion fails.
            Me.columnEventSeverity = New Global.System.Data.DataColumn("EventSeverity", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventSeverity)
            Me.columnEventCategory = New Global.System.Data.DataColumn("EventCategory", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventCategory)
            Me.columnMsgNum = New Global.System.Data.DataColumn("MsgNum", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMsgNum)
            Me.columnEventDesc = New Global.System.Data.DataColumn("EventDesc", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventDesc)
            Me.columnEventDesc2 = New Global.System.Data.DataColumn("EventDesc2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventDesc2)
            Me.columnAgentName = New Global.System.Data.DataColumn("AgentName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentName)
            Me.columnFileName = New Global.System.Data.DataColumn("FileName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileName)
            Me.columnFileName2 = New Global.System.Data.DataColumn("FileName2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileName2)
            Me.columnErrNum = New Global.System.Data.DataColumn("ErrNum", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnErrNum)
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnEventSource = New Global.System.Data.DataColumn("EventSource", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventSource)
            Me.columnUserId = New Global.System.Data.DataColumn("UserId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUserId)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            ' BytesCopied is Decimal rather than Integer, so byte counts above the 32-bit limit of
            ' about 2.1 billion still fit.
            Me.columnBytesCopied = New Global.System.Data.DataColumn("BytesCopied", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBytesCopied)
            Me.columnDuration = New Global.System.Data.DataColumn("Duration", GetType(Double), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDuration)
            ' The final True makes this unique constraint the table's primary key. The key is the
            ' combination of ExecId, EventNum and EventTime, so adding a row that repeats all
            ' three values of an existing row throws a ConstraintException, while rows that repeat
            ' only one or two of them are accepted.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnExecId, Me.columnEventNum, Me.columnEventTime}, true))
            ' Primary key columns reject DBNull, so these three must be set on every row before it
            ' is added to the table.
            Me.columnExecId.AllowDBNull = false
            Me.columnEventNum.AllowDBNull = false
            Me.columnEventTime.AllowDBNull = false
            ' MaxLength is enforced when a value is set, so a string longer than the limit (255
            ' here, 254 for AgentName and UserId) raises an error instead of being cut short.
            Me.columnEventDesc.MaxLength = 255
            Me.columnEventDesc2.MaxLength = 255
            Me.columnAgentName.MaxLength = 254
            Me.columnFileName.MaxLength = 255
            Me.columnFileName2.MaxLength = 255
            Me.columnEventSource.MaxLength = 255
            Me.columnUserId.MaxLength = 254
        End Sub
        
        ''' <summary>
        ''' Returns a new detached JobLogRow that already has this table's columns. It is not in
        ''' Rows until the caller adds it, so the key and null checks above run only at that point.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewJobLogRow() As JobLogRow
            ' The cast always works because NewRow builds its row through NewRowFromBuilder below.
            Return CType(Me.NewRow,JobLogRow)
        End Function
        
        ''' <summary>
        ''' Called by the base table whenever it needs a row object, so every row in this table,
        ''' including rows loaded from a database or from XML, is a JobLogRow.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New JobLogRow(builder)
        End Function
        
        ''' <summary>
        ''' Tells the base table the row type to use when it builds typed row arrays, for example
        ''' for the results of Select.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(JobLogRow)
        End Function
        
        ''' <summary>
        ''' Runs after a row's change is committed, for example after an add, edit or commit. The
        ''' base handler runs first so the plain RowChanged event fires before the typed one.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' JobLogRowChangedEvent is the hidden delegate field behind the JobLogRowChanged
            ' event, so this check skips creating event args when nobody is listening.
            If (Not (Me.JobLogRowChangedEvent) Is Nothing) Then
                RaiseEvent JobLogRowChanged(Me, New JobLogRowChangeEvent(CType(e.Row,JobLogRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Runs before a change is applied. A handler of either the plain or the typed event can
        ''' throw here to cancel the change.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.JobLogRowChangingEvent) Is Nothing) Then
                RaiseEvent JobLogRowChanging(Me, New JobLogRowChangeEvent(CType(e.Row,JobLogRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Raised after a row is deleted. Once a row is deleted most of its current values can no
        ''' longer be read, so handlers should only use the row reference and e.Action.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.JobLogRowDeletedEvent) Is Nothing) Then
                RaiseEvent JobLogRowDeleted(Me, New JobLogRowChangeEvent(CType(e.Row,JobLogRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Raised before deletion, while the row's values can still be read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.JobLogRowDeletingEvent) Is Nothing) Then
                RaiseEvent JobLogRowDeleting(Me, New JobLogRowChangeEvent(CType(e.Row,JobLogRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the row out of the Rows collection at once, rather than marking it Deleted as
        ''' row.Delete does. Because of that, no delete for this row remains for a later database
        ''' update.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveJobLogRow(ByVal row As JobLogRow)
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' Called by XML serialization through the schema-provider attribute to describe this
        ''' table's XML type. It returns a complex type that lets through any XSD content and one
        ''' diffgram element, and it makes sure the whole DataSet schema appears exactly once in xs.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            ' A fresh DBTables is created only to read its namespace and schema. It is never
            ' filled with data.
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBTables = New DBTables()
            ' The first wildcard accepts zero or more inline XSD elements. Decimal.MaxValue stands
            ' for an unbounded maximum.
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' The second wildcard is the diffgram that carries the rows. MinOccurs 1 makes it
            ' required, and since MaxOccurs is left at its default, it may appear exactly once.
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            ' Fixed attributes record the DataSet namespace and the table type name, so a reader
            ' can tell which typed table the XML describes.
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "JobLogDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            ' This is the schema for the entire DataSet, not for this table alone, so any table
            ' that calls this method adds the same schema.
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' If xs already has schemas for this target namespace, each one is compared byte for
            ' byte with ours. An identical match means the schema was added before, so adding it
            ' again is skipped.
            If xs.Contains(dsSchema.TargetNamespace) Then
                ' The serialized schemas are compared in memory streams. The Finally block below
                ' closes them on every path, including the early Return.
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    ' The DataSet schema is written once. Each candidate is then written into s2,
                    ' which is cleared first so bytes from the previous candidate cannot remain.
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Streams of different length cannot match, so the byte loop only runs
                        ' when the lengths are equal. For example, two 1,200-byte schemas are
                        ' compared byte by byte, but a 1,180-byte one is skipped at once.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Both streams advance one byte per pass. The loop stops at the end of
                            ' s1 or at the first pair of bytes that differ.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            ' Reaching the end of s1 means no differing byte was found, so the
                            ' schema is treated as already present and the type is returned
                            ' without adding it again.
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' Reached when the namespace is not yet in xs or when no existing schema matched byte
            ' for byte.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class FtpProfilesDataTable
        Inherits Global.System.Data.TypedTableBase(Of FtpProfilesRow)
        
        ''' <summary>
        ''' Creates an empty standalone table. The schema is built between BeginInit and EndInit, so
        ''' column and constraint setup is finished as a group before the table is used.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "FtpProfiles"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' Copies table-level settings from an existing DataTable, such as one in the DataSet being
        ''' built. Columns are not copied here. The source table must belong to a DataSet, because
        ''' its DataSet settings are read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            ' Case sensitivity, locale and namespace are copied only when the source table
            ' overrides its DataSet's value. Otherwise they stay unset here and come from whatever
            ' DataSet this table joins.
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by name through ToString, so two CultureInfo objects for the
            ' same culture count as equal.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            ' Prefix and MinimumCapacity are always copied, because they have no DataSet-level
            ' value to inherit.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' Used when a table is deserialized. The base constructor restores the columns and rows
        ''' from info, and InitVars then runs against those restored columns.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' These read-only properties give callers the DataColumn objects, for example for Select
        ''' filters, expressions or change handlers. Each one just returns its stored field.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FtpProfileIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFtpProfileID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProfileNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProfileName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ConnectionTypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnConnectionType
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property HostNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnHostName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PortColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPort
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FtpSecurityColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFtpSecurity
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyTypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyType
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyPortColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyPort
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyUserNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyUserName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyPasswordColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyPassword
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ProxyBypassColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProxyBypass
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PassiveColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPassive
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CertificatePathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCertificatePath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CertificatePasswordColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCertificatePassword
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CertificateStoreLocationColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCertificateStoreLocation
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CertificateStoreNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCertificateStoreName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TlsProtocolsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTlsProtocols
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TlsCipherSuitesColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTlsCipherSuites
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UseClearCommandChannelColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUseClearCommandChannel
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SSHFingerPrintColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSSHFingerPrint
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CertificateHashColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCertificateHash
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
        Public ReadOnly Property AlterDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterDate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlterUserColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterUser
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Flags2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CongestionControlAggressionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCongestionControlAggression
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CongestionControlStrategyColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCongestionControlStrategy
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ClientIdentifierColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnClientIdentifier
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LocalWorkingDirectoryColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLocalWorkingDirectory
            End Get
        End Property
        
        ''' <summary>
        ''' Same as Rows.Count. Browsable(False) hides it from designer property grids.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        ''' <summary>
        ''' Typed access by position. The cast holds because rows are FtpProfilesRow objects, and an
        ''' index outside 0 to Count - 1 throws from the Rows collection.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As FtpProfilesRow
            Get
                Return CType(Me.Rows(index),FtpProfilesRow)
            End Get
        End Property
        
        ''' <summary>
        ''' Typed forms of the base RowChanging, RowChanged, RowDeleting and RowDeleted events.
        ''' Their handlers receive FtpProfilesRow objects.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event FtpProfilesRowChanging As FtpProfilesRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event FtpProfilesRowChanged As FtpProfilesRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event FtpProfilesRowDeleting As FtpProfilesRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event FtpProfilesRowDeleted As FtpProfilesRowChangeEventHandler
        
        ''' <summary>
        ''' Adds a row the caller built, normally from NewRow on this same table. A row that already
        ''' belongs to a table cannot be added again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddFtpProfilesRow(ByVal row As FtpProfilesRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' Builds and adds a row from values for all 30 columns in one call. The row is returned,
        ''' so the caller can keep a reference to it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddFtpProfilesRow( _
                    ByVal FtpProfileID As Integer,  _
                    ByVal ProfileName As String,  _
                    ByVal ConnectionType As Integer,  _
                    ByVal HostName As String,  _
                    ByVal Port As Integer,  _
                    ByVal FtpSecurity As Integer,  _
                    ByVal ProxyType As Integer,  _
                    ByVal ProxyName As String,  _
                    ByVal ProxyPort As Integer,  _
                    ByVal ProxyUserName As String,  _
                    ByVal ProxyPassword As String,  _
                    ByVal ProxyBypass As String,  _
                    ByVal Passive As Boolean,  _
                    ByVal CertificatePath As String,  _
                    ByVal CertificatePassword As String,  _
                    ByVal CertificateStoreLocation As Integer,  _
                    ByVal CertificateStoreName As Integer,  _
                    ByVal TlsProtocols As Integer,  _
                    ByVal TlsCipherSuites As Integer,  _
                    ByVal UseClearCommandChannel As Boolean,  _
                    ByVal SSHFingerPrint As String,  _
                    ByVal CertificateHash As String,  _
                    ByVal Flags As Integer,  _
                    ByVal AlterDate As Date,  _
                    ByVal AlterUser As String,  _
                    ByVal Flags2 As Integer,  _
                    ByVal CongestionControlAggression As Integer,  _
                    ByVal CongestionControlStrategy As Integer,  _
                    ByVal ClientIdentifier As String,  _
                    ByVal LocalWorkingDirectory As String) As FtpProfilesRow
            ' The new row is detached, so setting ItemArray first does not fire change events or
            ' constraint checks on the table yet.
            Dim rowFtpProfilesRow As FtpProfilesRow = CType(Me.NewRow,FtpProfilesRow)
            ' Values are assigned by position, so this array's order must match the order of the
            ' table's columns. Moving a column in the schema without changing this order would put
            ' values into the wrong columns.
            Dim columnValuesArray() As Object = New Object() {FtpProfileID, ProfileName, ConnectionType, HostName, Port, FtpSecurity, ProxyType, ProxyName, ProxyPort, ProxyUserName, ProxyPassword, ProxyBypass, Passive, CertificatePath, CertificatePassword, CertificateStoreLocation, CertificateStoreName, TlsProtocols, TlsCipherSuites, UseClearCommandChannel, SSHFingerPrint, CertificateHash, Flags, AlterDate, AlterUser, Flags2, CongestionControlAggression, CongestionControlStrategy, ClientIdentifier, LocalWorkingDirectory}
            rowFtpProfilesRow.ItemArray = columnValuesArray
            ' Constraint and null checks run here, when the row joins the table. If the add fails,
            ' the row is not added.
            Me.Rows.Add(rowFtpProfilesRow)
            Return rowFtpProfilesRow
        End Function
        
        ''' <summary>
        ''' Looks up one profile by its ID. Returns Nothing when no row has that ID.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByFtpProfileID(ByVal FtpProfileID As Integer) As FtpProfilesRow
            ' Rows.Find searches on the table's primary key, so this single-value lookup works
            ' only while the key is exactly the FtpProfileID column. It throws if the table has no
            ' primary key.
            Return CType(Me.Rows.Find(New Object() {FtpProfileID}),FtpProfilesRow)
        End Function
        
        ''' <summary>
        ''' Copies the table's schema but not its rows.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            ' The base Clone creates its new table through CreateInstance, so the result really is
            ' an FtpProfilesDataTable and this cast succeeds. InitVars is then run on the copy.
            Dim cln As FtpProfilesDataTable = CType(MyBase.Clone,FtpProfilesDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' Used by the base Clone and Copy so that copies are made as this typed table rather than
        ''' as a plain DataTable.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New FtpProfilesDataTable()
        End Function
        
    End Class
    
End Class
