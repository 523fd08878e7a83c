' Defines two typed tables of the DBTables dataset, alerts and alert filters, each with one typed
' row class. InitClass builds the columns and constraints. InitVars only rebinds the private
' column fields to columns that already exist, which is needed after cloning or deserialization.
' Rows come from the base NewRow, which calls NewRowFromBuilder, so every row is the typed row
' class and the casts elsewhere succeed. Each OnRow* override lets base processing run first, then
' raises a typed event when a handler is attached. GetTypedTableSchema gives the alerts table's
' XML schema and makes sure the dataset schema is in the caller's schema set.
Option Strict Off
Option Explicit On

Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class AlertsDataTable
        Inherits Global.System.Data.TypedTableBase(Of AlertsRow)
        
        ''' <summary>
        ''' Looks up each column by name in the existing Columns collection and stores it in its
        ''' private field; it creates nothing. The names must match those used in InitClass exactly,
        ''' because a name that is not in the collection leaves its field Nothing and the matching
        ''' column accessor then returns Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnAlertId = MyBase.Columns("AlertId")
            Me.columnScheduleId = MyBase.Columns("ScheduleId")
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnSourceRootId = MyBase.Columns("SourceRootId")
            Me.columnDestRootId = MyBase.Columns("DestRootId")
            Me.columnNodeId = MyBase.Columns("NodeId")
            Me.columnFileName = MyBase.Columns("FileName")
            Me.columnDisplayPath = MyBase.Columns("DisplayPath")
            Me.columnEventTime = MyBase.Columns("EventTime")
            Me.columnReportTime = MyBase.Columns("ReportTime")
            Me.columnIsResolved = MyBase.Columns("IsResolved")
            Me.columnResolvedByUser = MyBase.Columns("ResolvedByUser")
            Me.columnLastError = MyBase.Columns("LastError")
            Me.columnEventSeverity = MyBase.Columns("EventSeverity")
            Me.columnEventCategory = MyBase.Columns("EventCategory")
            Me.columnAlertType = MyBase.Columns("AlertType")
            Me.columnMessage = MyBase.Columns("Message")
            Me.columnFlags = MyBase.Columns("Flags")
        End Sub
        
        ''' <summary>
        ''' Creates the 18 alert columns and adds them in this order, which fixes their ordinal
        ''' positions from 0 (AlertId) to 17 (Flags). It then adds the key and nullability rules.
        ''' Running it on a table that already holds these columns would fail on the duplicate
        ''' names, so the deserialization path uses InitVars instead.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnAlertId = New Global.System.Data.DataColumn("AlertId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertId)
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnSourceRootId = New Global.System.Data.DataColumn("SourceRootId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSourceRootId)
            Me.columnDestRootId = New Global.System.Data.DataColumn("DestRootId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDestRootId)
            Me.columnNodeId = New Global.System.Data.DataColumn("NodeId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNodeId)
            Me.columnFileName = New Global.System.Data.DataColumn("FileName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFileName)
            Me.columnDisplayPath = New Global.System.Data.DataColumn("DisplayPath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDisplayPath)
            Me.columnEventTime = New Global.System.Data.DataColumn("EventTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventTime)
            Me.columnReportTime = New Global.System.Data.DataColumn("ReportTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnReportTime)
            Me.columnIsResolved = New Global.System.Data.DataColumn("IsResolved", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsResolved)
            Me.columnResolvedByUser = New Global.System.Data.DataColumn("ResolvedByUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnResolvedByUser)
            Me.columnLastError = New Global.System.Data.DataColumn("LastError", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLastError)
            Me.columnEventSeverity = New Global.System.Data.DataColumn("EventSeverity", GetType(Byte), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventSeverity)
            Me.columnEventCategory = New Global.System.Data.DataColumn("EventCategory", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEventCategory)
            Me.columnAlertType = New Global.System.Data.DataColumn("AlertType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertType)
            Me.columnMessage = New Global.System.Data.DataColumn("Message", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMessage)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            ' The final True makes this unique constraint the primary key, which gives Rows.Find
            ' its index. Adding a second row with an existing AlertId throws a
            ' ConstraintException.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnAlertId}, true))
            Me.columnAlertId.AllowDBNull = false
            Me.columnAlertId.Unique = true
            ' ScheduleId, RelationId, SourceRootId and DestRootId must have values before a row is
            ' added. NodeId and every column after DestRootId accept DBNull.
            Me.columnScheduleId.AllowDBNull = false
            Me.columnRelationId.AllowDBNull = false
            Me.columnSourceRootId.AllowDBNull = false
            Me.columnDestRootId.AllowDBNull = false
            ' MaxLength is checked when a value is assigned, so a 256-character FileName or
            ' ResolvedByUser is rejected with an exception. DisplayPath and Message get a much
            ' larger limit.
            Me.columnFileName.MaxLength = 255
            Me.columnDisplayPath.MaxLength = 536870910
            Me.columnResolvedByUser.MaxLength = 255
            Me.columnMessage.MaxLength = 536870910
        End Sub
        
        ''' <summary>
        ''' Returns a detached row typed as AlertsRow; it is not in Rows until it is added. Its
        ''' required columns must be filled first, or the add throws a NoNullAllowedException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewAlertsRow() As AlertsRow
            Return CType(Me.NewRow,AlertsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New AlertsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(AlertsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.AlertsRowChangedEvent) Is Nothing) Then
                RaiseEvent AlertsRowChanged(Me, New AlertsRowChangeEvent(CType(e.Row,AlertsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.AlertsRowChangingEvent) Is Nothing) Then
                RaiseEvent AlertsRowChanging(Me, New AlertsRowChangeEvent(CType(e.Row,AlertsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.AlertsRowDeletedEvent) Is Nothing) Then
                RaiseEvent AlertsRowDeleted(Me, New AlertsRowChangeEvent(CType(e.Row,AlertsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.AlertsRowDeletingEvent) Is Nothing) Then
                RaiseEvent AlertsRowDeleting(Me, New AlertsRowChangeEvent(CType(e.Row,AlertsRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveAlertsRow(ByVal row As AlertsRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            ' A fresh DBTables instance is made only to read its Namespace and its serializable
            ' schema.
            Dim ds As DBTables = New DBTables()
            ' The first wildcard allows zero or more elements from the XML Schema namespace, such
            ' as an inline schema. They are validated laxly, which means only when their
            ' declarations are known.
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' The second wildcard requires at least one element from the diffgram namespace.
            ' MaxOccurs is left at its default of 1.
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            ' The fixed values tie the serialized table to this dataset's namespace and to this
            ' table type's name.
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "AlertsDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' When xs already has schemas under the dataset's target namespace, each one is
            ' serialized and compared byte for byte with the dataset schema. An identical one
            ' means the schema is already present, and type is returned without adding a copy.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        ' Resets s2 for each candidate schema; otherwise bytes from the previous
                        ' candidate would stay and distort the length and byte comparison.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Candidates whose serialized length differs are skipped without reading a
                        ' byte.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Reads one byte from each stream per pass and stops when s1 is used
                            ' up or a pair differs. For two identical 10-byte schemas, all 10
                            ' pairs match and s1.Position ends at 10.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    ' Runs on every exit, including the early Return inside the loop, so both
                    ' memory streams are closed.
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' Reached when no schema under that namespace was identical, or when none existed.
            ' Adding dsSchema puts the dataset schema into the set alongside the returned type.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class AlertFiltersDataTable
        Inherits Global.System.Data.TypedTableBase(Of AlertFiltersRow)
        
        ''' <summary>
        ''' The nine fields hold this table's column objects. InitClass sets them when the table is
        ''' constructed, and InitVars sets them after deserialization or Clone. The column accessor
        ''' properties below return them.
        ''' </summary>
        Private columnAlertFilterId As Global.System.Data.DataColumn
        
        Private columnAlertDefnId As Global.System.Data.DataColumn
        
        Private columnScheduleId As Global.System.Data.DataColumn
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnFilterType As Global.System.Data.DataColumn
        
        Private columnFilterValue As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' Sets the table name, then builds all columns and constraints inside BeginInit/EndInit,
        ''' so they are added as one initialization batch.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "AlertFilters"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' Copies table-level settings from another table but creates no columns. CaseSensitive,
        ''' Locale and Namespace are copied only when they differ from that table's DataSet, so
        ''' values inherited from the dataset stay inherited. The table passed in must belong to a
        ''' DataSet, because table.DataSet is read directly.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by their string form, so two distinct CultureInfo objects for
            ' the same culture count as equal.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' The base constructor restores the columns from the serialized data, so only InitVars is
        ''' needed to bind the fields. Calling InitClass here would try to add columns with names
        ''' that already exist.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' These accessors return the bound column objects, for use where a DataColumn is needed
        ''' rather than a name. Each returns Nothing if the field was never bound.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlertFilterIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertFilterId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlertDefnIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertDefnId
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
        Public ReadOnly Property RelationIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRelationId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilterTypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilterType
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FilterValueColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFilterValue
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
        ''' Counts every entry in Rows, which includes rows marked Deleted whose deletion has not
        ''' yet been accepted.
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
        ''' Indexes Rows by position, so an index outside 0 to Count-1 throws. The cast holds
        ''' because NewRowFromBuilder creates only AlertFiltersRow objects.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As AlertFiltersRow
            Get
                Return CType(Me.Rows(index),AlertFiltersRow)
            End Get
        End Property
        
        ''' <summary>
        ''' The four typed events below are raised by the OnRow* overrides, after the base table's
        ''' own events.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertFiltersRowChanging As AlertFiltersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertFiltersRowChanged As AlertFiltersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertFiltersRowDeleting As AlertFiltersRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertFiltersRowDeleted As AlertFiltersRowChangeEventHandler
        
        ''' <summary>
        ''' The row should come from NewAlertFiltersRow on this table. A row that already belongs to
        ''' a table makes Rows.Add throw.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddAlertFiltersRow(ByVal row As AlertFiltersRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' Creates a row, fills all nine columns in one ItemArray assignment, and adds it. The
        ''' array is positional, so its order must match the column order in InitClass:
        ''' AlertFilterId goes to ordinal 0 and AlterUser to ordinal 8. A duplicate AlertFilterId
        ''' makes Rows.Add throw a ConstraintException, and the row is then not in the table.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddAlertFiltersRow(ByVal AlertFilterId As String, ByVal AlertDefnId As String, ByVal ScheduleId As Integer, ByVal RelationId As Integer, ByVal FilterType As Short, ByVal FilterValue As Short, ByVal Flags As Integer, ByVal AlterDate As Date, ByVal AlterUser As String) As AlertFiltersRow
            Dim rowAlertFiltersRow As AlertFiltersRow = CType(Me.NewRow,AlertFiltersRow)
            Dim columnValuesArray() As Object = New Object() {AlertFilterId, AlertDefnId, ScheduleId, RelationId, FilterType, FilterValue, Flags, AlterDate, AlterUser}
            rowAlertFiltersRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowAlertFiltersRow)
            Return rowAlertFiltersRow
        End Function
        
        ''' <summary>
        ''' Looks the key up through the primary-key index set in InitClass and returns Nothing when
        ''' no row matches. String matching follows the table's CaseSensitive setting.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByAlertFilterId(ByVal AlertFilterId As String) As AlertFiltersRow
            Return CType(Me.Rows.Find(New Object() {AlertFilterId}),AlertFiltersRow)
        End Function
        
        ''' <summary>
        ''' The base Clone copies the schema but not the rows, and builds the new table through
        ''' CreateInstance. InitVars then binds the clone's fields to the clone's own columns, so
        ''' its accessors do not return this table's columns.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As AlertFiltersDataTable = CType(MyBase.Clone,AlertFiltersDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' The base table calls this when it needs a new empty instance, as in Clone. Returning the
        ''' typed class is what makes the CType in Clone succeed.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New AlertFiltersDataTable()
        End Function
        
        ''' <summary>
        ''' Same rebinding as the alerts InitVars, for the nine filter columns. Each name must match
        ''' its InitClass counterpart.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnAlertFilterId = MyBase.Columns("AlertFilterId")
            Me.columnAlertDefnId = MyBase.Columns("AlertDefnId")
            Me.columnScheduleId = MyBase.Columns("ScheduleId")
            Me.columnRelationId = MyBase.Columns("RelationId")
            Me.columnFilterType = MyBase.Columns("FilterType")
            Me.columnFilterValue = MyBase.Columns("FilterValue")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
        End Sub
        
        ''' <summary>
        ''' Creates the nine filter columns, whose ordinals 0 to 8 match the ItemArray positions in
        ''' AddAlertFiltersRow, then applies the key and nullability rules.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnAlertFilterId = New Global.System.Data.DataColumn("AlertFilterId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertFilterId)
            Me.columnAlertDefnId = New Global.System.Data.DataColumn("AlertDefnId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlertDefnId)
            Me.columnScheduleId = New Global.System.Data.DataColumn("ScheduleId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnScheduleId)
            Me.columnRelationId = New Global.System.Data.DataColumn("RelationId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRelationId)
            Me.columnFilterType = New Global.System.Data.DataColumn("FilterType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilterType)
            Me.columnFilterValue = New Global.System.Data.DataColumn("FilterValue", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFilterValue)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            ' Makes the string AlertFilterId the primary key, which FindByAlertFilterId relies on.
            ' It is also set to non-null and unique, so an empty or repeated key is refused when a
            ' row is added.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnAlertFilterId}, true))
            Me.columnAlertFilterId.AllowDBNull = false
            Me.columnAlertFilterId.Unique = true
            ' AlertFilterId, AlertDefnId and AlterUser are limited to 255 characters. ScheduleId
            ' and RelationId must have values, and every other column accepts DBNull.
            Me.columnAlertFilterId.MaxLength = 255
            Me.columnAlertDefnId.MaxLength = 255
            Me.columnScheduleId.AllowDBNull = false
            Me.columnRelationId.AllowDBNull = false
            Me.columnAlterUser.MaxLength = 255
        End Sub
        
        ''' <summary>
        ''' Returns a detached typed row. ScheduleId, RelationId and AlertFilterId must be set
        ''' before it is added.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewAlertFiltersRow() As AlertFiltersRow
            Return CType(Me.NewRow,AlertFiltersRow)
        End Function
        
        ''' <summary>
        ''' Called by the base NewRow, so every row this table creates is an AlertFiltersRow.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New AlertFiltersRow(builder)
        End Function
        
        ''' <summary>
        ''' Tells the base table which row class it holds.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(AlertFiltersRow)
        End Function
        
        ''' <summary>
        ''' Base RowChanged handlers run first. The typed event fires only when a handler is
        ''' attached, with the same row and action.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.AlertFiltersRowChangedEvent) Is Nothing) Then
                RaiseEvent AlertFiltersRowChanged(Me, New AlertFiltersRowChangeEvent(CType(e.Row,AlertFiltersRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Raised before the change is committed. An exception from a typed handler propagates out
        ''' of the edit.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.AlertFiltersRowChangingEvent) Is Nothing) Then
                RaiseEvent AlertFiltersRowChanging(Me, New AlertFiltersRowChangeEvent(CType(e.Row,AlertFiltersRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' The row is already in the Deleted state here, so only its Original values can be read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.AlertFiltersRowDeletedEvent) Is Nothing) Then
                RaiseEvent AlertFiltersRowDeleted(Me, New AlertFiltersRowChangeEvent(CType(e.Row,AlertFiltersRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' The row still holds its current values at this point, so handlers can inspect what is
        ''' about to be deleted.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.AlertFiltersRowDeletingEvent) Is Nothing) Then
                RaiseEvent AlertFiltersRowDeleting(Me, New AlertFiltersRowChangeEvent(CType(e.Row,AlertFiltersRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Removes and detaches the row without leaving a pending delete, so a later data adapter
        ''' update sends nothing for it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveAlertFiltersRow(ByVal row As AlertFiltersRow)
            Me.Rows.Remove(row)
        End Sub
        
    End Class
    
End Class
