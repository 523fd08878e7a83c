' Holds the strongly typed in-memory tables of the DBTables DataSet: an FTP profile table whose
' rows carry connection, proxy, certificate, TLS and audit settings keyed by FtpProfileID, and an
' Alerts table of event records keyed by AlertId. FtpProfilesDataTable builds its columns once in
' InitClass and keeps a field for each column. InitVars points those fields back at columns that
' already exist under the same names. Rows are made through NewRow, which reaches
' NewRowFromBuilder, so every row is a typed row. The DataTable row events are re-raised as typed
' events, and GetTypedTableSchema supplies the XML schema used when a table is serialized on its
' own, adding the DataSet schema to a schema set at most once.
Partial Public Class DBTables
    Inherits Global.System.Data.DataSet
    
    Partial Public Class FtpProfilesDataTable
        Inherits Global.System.Data.TypedTableBase(Of FtpProfilesRow)
        
        ''' <summary>
        ''' Cached references to this table's columns, one per column. The typed column accessors
        ''' and row members can read them without a name lookup on each access. InitClass sets them
        ''' when it creates the columns, and InitVars sets them again by name when the columns
        ''' already exist.
        ''' </summary>
        Private columnFtpProfileID As Global.System.Data.DataColumn
        
        Private columnProfileName As Global.System.Data.DataColumn
        
        Private columnConnectionType As Global.System.Data.DataColumn
        
        Private columnHostName As Global.System.Data.DataColumn
        
        Private columnPort As Global.System.Data.DataColumn
        
        Private columnFtpSecurity As Global.System.Data.DataColumn
        
        Private columnProxyType As Global.System.Data.DataColumn
        
        Private columnProxyName As Global.System.Data.DataColumn
        
        Private columnProxyPort As Global.System.Data.DataColumn
        
        Private columnProxyUserName As Global.System.Data.DataColumn
        
        Private columnProxyPassword As Global.System.Data.DataColumn
        
        Private columnProxyBypass As Global.System.Data.DataColumn
        
        Private columnPassive As Global.System.Data.DataColumn
        
        Private columnCertificatePath As Global.System.Data.DataColumn
        
        Private columnCertificatePassword As Global.System.Data.DataColumn
        
        Private columnCertificateStoreLocation As Global.System.Data.DataColumn
        
        Private columnCertificateStoreName As Global.System.Data.DataColumn
        
        Private columnTlsProtocols As Global.System.Data.DataColumn
        
        Private columnTlsCipherSuites As Global.System.Data.DataColumn
        
        Private columnUseClearCommandChannel As Global.System.Data.DataColumn
        
        Private columnSSHFingerPrint As Global.System.Data.DataColumn
        
        Private columnCertificateHash As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        Private columnAlterDate As Global.System.Data.DataColumn
        
        Private columnAlterUser As Global.System.Data.DataColumn
        
        Private columnFlags2 As Global.System.Data.DataColumn
        
        Private columnCongestionControlAggression As Global.System.Data.DataColumn
        
        Private columnCongestionControlStrategy As Global.System.Data.DataColumn
        
        Private columnClientIdentifier As Global.System.Data.DataColumn
        
        Private columnLocalWorkingDirectory As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' Looks up each column by name in the existing Columns collection and stores it in its
        ''' field. This is needed whenever the columns were built by something other than InitClass,
        ''' such as deserialization or cloning. Each name here must match the name used in InitClass
        ''' exactly. A column that is renamed in only one place leaves its field as Nothing, because
        ''' the lookup by a missing name returns Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnFtpProfileID = MyBase.Columns("FtpProfileID")
            Me.columnProfileName = MyBase.Columns("ProfileName")
            Me.columnConnectionType = MyBase.Columns("ConnectionType")
            Me.columnHostName = MyBase.Columns("HostName")
            Me.columnPort = MyBase.Columns("Port")
            Me.columnFtpSecurity = MyBase.Columns("FtpSecurity")
            Me.columnProxyType = MyBase.Columns("ProxyType")
            Me.columnProxyName = MyBase.Columns("ProxyName")
            Me.columnProxyPort = MyBase.Columns("ProxyPort")
            Me.columnProxyUserName = MyBase.Columns("ProxyUserName")
            Me.columnProxyPassword = MyBase.Columns("ProxyPassword")
            Me.columnProxyBypass = MyBase.Columns("ProxyBypass")
            Me.columnPassive = MyBase.Columns("Passive")
            Me.columnCertificatePath = MyBase.Columns("CertificatePath")
            Me.columnCertificatePassword = MyBase.Columns("CertificatePassword")
            Me.columnCertificateStoreLocation = MyBase.Columns("CertificateStoreLocation")
            Me.columnCertificateStoreName = MyBase.Columns("CertificateStoreName")
            Me.columnTlsProtocols = MyBase.Columns("TlsProtocols")
            Me.columnTlsCipherSuites = MyBase.Columns("TlsCipherSuites")
            Me.columnUseClearCommandChannel = MyBase.Columns("UseClearCommandChannel")
            Me.columnSSHFingerPrint = MyBase.Columns("SSHFingerPrint")
            Me.columnCertificateHash = MyBase.Columns("CertificateHash")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnFlags2 = MyBase.Columns("Flags2")
            Me.columnCongestionControlAggression = MyBase.Columns("CongestionControlAggression")
            Me.columnCongestionControlStrategy = MyBase.Columns("CongestionControlStrategy")
            Me.columnClientIdentifier = MyBase.Columns("ClientIdentifier")
            Me.columnLocalWorkingDirectory = MyBase.Columns("LocalWorkingDirectory")
        End Sub
        
        ''' <summary>
        ''' Creates every column with its .NET type and adds it to the table, then applies the key
        ''' constraint and the string length limits. The order of the Add calls fixes each column's
        ''' ordinal, starting with FtpProfileID at 0 and ending with LocalWorkingDirectory at 29.
        ''' Any code that fills rows by position depends on that order.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            ' MappingType.Element makes each column serialize as a child XML element of the row
            ' rather than as an attribute. A DefaultValue of Nothing in the expression slot means
            ' the column holds plain stored values, not computed ones.
            Me.columnFtpProfileID = New Global.System.Data.DataColumn("FtpProfileID", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFtpProfileID)
            Me.columnProfileName = New Global.System.Data.DataColumn("ProfileName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProfileName)
            Me.columnConnectionType = New Global.System.Data.DataColumn("ConnectionType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnConnectionType)
            Me.columnHostName = New Global.System.Data.DataColumn("HostName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHostName)
            Me.columnPort = New Global.System.Data.DataColumn("Port", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPort)
            Me.columnFtpSecurity = New Global.System.Data.DataColumn("FtpSecurity", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFtpSecurity)
            Me.columnProxyType = New Global.System.Data.DataColumn("ProxyType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyType)
            Me.columnProxyName = New Global.System.Data.DataColumn("ProxyName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyName)
            Me.columnProxyPort = New Global.System.Data.DataColumn("ProxyPort", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyPort)
            Me.columnProxyUserName = New Global.System.Data.DataColumn("ProxyUserName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyUserName)
            Me.columnProxyPassword = New Global.System.Data.DataColumn("ProxyPassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyPassword)
            Me.columnProxyBypass = New Global.System.Data.DataColumn("ProxyBypass", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProxyBypass)
            Me.columnPassive = New Global.System.Data.DataColumn("Passive", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPassive)
            Me.columnCertificatePath = New Global.System.Data.DataColumn("CertificatePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertificatePath)
            Me.columnCertificatePassword = New Global.System.Data.DataColumn("CertificatePassword", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertificatePassword)
            Me.columnCertificateStoreLocation = New Global.System.Data.DataColumn("CertificateStoreLocation", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertificateStoreLocation)
            Me.columnCertificateStoreName = New Global.System.Data.DataColumn("CertificateStoreName", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertificateStoreName)
            Me.columnTlsProtocols = New Global.System.Data.DataColumn("TlsProtocols", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTlsProtocols)
            Me.columnTlsCipherSuites = New Global.System.Data.DataColumn("TlsCipherSuites", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTlsCipherSuites)
            Me.columnUseClearCommandChannel = New Global.System.Data.DataColumn("UseClearCommandChannel", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUseClearCommandChannel)
            Me.columnSSHFingerPrint = New Global.System.Data.DataColumn("SSHFingerPrint", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSSHFingerPrint)
            Me.columnCertificateHash = New Global.System.Data.DataColumn("CertificateHash", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertificateHash)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnFlags2 = New Global.System.Data.DataColumn("Flags2", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags2)
            Me.columnCongestionControlAggression = New Global.System.Data.DataColumn("CongestionControlAggression", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCongestionControlAggression)
            Me.columnCongestionControlStrategy = New Global.System.Data.DataColumn("CongestionControlStrategy", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCongestionControlStrategy)
            Me.columnClientIdentifier = New Global.System.Data.DataColumn("ClientIdentifier", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnClientIdentifier)
            Me.columnLocalWorkingDirectory = New Global.System.Data.DataColumn("LocalWorkingDirectory", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLocalWorkingDirectory)
            ' The final True argument marks this unique constraint as the primary key. That is
            ' what lets Rows.Find locate a profile by its FtpProfileID. Adding a second row with
            ' an existing ID throws a ConstraintException when constraints are enforced.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnFtpProfileID}, true))
            ' The key column rejects DBNull, so a new row must get an FtpProfileID before it is
            ' added to the table. The other columns keep the default of allowing nulls.
            Me.columnFtpProfileID.AllowDBNull = false
            Me.columnFtpProfileID.Unique = true
            ' String columns with a MaxLength reject longer values when they are assigned. For
            ' example, a ProfileName of 255 characters raises an ArgumentException, while one of
            ' 254 characters is accepted.
            Me.columnProfileName.MaxLength = 254
            Me.columnHostName.MaxLength = 254
            Me.columnProxyName.MaxLength = 254
            Me.columnProxyUserName.MaxLength = 254
            Me.columnProxyPassword.MaxLength = 254
            Me.columnProxyBypass.MaxLength = 254
            Me.columnCertificatePath.MaxLength = 254
            Me.columnCertificatePassword.MaxLength = 254
            ' These two text columns get a much larger limit than the 254-character columns above,
            ' so long fingerprint or hash text is not rejected.
            Me.columnSSHFingerPrint.MaxLength = 536870910
            Me.columnCertificateHash.MaxLength = 536870910
            Me.columnAlterUser.MaxLength = 254
            ' These two columns are capped at 255 characters, one more than the other short text
            ' columns.
            Me.columnClientIdentifier.MaxLength = 255
            Me.columnLocalWorkingDirectory.MaxLength = 255
        End Sub
        
        ''' <summary>
        ''' Returns a new detached row that has this table's schema and the column default values.
        ''' It is not in Rows until it is added, so the key and other constraints are checked at
        ''' that point, not here.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewFtpProfilesRow() As FtpProfilesRow
            Return CType(Me.NewRow,FtpProfilesRow)
        End Function
        
        ''' <summary>
        ''' The DataTable calls this factory for every row it creates, including rows made by
        ''' NewRow, rows loaded from data and rows made during merges. That makes every row in this
        ''' table an FtpProfilesRow, which is why the typed casts in the event overrides below
        ''' succeed.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New FtpProfilesRow(builder)
        End Function
        
        ''' <summary>
        ''' Tells the base DataTable which row class this table holds, so that row arrays it builds
        ''' internally are of the typed row class.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(FtpProfilesRow)
        End Function
        
        ''' <summary>
        ''' The base handler runs first, so listeners on the untyped RowChanged event are notified
        ''' before listeners on FtpProfilesRowChanged. Both receive the same row and action, such as
        ''' Add or Change.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent FtpProfilesRowChanged(Me, New FtpProfilesRowChangeEvent(CType(e.Row,FtpProfilesRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Raised before a change to a row is applied. The typed event follows the untyped one, and
        ''' an exception thrown from either handler propagates out of the call that made the change.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent FtpProfilesRowChanging(Me, New FtpProfilesRowChangeEvent(CType(e.Row,FtpProfilesRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Fires after a row has been marked deleted. Its current values can no longer be read,
        ''' only its original version.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent FtpProfilesRowDeleted(Me, New FtpProfilesRowChangeEvent(CType(e.Row,FtpProfilesRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Fires while a row is being deleted but before it is marked as deleted, so handlers can
        ''' still read its current values.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent FtpProfilesRowDeleting(Me, New FtpProfilesRowChangeEvent(CType(e.Row,FtpProfilesRow), e.Action))
        End Sub
        
        ''' <summary>
        ''' Rows.Remove takes the row out of the collection outright rather than only marking it
        ''' Deleted. A data adapter will therefore not see it as a pending deletion to send to the
        ''' database. Use the row's Delete method when the removal must be saved.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveFtpProfilesRow(ByVal row As FtpProfilesRow)
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' Builds the XML schema type that describes this table when it is serialized on its own.
        ''' The type is a sequence that allows any XML Schema elements followed by a diffgram
        ''' element. It is tagged with the DataSet namespace and this table's type name. The full
        ''' DataSet schema is added to the caller's schema set unless an equal copy is already
        ''' there.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBTables = New DBTables()
            ' The first wildcard allows zero or more inline schema elements. Lax processing means
            ' they are validated only where a matching declaration is known.
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' The second wildcard requires at least one element in the diffgram namespace, which
            ' is where the row data and its change states are written.
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            ' Both attributes have fixed values, so a reader can tell which DataSet namespace and
            ' which typed table class the serialized content belongs to.
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "FtpProfilesDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            ' Takes a fresh DataBTables instance's serializable schema. Its target namespace is
            ' the DataSet namespace, which is the key used to look for duplicates in the set.
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' Only schemas already registered under the same target namespace can be duplicates.
            ' If none are registered, the comparison is skipped and the schema is added below.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    ' The DataSet schema is written to s1 once and reused as the reference. Each
                    ' candidate schema in the set is written to s2 for comparison.
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        ' SetLength(0) empties s2 before each candidate is written, so bytes from
                        ' an earlier, longer candidate cannot remain and distort the length check.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Serialized schemas of different lengths cannot match, so the byte
                        ' comparison runs only when the lengths are equal. Both streams are
                        ' rewound first because writing left them at their ends.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Reads both streams in step and stops at the end of s1 or at the
                            ' first pair of bytes that differ. The loop body is empty because
                            ' ReadByte both moves the position forward and supplies the values
                            ' compared.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            ' Reaching the end of s1 means the scan found no earlier difference,
                            ' so the schema counts as already present and the type is returned
                            ' without adding a duplicate. For example, with two 800-byte schemas
                            ' that first differ at byte 40, s1 stops at position 41, the check
                            ' fails, and the next candidate is tried.
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    ' The Finally block runs even on the early Return inside the loop, so both
                    ' memory streams are closed on every path out of the Try.
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' Reached when no registered schema has the target namespace or when none compares
            ' equal. Adding the schema here lets later calls for other tables find it and skip
            ' adding it again.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class AlertsDataTable
        Inherits Global.System.Data.TypedTableBase(Of AlertsRow)
        
        ''' <summary>
        ''' Per-column field cache for the Alerts table, used in the same way as the one in
        ''' FtpProfilesDataTable. InitClass and InitVars fill it, and the column accessor properties
        ''' below return these fields.
        ''' </summary>
        Private columnAlertId As Global.System.Data.DataColumn
        
        Private columnScheduleId As Global.System.Data.DataColumn
        
        Private columnRelationId As Global.System.Data.DataColumn
        
        Private columnSourceRootId As Global.System.Data.DataColumn
        
        Private columnDestRootId As Global.System.Data.DataColumn
        
        Private columnNodeId As Global.System.Data.DataColumn
        
        Private columnFileName As Global.System.Data.DataColumn
        
        Private columnDisplayPath As Global.System.Data.DataColumn
        
        Private columnEventTime As Global.System.Data.DataColumn
        
        Private columnReportTime As Global.System.Data.DataColumn
        
        Private columnIsResolved As Global.System.Data.DataColumn
        
        Private columnResolvedByUser As Global.System.Data.DataColumn
        
        Private columnLastError As Global.System.Data.DataColumn
        
        Private columnEventSeverity As Global.System.Data.DataColumn
        
        Private columnEventCategory As Global.System.Data.DataColumn
        
        Private columnAlertType As Global.System.Data.DataColumn
        
        Private columnMessage As Global.System.Data.DataColumn
        
        Private columnFlags As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' Creates an empty, standalone Alerts table. BeginInit and EndInit wrap InitClass so that
        ''' the column and constraint setup is finished as one initialization step, after which the
        ''' table is ready for rows.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Alerts"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' Copies the table-level settings of an existing untyped table, but not its columns or
        ''' rows. It reads table.DataSet, so the source table must belong to a DataSet, otherwise
        ''' the comparisons below throw a NullReferenceException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            ' CaseSensitive, Locale and Namespace are copied only when the source overrides its
            ' DataSet's value. Otherwise this table keeps inheriting the value from whatever
            ' DataSet it later joins, instead of pinning an explicit copy.
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by their culture names through ToString. For example, a table
            ' using en-GB inside a DataSet using en-US gets en-GB set explicitly.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            ' Prefix and MinimumCapacity are copied unconditionally because they are not inherited
            ' from the DataSet.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' Used when a serialized table is restored. The base constructor rebuilds the columns and
        ''' rows from the stream, so InitVars must follow to point the column fields at those
        ''' restored columns. Skipping it would leave every column accessor returning Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' Each column accessor returns the field cached by InitClass or InitVars. These properties
        ''' are intended for building expressions, sorts and adapter mappings against a specific
        ''' column without using string names.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlertIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertId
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
        Public ReadOnly Property SourceRootIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSourceRootId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DestRootIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDestRootId
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NodeIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNodeId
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
        Public ReadOnly Property DisplayPathColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDisplayPath
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property EventTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnEventTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ReportTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnReportTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IsResolvedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsResolved
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ResolvedByUserColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnResolvedByUser
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LastErrorColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLastError
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property EventSeverityColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnEventSeverity
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property EventCategoryColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnEventCategory
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property AlertTypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlertType
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MessageColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMessage
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property
        
        ''' <summary>
        ''' Counts all rows in the collection, including rows marked Deleted that have not yet been
        ''' accepted. Browsable(False) keeps this property out of designer property grids.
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
        ''' Indexes by position in the Rows collection, not by AlertId. An index outside 0 to Count
        ''' - 1 throws an IndexOutOfRangeException. The cast succeeds because rows of this table are
        ''' typed AlertsRow instances.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As AlertsRow
            Get
                Return CType(Me.Rows(index),AlertsRow)
            End Get
        End Property
        
        ''' <summary>
        ''' Typed counterparts of the DataTable row events. Handlers receive the row as an AlertsRow
        ''' together with the action that triggered the event.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertsRowChanging As AlertsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertsRowChanged As AlertsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertsRowDeleting As AlertsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AlertsRowDeleted As AlertsRowChangeEventHandler
        
        ''' <summary>
        ''' Adds a row that was made by this table's NewRow and is still detached. Rows.Add throws
        ''' if the row already belongs to a table or if it breaks a constraint such as a duplicate
        ''' key.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddAlertsRow(ByVal row As AlertsRow)
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' Builds, fills and adds a row in one call, then returns it so the caller can keep a
        ''' reference. Every column must be supplied, so a column cannot be left null through this
        ''' overload.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddAlertsRow( _
                    ByVal AlertId As Integer,  _
                    ByVal ScheduleId As Integer,  _
                    ByVal RelationId As Integer,  _
                    ByVal SourceRootId As Integer,  _
                    ByVal DestRootId As Integer,  _
                    ByVal NodeId As Integer,  _
                    ByVal FileName As String,  _
                    ByVal DisplayPath As String,  _
                    ByVal EventTime As Date,  _
                    ByVal ReportTime As Date,  _
                    ByVal IsResolved As Boolean,  _
                    ByVal ResolvedByUser As String,  _
                    ByVal LastError As Integer,  _
                    ByVal EventSeverity As Byte,  _
                    ByVal EventCategory As Short,  _
                    ByVal AlertType As Short,  _
                    ByVal Message As String,  _
                    ByVal Flags As Integer) As AlertsRow
            Dim rowAlertsRow As AlertsRow = CType(Me.NewRow,AlertsRow)
            ' The values are assigned by position, so this array must follow the table's column
            ' order exactly. For example, AlertId fills ordinal 0, FileName fills 6 and Flags
            ' fills 17, for 18 values in all. Swapping two arguments of the same type stores the
            ' values silently in the wrong columns.
            Dim columnValuesArray() As Object = New Object() {AlertId, ScheduleId, RelationId, SourceRootId, DestRootId, NodeId, FileName, DisplayPath, EventTime, ReportTime, IsResolved, ResolvedByUser, LastError, EventSeverity, EventCategory, AlertType, Message, Flags}
            ' The values are set while the row is still detached, and any conversion failure
            ' throws here. Constraint checks such as key uniqueness happen at Rows.Add on the next
            ' line.
            rowAlertsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowAlertsRow)
            Return rowAlertsRow
        End Function
        
        ''' <summary>
        ''' Looks the row up through the table's primary key. It returns Nothing when no row has
        ''' that AlertId, and it throws a MissingPrimaryKeyException if the table has no primary key
        ''' defined.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByAlertId(ByVal AlertId As Integer) As AlertsRow
            Return CType(Me.Rows.Find(New Object() {AlertId}),AlertsRow)
        End Function
        
        ''' <summary>
        ''' The base Clone copies the schema but not the rows, and it creates the copy through
        ''' CreateInstance. InitVars then binds the copy's column fields to the copy's own columns
        ''' by name, so its accessors do not refer to columns of the source table.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As AlertsDataTable = CType(MyBase.Clone,AlertsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' Lets base operations such as Clone and Copy create a new instance of this typed class
        ''' instead of a plain DataTable, which keeps the typed members available on the result.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New AlertsDataTable()
        End Function
        
    End Class
    
End Class
