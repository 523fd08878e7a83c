' Holds part of a typed DataSet: the last members of FileHistoryDataTable and all of
' JobDefinitionsDataTable, each a DataTable whose rows are its own typed row class. A table built
' through its public constructor creates its columns and key inside BeginInit/EndInit. A table
' rebuilt by deserialization or Clone instead calls InitVars, which re-binds the cached column
' fields to existing columns by name. The row-change overrides pass each base notification on as a
' typed event. GetTypedTableSchema supplies the XML schema named by XmlSchemaProvider, and adds
' the DataSet's schema to the caller's set unless a byte-identical copy is already there.
Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class FileHistoryDataTable
        Inherits Global.System.Data.TypedTableBase(Of FileHistoryRow)
        
        ''' <summary>
        ''' Builds the 16 columns in a fixed order, which is also the order of values in each row's
        ''' ItemArray. The three date-like columns and FileSize are stored as Decimal, not Date, so
        ''' callers must convert them themselves.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnFileId = New Global.System.Data.DataColumn("FileId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileId)
            Me.columnRootNumber = New Global.System.Data.DataColumn("RootNumber", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRootNumber)
            Me.columnFileName = New Global.System.Data.DataColumn("FileName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileName)
            Me.columnFileAction = New Global.System.Data.DataColumn("FileAction", GetType(Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileAction)
            Me.columnOrigFileAction = New Global.System.Data.DataColumn("OrigFileAction", GetType(Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrigFileAction)
            Me.columnDirAction = New Global.System.Data.DataColumn("DirAction", GetType(Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDirAction)
            Me.columnOrigDirAction = New Global.System.Data.DataColumn("OrigDirAction", GetType(Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrigDirAction)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnOrigDate = New Global.System.Data.DataColumn("OrigDate", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrigDate)
            Me.columnCreateDate = New Global.System.Data.DataColumn("CreateDate", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCreateDate)
            Me.columnAttributes = New Global.System.Data.DataColumn("Attributes", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAttributes)
            Me.columnOrigAttr = New Global.System.Data.DataColumn("OrigAttr", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrigAttr)
            Me.columnFileSize = New Global.System.Data.DataColumn("FileSize", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileSize)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnNodeId = New Global.System.Data.DataColumn("NodeId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNodeId)
            ' The final True makes the composite key (RelationId, FileId, RootNumber) the primary
            ' key, which key lookups rely on. For example, adding a second row with (1, 7, 0)
            ' throws ConstraintException, while (1, 7, 1) is accepted.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnRelationId, Me.columnFileId, Me.columnRootNumber}, true))
            ' Only the three key columns refuse DBNull; every other column may be left empty on a
            ' new row.
            Me.columnRelationId.AllowDBNull = false
            Me.columnFileId.AllowDBNull = false
            Me.columnRootNumber.AllowDBNull = false
            ' Setting FileName to a string longer than 255 characters is rejected with an
            ' exception at assignment time.
            Me.columnFileName.MaxLength = 255
        End Sub
        
        ''' <summary>
        ''' Returns a detached row that already has this table's columns. It is not in Rows until
        ''' the caller adds it. The cast holds because NewRow builds rows through NewRowFromBuilder.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewFileHistoryRow() As FileHistoryRow
            Return CType(Me.NewRow,FileHistoryRow)
        End Function
        
        ''' <summary>
        ''' The base table calls this for every row it creates, both NewRow and loading, so every
        ''' row in this table is a FileHistoryRow.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New FileHistoryRow(builder)
        End Function
        
        ''' <summary>
        ''' Tells the base table which element type to use when it builds row arrays, for example
        ''' from Select.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(FileHistoryRow)
        End Function
        
        ''' <summary>
        ''' Runs the base first, so untyped RowChanged handlers see the change before typed
        ''' FileHistoryRowChanged handlers. The cast of e.Row cannot fail because of
        ''' NewRowFromBuilder.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent FileHistoryRowChanged(Me, New FileHistoryRowChangeEvent(CType(e.Row,FileHistoryRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised before the change is committed. An exception thrown by a typed handler propagates
        ''' out of the field assignment or Add that caused it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent FileHistoryRowChanging(Me, New FileHistoryRowChangeEvent(CType(e.Row,FileHistoryRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised after a row is deleted. The event args carry the row and the action that caused
        ''' the event.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent FileHistoryRowDeleted(Me, New FileHistoryRowChangeEvent(CType(e.Row,FileHistoryRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised before deletion, after the base RowDeleting handlers have run.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent FileHistoryRowDeleting(Me, New FileHistoryRowChangeEvent(CType(e.Row,FileHistoryRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Rows.Remove detaches the row at once instead of marking it Deleted. A later update pass
        ''' therefore sees no pending delete for it; use the row's Delete method when the database
        ''' must follow.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveFileHistoryRow(ByVal row As FileHistoryRow)
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' Builds the XML schema type for this table: a sequence of any number of inline-schema
        ''' elements, then one diffgram element, plus fixed namespace and table-type attributes. It
        ''' also makes sure the set xs holds the DataSet's own schema exactly once.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            ' A throwaway DataSet instance, used only to read its Namespace and its serializable
            ' schema.
            Dim ds As DBTables = New DBTables()
            ' Lax processing means elements from this namespace are validated only if their schema
            ' is known. MinOccurs 0 with an unbounded MaxOccurs allows any number of them,
            ' including none.
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' MinOccurs 1 and the default MaxOccurs of 1 require exactly one diffgram element
            ' after the schema elements.
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            ' Fixing these attribute values lets a consumer of the schema find which DataSet
            ' namespace and which table type the element belongs to.
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "FileHistoryDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' Only when the set already holds schemas for this target namespace can a duplicate
            ' exist, so only then are serialized bytes compared.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    ' The DataSet schema is serialized once and reused for every comparison.
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        ' Clearing s2 before each candidate stops bytes from the previous schema
                        ' from being mixed into the comparison.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Equal length is checked first, so candidates of a different size are
                        ' skipped without reading any bytes.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Reads one byte from each stream per pass and stops at the first
                            ' unequal pair or when s1 is exhausted. Both positions advance
                            ' together, so s1.Position records how far the comparison got.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            ' Reaching the end of s1 counts as a match, so the method returns
                            ' without adding the schema a second time.
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    ' The Finally block closes both streams on every exit, including the early
                    ' Return inside the loop.
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' Reached when the namespace is absent or no stored schema matched, so the DataSet
            ' schema is registered here.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class JobDefinitionsDataTable
        Inherits Global.System.Data.TypedTableBase(Of JobDefinitionsRow)
        
        ''' <summary>
        ''' Cached references to this table's six columns. InitClass fills them for a new table and
        ''' InitVars for a deserialized or cloned one. The public column properties return these
        ''' fields, so they are Nothing until one of those has run.
        ''' </summary>
        Private columnScheduleId As Global.System.Data.DataColumn
        
        Private columnJobStep As Global.System.Data.DataColumn
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' BeginInit and EndInit bracket InitClass, so the columns and the unique key are set up as
        ''' one initialization step.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "JobDefinitions"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' Copies only table-level settings from an existing table, not its columns or rows. The
        ''' table must belong to a DataSet, because table.DataSet is read on each of the next three
        ''' checks.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            ' CaseSensitive, Locale and Namespace are copied only when they differ from the owning
            ' DataSet. When they match, this table keeps inheriting them from whichever DataSet it
            ' joins.
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by their names, so two distinct objects for the same culture
            ' count as equal.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            ' Prefix and MinimumCapacity are copied unconditionally.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' The base constructor restores the columns from the serialized data. InitVars then points
        ''' the cached fields at those columns; without it every column property would return
        ''' Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' Returns the cached ScheduleId column. It is key part one of (ScheduleId, JobStep), so it
        ''' is the first value passed to FindByScheduleIdJobStep.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ScheduleIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnScheduleId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property JobStepColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnJobStep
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
        
        ''' <summary>
        ''' Same as Rows.Count, so rows marked Deleted but not yet accepted are still counted.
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
        ''' Passes the index straight to Rows, so an index outside 0 to Count - 1 throws. The cast
        ''' holds because NewRowFromBuilder builds every row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As JobDefinitionsRow
            Get
                Return CType(Me.Rows(index),JobDefinitionsRow)
            End Get
        End Property
        
        ''' <summary>
        ''' The four typed events are raised from the OnRow overrides below, each after the matching
        ''' base event.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobDefinitionsRowChanging As JobDefinitionsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobDefinitionsRowChanged As JobDefinitionsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobDefinitionsRowDeleting As JobDefinitionsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event JobDefinitionsRowDeleted As JobDefinitionsRowChangeEventHandler
        
        ''' <summary>
        ''' The row should come from NewJobDefinitionsRow. Adding a row that already belongs to a
        ''' table throws, and so does a duplicate (ScheduleId, JobStep) key.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddJobDefinitionsRow(ByVal row As JobDefinitionsRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' Creates and adds a row in one call. Values go in column order: ScheduleId, JobStep,
        ''' RelationId, Flags, AlterDate, AlterUser. RelationId is copied from the first column of
        ''' the given RelationRootsRow. For example, (5, 1, a parent whose first value is 12, 0, d,
        ''' u) yields a row with the values (5, 1, 12, 0, d, u).
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddJobDefinitionsRow(ByVal ScheduleId As Integer, ByVal JobStep As Short, ByVal _parentRelationRootsRowBy_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_ As RelationRootsRow, ByVal Flags As Integer, ByVal AlterDate As Date, ByVal AlterUser As String) As JobDefinitionsRow
            Dim rowJobDefinitionsRow As JobDefinitionsRow = CType(Me.NewRow,JobDefinitionsRow)
            Dim columnValuesArray() As Object = New Object() {ScheduleId, JobStep, Nothing, Flags, AlterDate, AlterUser}
            ' With no parent row, slot 2 stays Nothing, so this call supplies no RelationId value.
            If (Not (_parentRelationRootsRowBy_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_) Is Nothing) Then
                columnValuesArray(2) = _parentRelationRootsRowBy_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_(0)
            End If
            rowJobDefinitionsRow.ItemArray = columnValuesArray
            ' Rows.Add enforces the unique key. A second row with the same ScheduleId and JobStep
            ' throws ConstraintException and is not added.
            Me.Rows.Add(rowJobDefinitionsRow)
            Return rowJobDefinitionsRow
        End Function
        
        ''' <summary>
        ''' Looks the row up by the primary key set in InitClass. The values must be in key order,
        ''' ScheduleId then JobStep, and Nothing is returned when no row matches.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByScheduleIdJobStep(ByVal ScheduleId As Integer, ByVal JobStep As Short) As JobDefinitionsRow
            Return CType(Me.Rows.Find(New Object() {ScheduleId, JobStep}),JobDefinitionsRow)
        End Function
        
        ''' <summary>
        ''' The base Clone copies structure but not rows. InitVars then points the clone's cached
        ''' fields at the clone's own columns, not at this table's.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As JobDefinitionsDataTable = CType(MyBase.Clone,JobDefinitionsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' The base Clone and Copy call this, so their results are JobDefinitionsDataTable
        ''' instances rather than plain DataTables.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New JobDefinitionsDataTable()
        End Function
        
        ''' <summary>
        ''' Binds each field by column name, so the names here must match those used in InitClass. A
        ''' name missing from Columns leaves its field Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnScheduleId = MyBase.Columns("ScheduleId")
            Me.columnJobStep = MyBase.Columns("JobStep")
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
        End Sub
        
        ''' <summary>
        ''' Builds the six columns. Their order fixes the ItemArray positions that
        ''' AddJobDefinitionsRow fills.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnJobStep = New Global.System.Data.DataColumn("JobStep", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnJobStep)
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            ' AlterDate is a Date column here, unlike the Decimal AlterDate column of
            ' FileHistoryDataTable.
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            ' (ScheduleId, JobStep) becomes the primary key because of the True argument. For
            ' example, (5, 1) and (5, 2) can both exist, but a second (5, 1) is rejected.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnScheduleId, Me.columnJobStep}, true))
            ' Only the two key columns refuse DBNull. RelationId, Flags, AlterDate and AlterUser
            ' may be left empty.
            Me.columnScheduleId.AllowDBNull = false
            Me.columnJobStep.AllowDBNull = false
            ' Setting AlterUser to a string longer than 254 characters is rejected with an
            ' exception at assignment time.
            Me.columnAlterUser.MaxLength = 254
        End Sub
        
        ''' <summary>
        ''' Returns a detached, typed row. It must be filled and then passed to AddJobDefinitionsRow
        ''' to become part of the table.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewJobDefinitionsRow() As JobDefinitionsRow
            Return CType(Me.NewRow,JobDefinitionsRow)
        End Function
        
        ''' <summary>
        ''' The base table calls this for every row it creates, which is why every cast to
        ''' JobDefinitionsRow in this class succeeds.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New JobDefinitionsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(JobDefinitionsRow)
        End Function
        
        ''' <summary>
        ''' The base RowChanged handlers run first, then JobDefinitionsRowChanged with the same row
        ''' and action.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent JobDefinitionsRowChanged(Me, New JobDefinitionsRowChangeEvent(CType(e.Row,JobDefinitionsRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Runs before the change is committed. An exception thrown by a typed handler propagates
        ''' to the code that changed the row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent JobDefinitionsRowChanging(Me, New JobDefinitionsRowChangeEvent(CType(e.Row,JobDefinitionsRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised after a row is deleted. The event args carry the row and the action that caused
        ''' the event.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent JobDefinitionsRowDeleted(Me, New JobDefinitionsRowChangeEvent(CType(e.Row,JobDefinitionsRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised before deletion, after the base RowDeleting handlers have run.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent JobDefinitionsRowDeleting(Me, New JobDefinitionsRowChangeEvent(CType(e.Row,JobDefinitionsRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Detaches the row at once instead of marking it Deleted, so no pending delete is left for
        ''' a later update pass.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveJobDefinitionsRow(ByVal row As JobDefinitionsRow)
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' Builds the same schema shape as FileHistoryDataTable.GetTypedTableSchema; only the
        ''' tableTypeName value differs. It also adds the DataSet schema to xs when no
        ''' byte-identical copy is present.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBTables = New DBTables()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            ' This fixed value is the only part of the returned schema type that differs from the
            ' FileHistoryDataTable version.
            attribute2.FixedValue = "JobDefinitionsDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' The byte comparison runs only when xs already holds schemas under the DataSet's
            ' target namespace.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Compares the two serialized schemas byte by byte, stopping at the
                            ' first unequal pair or at the end of s1, which counts as a match.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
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
            ' Reached when no existing schema matched, so the DataSet schema is added here, once.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
End Class
