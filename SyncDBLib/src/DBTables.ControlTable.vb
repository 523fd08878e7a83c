' Defines typed in-memory tables for two record sets: a control table of named items keyed by
' ItemName, and an agent configuration table keyed by AgentConfigId, both nested in the DBTables
' DataSet. Each table creates its columns and key constraint in InitClass and keeps references to
' them in private fields. InitVars rebinds those fields by column name after cloning and, for
' AgentConfigs, after deserialization. Rows are always built as the table's own row class through
' NewRowFromBuilder. The Add methods fill a new row's ItemArray in column order before adding it,
' and the overridden row hooks forward the base DataTable events as typed events.
' GetTypedTableSchema describes the table for XML serialization and adds the DataSet schema to the
' given set unless an identical copy is already there.
Option Explicit On
Partial Public Class DBTables
    Inherits System.Data.DataSet
    
    Partial Public Class MELRADEX_ControlDataTable
        Inherits System.Data.TypedTableBase(Of MELRADEX_ControlRow)
        
        ''' <summary>
        ''' The column fields are filled by InitClass when the table builds its own columns, and by
        ''' InitVars when the columns already exist. Typed code reads columns through these fields
        ''' rather than looking them up by name each time.
        ''' </summary>
        Private columnItemName As System.Data.DataColumn
        
        Private columnCurrencyValue As System.Data.DataColumn
        
        Private columnDateValue As System.Data.DataColumn
        
        Private columnFloatValue As System.Data.DataColumn
        
        Private columnIntegerValue As System.Data.DataColumn
        
        Private columnInteger2Value As System.Data.DataColumn
        
        Private columnItemDescription As System.Data.DataColumn
        
        Private columnStringValue As System.Data.DataColumn
        
        Private columnAlterDate As System.Data.DataColumn
        
        Private columnAlterUser As System.Data.DataColumn
        
        ''' <summary>
        ''' Raised from OnRowDeleting before a row is marked deleted, and paired with
        ''' MELRADEX_ControlRowDeleted, which is raised from OnRowDeleted afterwards.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event MELRADEX_ControlRowDeleting As MELRADEX_ControlRowChangeEventHandler
        
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event MELRADEX_ControlRowDeleted As MELRADEX_ControlRowChangeEventHandler
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddMELRADEX_ControlRow(ByVal row As MELRADEX_ControlRow)
            ' The row must come from NewMELRADEX_ControlRow on this table and must not already be
            ' added. Otherwise Rows.Add throws.
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' Builds, fills and adds a row in one call. The values go into ItemArray by position, so
        ''' their order must match the order in which InitClass adds the columns. Swapping two
        ''' columns in either place silently stores values in the wrong fields, or fails on a type
        ''' mismatch. A second call with the same ItemName fails in Rows.Add because ItemName is the
        ''' unique primary key.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddMELRADEX_ControlRow( _
                    ByVal ItemName As String,  _
                    ByVal CurrencyValue As Decimal,  _
                    ByVal DateValue As Date,  _
                    ByVal FloatValue As Double,  _
                    ByVal IntegerValue As Integer,  _
                    ByVal Integer2Value As Integer,  _
                    ByVal ItemDescription As String,  _
                    ByVal StringValue As String,  _
                    ByVal AlterDate As Date,  _
                    ByVal AlterUser As String) As MELRADEX_ControlRow
            ' NewRow goes through NewRowFromBuilder, so this cast holds. The row stays detached
            ' until Rows.Add below.
            Dim rowMELRADEX_ControlRow As MELRADEX_ControlRow = CType(Me.NewRow,MELRADEX_ControlRow)
            Dim columnValuesArray() As Object = New Object() {ItemName, CurrencyValue, DateValue, FloatValue, IntegerValue, Integer2Value, ItemDescription, StringValue, AlterDate, AlterUser}
            rowMELRADEX_ControlRow.ItemArray = columnValuesArray
            ' Adding is where the key and length constraints are checked and where the Changing
            ' and Changed events fire with the Add action. A failure here leaves the row detached
            ' and not in the table.
            Me.Rows.Add(rowMELRADEX_ControlRow)
            Return rowMELRADEX_ControlRow
        End Function
        
        ''' <summary>
        ''' Rows.Find needs a primary key, and InitClass supplies it by creating the ItemName
        ''' UniqueConstraint with its primary-key flag set. With rows "Alpha" and "Beta",
        ''' FindByItemName("Beta") returns the second row, while "Gamma" returns Nothing rather than
        ''' throwing. Whether letter case matters follows the table's CaseSensitive setting.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByItemName(ByVal ItemName As String) As MELRADEX_ControlRow
            Return CType(Me.Rows.Find(New Object() {ItemName}),MELRADEX_ControlRow)
        End Function
        
        ''' <summary>
        ''' The base Clone copies only the structure, with no rows. InitVars then points the column
        ''' fields at the clone's own column objects, so typed accessors on the clone read the
        ''' clone's columns and not this table's.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As System.Data.DataTable
            Dim cln As MELRADEX_ControlDataTable = CType(MyBase.Clone,MELRADEX_ControlDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' The base Clone and Copy get their new table from here, so the copy is of this typed
        ''' class and the cast in Clone succeeds.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As System.Data.DataTable
            Return New MELRADEX_ControlDataTable()
        End Function
        
        ''' <summary>
        ''' Binds each field by column name. The names must match those used in InitClass exactly,
        ''' because a name that is not found leaves the field as Nothing.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnItemName = MyBase.Columns("ItemName")
            Me.columnCurrencyValue = MyBase.Columns("CurrencyValue")
            Me.columnDateValue = MyBase.Columns("DateValue")
            Me.columnFloatValue = MyBase.Columns("FloatValue")
            Me.columnIntegerValue = MyBase.Columns("IntegerValue")
            Me.columnInteger2Value = MyBase.Columns("Integer2Value")
            Me.columnItemDescription = MyBase.Columns("ItemDescription")
            Me.columnStringValue = MyBase.Columns("StringValue")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
        End Sub
        
        ''' <summary>
        ''' Builds the schema in a fixed order: columns first, then the key constraint, then the
        ''' per-column limits. The order of the Columns.Add calls sets the column positions that the
        ''' ItemArray in AddMELRADEX_ControlRow depends on.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnItemName = New System.Data.DataColumn("ItemName", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnItemName)
            Me.columnCurrencyValue = New System.Data.DataColumn("CurrencyValue", GetType(System.Decimal), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCurrencyValue)
            Me.columnDateValue = New System.Data.DataColumn("DateValue", GetType(Date), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateValue)
            Me.columnFloatValue = New System.Data.DataColumn("FloatValue", GetType(System.Double), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFloatValue)
            Me.columnIntegerValue = New System.Data.DataColumn("IntegerValue", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIntegerValue)
            Me.columnInteger2Value = New System.Data.DataColumn("Integer2Value", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnInteger2Value)
            Me.columnItemDescription = New System.Data.DataColumn("ItemDescription", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnItemDescription)
            Me.columnStringValue = New System.Data.DataColumn("StringValue", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStringValue)
            Me.columnAlterDate = New System.Data.DataColumn("AlterDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New System.Data.DataColumn("AlterUser", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            ' The final True makes this constraint the table's primary key, which is what
            ' FindByItemName and Rows.Find rely on.
            Me.Constraints.Add(New System.Data.UniqueConstraint("Constraint1", New System.Data.DataColumn() {Me.columnItemName}, true))
            Me.columnItemName.AllowDBNull = false
            Me.columnItemName.Unique = true
            ' MaxLength is checked whenever a value is assigned, so a longer string is rejected
            ' with an exception instead of being cut short. Note that ItemName and AlterUser allow
            ' 254 characters, while the two other text columns allow 255.
            Me.columnItemName.MaxLength = 254
            Me.columnItemDescription.MaxLength = 255
            Me.columnStringValue.MaxLength = 255
            Me.columnAlterUser.MaxLength = 254
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewMELRADEX_ControlRow() As MELRADEX_ControlRow
            Return CType(Me.NewRow,MELRADEX_ControlRow)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            ' NewRow builds rows through this method, so every row of this table is a
            ' MELRADEX_ControlRow. The casts in NewMELRADEX_ControlRow and in the row event
            ' handlers rely on this.
            Return New MELRADEX_ControlRow(builder)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(MELRADEX_ControlRow)
        End Function
        
        ''' <summary>
        ''' The base handler runs first, so listeners attached to the plain DataTable RowChanged
        ''' event see the change before typed listeners do.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            ' The event's backing field is checked first so that no typed event argument is built
            ' when nobody is listening.
            If (Not (Me.MELRADEX_ControlRowChangedEvent) Is Nothing) Then
                RaiseEvent MELRADEX_ControlRowChanged(Me, New MELRADEX_ControlRowChangeEvent(CType(e.Row,MELRADEX_ControlRow), e.Action))
            End If
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.MELRADEX_ControlRowChangingEvent) Is Nothing) Then
                RaiseEvent MELRADEX_ControlRowChanging(Me, New MELRADEX_ControlRowChangeEvent(CType(e.Row,MELRADEX_ControlRow), e.Action))
            End If
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.MELRADEX_ControlRowDeletedEvent) Is Nothing) Then
                RaiseEvent MELRADEX_ControlRowDeleted(Me, New MELRADEX_ControlRowChangeEvent(CType(e.Row,MELRADEX_ControlRow), e.Action))
            End If
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.MELRADEX_ControlRowDeletingEvent) Is Nothing) Then
                RaiseEvent MELRADEX_ControlRowDeleting(Me, New MELRADEX_ControlRowChangeEvent(CType(e.Row,MELRADEX_ControlRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Rows.Remove takes the row out of the collection at once, unlike DataRow.Delete, which
        ''' only marks it. A removed row therefore leaves no deleted entry behind for change
        ''' tracking.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveMELRADEX_ControlRow(ByVal row As MELRADEX_ControlRow)
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' Builds the XML schema type that the serializer uses for this table. The type has a
        ''' sequence of any elements: zero or more from the XML Schema namespace, followed by at
        ''' least one from the diffgram namespace. It also has two fixed attributes that name the
        ''' DataSet namespace and this table class. As a side effect, the full DataSet schema is
        ''' added to xs unless a byte-identical copy is already present.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
            Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
            ' This fresh DataSet is used only to read its Namespace and its serializable schema,
            ' and no data goes into it.
            Dim ds As DBTables = New DBTables()
            Dim any1 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            ' A MaxOccurs of Decimal.MaxValue stands for an unbounded count, so the inline schema
            ' part may repeat freely or be absent.
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            ' Fixed values mean the serialized element must carry exactly this namespace and table
            ' type name.
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As System.Xml.Schema.XmlSchemaAttribute = New System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "MELRADEX_ControlDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' A schema with the same target namespace may already sit in the set, for example when
            ' several tables of the same DataSet are described. It is only a duplicate if its
            ' written bytes match exactly.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
                Try 
                    Dim schema As System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,System.Xml.Schema.XmlSchema)
                        ' s2 is reused for each candidate schema, so it is emptied before each
                        ' write. Without this, bytes left over from an earlier schema would spoil
                        ' the comparison.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Equal length is a cheap first test, and only schemas of the same byte
                        ' length go on to the byte-by-byte check.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' The loop stops at the first differing byte or at the end of s1. For
                            ' two 100-byte schemas that differ at byte 40, it exits with Position
                            ' at 41, so the test below fails and the next candidate is tried. A
                            ' full match leaves Position at 100.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                ' An identical schema is already registered, so the type is
                                ' returned without adding dsSchema a second time.
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    ' The Finally block closes both streams on every exit path: the early Return,
                    ' the end of the loop, or an exception thrown while writing a schema.
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' The schema is added when its namespace is new to the set, or when none of the
            ' schemas under that namespace matched byte for byte.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class AgentConfigsDataTable
        Inherits System.Data.TypedTableBase(Of AgentConfigsRow)
        
        ''' <summary>
        ''' Holds the key column: a non-null, unique string of at most 255 characters, used by
        ''' FindByAgentConfigId.
        ''' </summary>
        Private columnAgentConfigId As System.Data.DataColumn
        
        ''' <summary>
        ''' AgentId is filled from the parent ServersRow passed to AddAgentConfigsRow, or set
        ''' directly on the row.
        ''' </summary>
        Private columnAgentId As System.Data.DataColumn
        
        Private columnPortNumber As System.Data.DataColumn
        
        Private columnBindingType As System.Data.DataColumn
        
        Private columnEncryptionType As System.Data.DataColumn
        
        Private columnFlags As System.Data.DataColumn
        
        Private columnListenAccessName As System.Data.DataColumn
        
        Private columnAlterDate As System.Data.DataColumn
        
        Private columnAlterUser As System.Data.DataColumn
        
        ''' <summary>
        ''' BeginInit and EndInit bracket InitClass, so columns and the key constraint are set up as
        ''' one initialization step before the table is used.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "AgentConfigs"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' Copies table-level settings from an existing table without adding any columns or rows.
        ''' table.DataSet is read directly, so the source table must belong to a DataSet, or a
        ''' NullReferenceException is thrown.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            ' CaseSensitive, Locale and Namespace are copied only when the source overrides its
            ' DataSet's value. Otherwise this table keeps inheriting them from whichever DataSet
            ' it joins.
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared through ToString, that is, by culture name, rather than by
            ' object identity.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            ' Prefix and MinimumCapacity are copied every time, whatever the DataSet's values are.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' The base constructor restores the columns from the serialized data, so InitClass is not
        ''' called. InitVars only binds the fields to those restored columns.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AgentConfigIdColumn() As System.Data.DataColumn
            Get
                Return Me.columnAgentConfigId
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AgentIdColumn() As System.Data.DataColumn
            Get
                Return Me.columnAgentId
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PortNumberColumn() As System.Data.DataColumn
            Get
                Return Me.columnPortNumber
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property BindingTypeColumn() As System.Data.DataColumn
            Get
                Return Me.columnBindingType
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property EncryptionTypeColumn() As System.Data.DataColumn
            Get
                Return Me.columnEncryptionType
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FlagsColumn() As System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ListenAccessNameColumn() As System.Data.DataColumn
            Get
                Return Me.columnListenAccessName
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlterDateColumn() As System.Data.DataColumn
            Get
                Return Me.columnAlterDate
            End Get
        End Property
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlterUserColumn() As System.Data.DataColumn
            Get
                Return Me.columnAlterUser
            End Get
        End Property
        
        ''' <summary>
        ''' Rows.Count also counts rows that have been marked deleted but not yet accepted, because
        ''' those rows remain in the collection until AcceptChanges.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        ''' <summary>
        ''' The index is a position in Rows, starting at 0. An index outside 0 to Count - 1 throws
        ''' rather than returning Nothing.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As AgentConfigsRow
            Get
                Return CType(Me.Rows(index),AgentConfigsRow)
            End Get
        End Property
        
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AgentConfigsRowChanging As AgentConfigsRowChangeEventHandler
        
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AgentConfigsRowChanged As AgentConfigsRowChangeEventHandler
        
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AgentConfigsRowDeleting As AgentConfigsRowChangeEventHandler
        
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AgentConfigsRowDeleted As AgentConfigsRowChangeEventHandler
        
        ''' <summary>
        ''' The row must come from NewAgentConfigsRow on this table and must not already belong to a
        ''' table. A duplicate AgentConfigId fails on add.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddAgentConfigsRow(ByVal row As AgentConfigsRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' The parent ServersRow stands in for the AgentId value. Its value at index 0 is copied
        ''' into the second slot of the array, which is the AgentId column. If the parent is
        ''' Nothing, that slot stays Nothing. The array holds nine values, which cover only the
        ''' first nine columns; the three limit and timeout columns that InitClass adds last are not
        ''' set here.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddAgentConfigsRow(ByVal AgentConfigId As String, ByVal parentServersRowByServersAgentConfigs As ServersRow, ByVal PortNumber As Integer, ByVal BindingType As Integer, ByVal EncryptionType As Integer, ByVal Flags As Integer, ByVal ListenAccessName As String, ByVal AlterDate As Date, ByVal AlterUser As String) As AgentConfigsRow
            Dim rowAgentConfigsRow As AgentConfigsRow = CType(Me.NewRow,AgentConfigsRow)
            Dim columnValuesArray() As Object = New Object() {AgentConfigId, Nothing, PortNumber, BindingType, EncryptionType, Flags, ListenAccessName, AlterDate, AlterUser}
            If (Not (parentServersRowByServersAgentConfigs) Is Nothing) Then
                ' For example, a parent row whose index-0 value is 7 gives this new row an AgentId
                ' of 7. No link to the parent row object is kept, only the copied value.
                columnValuesArray(1) = parentServersRowByServersAgentConfigs(0)
            End If
            rowAgentConfigsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowAgentConfigsRow)
            Return rowAgentConfigsRow
        End Function
        
        ''' <summary>
        ''' Relies on the primary key set in InitClass. A missing AgentConfigId returns Nothing
        ''' rather than throwing.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByAgentConfigId(ByVal AgentConfigId As String) As AgentConfigsRow
            Return CType(Me.Rows.Find(New Object() {AgentConfigId}),AgentConfigsRow)
        End Function
        
        ''' <summary>
        ''' After the base Clone copies the structure, InitVars rebinds the fields to the clone's
        ''' columns, just as in the control table.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As System.Data.DataTable
            Dim cln As AgentConfigsDataTable = CType(MyBase.Clone,AgentConfigsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As System.Data.DataTable
            Return New AgentConfigsDataTable()
        End Function
        
        ''' <summary>
        ''' Only the nine named columns get fields. LimitBytesPerMS, LimitPercentOfNet and
        ''' TimeoutSeconds are reached through Columns by name.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnAgentConfigId = MyBase.Columns("AgentConfigId")
            Me.columnAgentId = MyBase.Columns("AgentId")
            Me.columnPortNumber = MyBase.Columns("PortNumber")
            Me.columnBindingType = MyBase.Columns("BindingType")
            Me.columnEncryptionType = MyBase.Columns("EncryptionType")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnListenAccessName = MyBase.Columns("ListenAccessName")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnAgentConfigId = New System.Data.DataColumn("AgentConfigId", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentConfigId)
            Me.columnAgentId = New System.Data.DataColumn("AgentId", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentId)
            Me.columnPortNumber = New System.Data.DataColumn("PortNumber", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPortNumber)
            Me.columnBindingType = New System.Data.DataColumn("BindingType", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBindingType)
            Me.columnEncryptionType = New System.Data.DataColumn("EncryptionType", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEncryptionType)
            Me.columnFlags = New System.Data.DataColumn("Flags", GetType(System.Int32), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnListenAccessName = New System.Data.DataColumn("ListenAccessName", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnListenAccessName)
            Me.columnAlterDate = New System.Data.DataColumn("AlterDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New System.Data.DataColumn("AlterUser", GetType(System.String), Nothing, System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            ' As in the control table, the True flag makes AgentConfigId the primary key that Find
            ' depends on.
            Me.Constraints.Add(New System.Data.UniqueConstraint("Constraint1", New System.Data.DataColumn() {Me.columnAgentConfigId}, true))
            Me.columnAgentConfigId.AllowDBNull = false
            Me.columnAgentConfigId.Unique = true
            Me.columnAgentConfigId.MaxLength = 255
            Me.columnListenAccessName.MaxLength = 255
            Me.columnAlterUser.MaxLength = 254
            ' These three columns are added last, after the key and length settings, so they sit
            ' at positions 9 to 11. They have no field, no length limit and no null rule, and they
            ' take Single, Single and Short values.
            MyBase.Columns.Add("LimitBytesPerMS", GetType(Single))
            MyBase.Columns.Add("LimitPercentOfNet", GetType(Single))
            MyBase.Columns.Add("TimeoutSeconds", GetType(Short))
        End Sub
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewAgentConfigsRow() As AgentConfigsRow
            Return CType(Me.NewRow,AgentConfigsRow)
        End Function
        
        ''' <summary>
        ''' NewRow builds rows through this method, so every row in this table is an
        ''' AgentConfigsRow, and the casts in Item, NewAgentConfigsRow and the event hooks depend on
        ''' it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            Return New AgentConfigsRow(builder)
        End Function
        
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(AgentConfigsRow)
        End Function
        
        ''' <summary>
        ''' The base handler runs first, and the typed event is raised only when a handler is
        ''' attached, which avoids building the event argument for nobody.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.AgentConfigsRowChangedEvent) Is Nothing) Then
                RaiseEvent AgentConfigsRowChanged(Me, New AgentConfigsRowChangeEvent(CType(e.Row,AgentConfigsRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Raised before the change is committed, so typed listeners see the row while it is still
        ''' being added or modified.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.AgentConfigsRowChangingEvent) Is Nothing) Then
                RaiseEvent AgentConfigsRowChanging(Me, New AgentConfigsRowChangeEvent(CType(e.Row,AgentConfigsRow), e.Action))
            End If
        End Sub
        
    End Class
    
End Class
