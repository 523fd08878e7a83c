' Defines a typed dataset with a Servers table, and a typed row for an AgentAdapters table, over
' the standard DataSet, DataTable and DataRow classes. ServersDataTable builds its 42 columns in a
' fixed order with a primary key on ServerId. It adds rows from a positional argument list, finds
' them by key, and re-raises each base change notification as a typed event that carries a
' ServersRow. Clone and CreateInstance let the base class copy the table, and InitVars then
' re-binds the column fields by name. GetTypedTableSchema describes the table for XML schema
' consumers and adds the dataset schema to the caller's set unless a matching copy is found there.
' AgentAdaptersRow caches its owning table once and maps each property to a column, with null
' checks and setters for some of them.
Partial Public Class DBServers
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ServersDataTable
        Inherits Global.System.Data.TypedTableBase(Of ServersRow)
        
        ''' <summary>
        ''' Builds and attaches a complete row in one call. The 42 arguments are matched to columns
        ''' purely by position, so their order must stay in step with the order in which InitClass
        ''' adds columns. Inserting a column in one place but not the other shifts every later value
        ''' into the wrong column, or fails the type conversion.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function AddServersRow( _
                    ByVal ServerId As Integer,  _
                    ByVal ServerName As String,  _
                    ByVal IsEnabled As Boolean,  _
                    ByVal SV_Type As Integer,  _
                    ByVal VersionMajor As Integer,  _
                    ByVal VersionMinor As Integer,  _
                    ByVal Provider As String,  _
                    ByVal PriorityAdjust As Short,  _
                    ByVal NetType As Short,  _
                    ByVal NetSubType As Integer,  _
                    ByVal SV_Flags As Integer,  _
                    ByVal Security As String,  _
                    ByVal Security2 As Integer,  _
                    ByVal DateChecked As Date,  _
                    ByVal AgentReg1 As String,  _
                    ByVal AgentReg2 As String,  _
                    ByVal DBReg1 As String,  _
                    ByVal DBReg2 As String,  _
                    ByVal DomainName As String,  _
                    ByVal SID As String,  _
                    ByVal CertFindType As Integer,  _
                    ByVal CertMatchValue As String,  _
                    ByVal ClientId As String,  _
                    ByVal ServiceConfigFlags As Integer,  _
                    ByVal LicensedUse As Integer,  _
                    ByVal ProductUse As Integer,  _
                    ByVal MaxFileCopies As Short,  _
                    ByVal MaxDiskBusy As Single,  _
                    ByVal SystemLimitBytesPerMS As Single,  _
                    ByVal SystemLimitPercentOfNet As Single,  _
                    ByVal AgentTracePath As String,  _
                    ByVal AgentOptions As Integer,  _
                    ByVal ServiceVersion As String,  _
                    ByVal Flags As Integer,  _
                    ByVal AlterDate As Date,  _
                    ByVal AlterUser As String,  _
                    ByVal StorageType As Short,  _
                    ByVal StorageAccessName As String,  _
                    ByVal SendIPAddress As String,  _
                    ByVal HasScheduler As Boolean,  _
                    ByVal SchedBusyProcessId As Integer,  _
                    ByVal MonitorId As Integer) As ServersRow
            ' NewRow goes through NewRowFromBuilder, so this cast always succeeds. The row stays
            ' detached, and outside Rows, until the Add below.
            Dim rowServersRow As ServersRow = CType(Me.NewRow,ServersRow)
            ' Position decides the column. For example, element 0 (ServerId) goes to the first
            ' column, and element 13 (DateChecked) goes to the fourteenth column, which InitClass
            ' creates as the Date column DateChecked.
            Dim columnValuesArray() As Object = New Object() {ServerId, ServerName, IsEnabled, SV_Type, VersionMajor, VersionMinor, Provider, PriorityAdjust, NetType, NetSubType, SV_Flags, Security, Security2, DateChecked, AgentReg1, AgentReg2, DBReg1, DBReg2, DomainName, SID, CertFindType, CertMatchValue, ClientId, ServiceConfigFlags, LicensedUse, ProductUse, MaxFileCopies, MaxDiskBusy, SystemLimitBytesPerMS, SystemLimitPercentOfNet, AgentTracePath, AgentOptions, ServiceVersion, Flags, AlterDate, AlterUser, StorageType, StorageAccessName, SendIPAddress, HasScheduler, SchedBusyProcessId, MonitorId}
            ' Each value is converted to its column's type and checked against that column's
            ' MaxLength. A ServerName longer than 254 characters fails here, before the row is
            ' ever added.
            rowServersRow.ItemArray = columnValuesArray
            ' Attaching the row checks the ServerId key constraint and raises the changing and
            ' changed notifications, which the overrides below turn into typed events. A ServerId
            ' already present in the table makes this throw, and the row is not added.
            Me.Rows.Add(rowServersRow)
            Return rowServersRow
        End Function
        
        ''' <summary>
        ''' Looks up a row by the primary key that InitClass declares on ServerId. When no row has
        ''' that key, Find yields Nothing, and the cast passes Nothing through to the caller.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByServerId(ByVal ServerId As Integer) As ServersRow
            ' The key array holds exactly one value because the primary key has exactly one
            ' column. Find compares against current row values, so a row that has been deleted but
            ' not yet accepted is not matched.
            Return CType(Me.Rows.Find(New Object() {ServerId}),ServersRow)
        End Function
        
        ''' <summary>
        ''' The base Clone copies only the structure (columns and constraints, no rows) into an
        ''' instance it obtains from CreateInstance. InitVars then points this class's column fields
        ''' at the clone's own columns, looked up by name.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            ' The cast holds because CreateInstance returns a ServersDataTable.
            Dim cln As ServersDataTable = CType(MyBase.Clone,ServersDataTable)
            ' Without this re-binding, the typed column fields of the clone would not be tied to
            ' the clone's own columns.
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' Called by the base class whenever it needs a new empty table of the same kind, for
        ''' example during Clone, so that copies stay typed rather than becoming plain DataTables.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ServersDataTable()
        End Function
        
        ''' <summary>
        ''' Re-reads every column field from the column collection by name. A name lookup that finds
        ''' no column yields Nothing, so each string here must match the name given in InitClass
        ''' exactly. Otherwise the matching field is Nothing and any accessor that uses it fails
        ''' later.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            ' The order of these assignments does not matter, since each lookup is independent.
            ' Only the spelling of each name does.
            Me.columnServerId = MyBase.Columns("ServerId")
            Me.columnServerName = MyBase.Columns("ServerName")
            Me.columnIsEnabled = MyBase.Columns("IsEnabled")
            Me.columnSV_Type = MyBase.Columns("SV_Type")
            Me.columnVersionMajor = MyBase.Columns("VersionMajor")
            Me.columnVersionMinor = MyBase.Columns("VersionMinor")
            Me.columnProvider = MyBase.Columns("Provider")
            Me.columnPriorityAdjust = MyBase.Columns("PriorityAdjust")
            Me.columnNetType = MyBase.Columns("NetType")
            Me.columnNetSubType = MyBase.Columns("NetSubType")
            Me.columnSV_Flags = MyBase.Columns("SV_Flags")
            Me.columnSecurity = MyBase.Columns("Security")
            Me.columnSecurity2 = MyBase.Columns("Security2")
            Me.columnDateChecked = MyBase.Columns("DateChecked")
            Me.columnAgentReg1 = MyBase.Columns("AgentReg1")
            Me.columnAgentReg2 = MyBase.Columns("AgentReg2")
            Me.columnDBReg1 = MyBase.Columns("DBReg1")
            Me.columnDBReg2 = MyBase.Columns("DBReg2")
            Me.columnDomainName = MyBase.Columns("DomainName")
            Me.columnSID = MyBase.Columns("SID")
            Me.columnCertFindType = MyBase.Columns("CertFindType")
            Me.columnCertMatchValue = MyBase.Columns("CertMatchValue")
            Me.columnClientId = MyBase.Columns("ClientId")
            Me.columnServiceConfigFlags = MyBase.Columns("ServiceConfigFlags")
            Me.columnLicensedUse = MyBase.Columns("LicensedUse")
            Me.columnProductUse = MyBase.Columns("ProductUse")
            Me.columnMaxFileCopies = MyBase.Columns("MaxFileCopies")
            Me.columnMaxDiskBusy = MyBase.Columns("MaxDiskBusy")
            Me.columnSystemLimitBytesPerMS = MyBase.Columns("SystemLimitBytesPerMS")
            Me.columnSystemLimitPercentOfNet = MyBase.Columns("SystemLimitPercentOfNet")
            Me.columnAgentTracePath = MyBase.Columns("AgentTracePath")
            Me.columnAgentOptions = MyBase.Columns("AgentOptions")
            Me.columnServiceVersion = MyBase.Columns("ServiceVersion")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
            Me.columnAlterUser = MyBase.Columns("AlterUser")
            Me.columnStorageType = MyBase.Columns("StorageType")
            Me.columnStorageAccessName = MyBase.Columns("StorageAccessName")
            Me.columnSendIPAddress = MyBase.Columns("SendIPAddress")
            Me.columnHasScheduler = MyBase.Columns("HasScheduler")
            Me.columnSchedBusyProcessId = MyBase.Columns("SchedBusyProcessId")
            Me.columnMonitorId = MyBase.Columns("MonitorId")
        End Sub
        
        ''' <summary>
        ''' Creates the table's schema. Columns are added in the exact order that AddServersRow's
        ''' value array relies on, so the first column has ordinal 0 and the last, MonitorId, has
        ''' ordinal 41. MappingType.Element makes each column serialize as a child XML element
        ''' rather than an attribute.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            ' ServerId is created first, so it is at ordinal 0 and receives the first element of
            ' any ItemArray.
            Me.columnServerId = New Global.System.Data.DataColumn("ServerId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerId)
            Me.columnServerName = New Global.System.Data.DataColumn("ServerName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerName)
            Me.columnIsEnabled = New Global.System.Data.DataColumn("IsEnabled", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsEnabled)
            Me.columnSV_Type = New Global.System.Data.DataColumn("SV_Type", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Type)
            Me.columnVersionMajor = New Global.System.Data.DataColumn("VersionMajor", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMajor)
            Me.columnVersionMinor = New Global.System.Data.DataColumn("VersionMinor", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVersionMinor)
            Me.columnProvider = New Global.System.Data.DataColumn("Provider", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProvider)
            Me.columnPriorityAdjust = New Global.System.Data.DataColumn("PriorityAdjust", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPriorityAdjust)
            Me.columnNetType = New Global.System.Data.DataColumn("NetType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetType)
            Me.columnNetSubType = New Global.System.Data.DataColumn("NetSubType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNetSubType)
            Me.columnSV_Flags = New Global.System.Data.DataColumn("SV_Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSV_Flags)
            Me.columnSecurity = New Global.System.Data.DataColumn("Security", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity)
            Me.columnSecurity2 = New Global.System.Data.DataColumn("Security2", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSecurity2)
            Me.columnDateChecked = New Global.System.Data.DataColumn("DateChecked", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDateChecked)
            Me.columnAgentReg1 = New Global.System.Data.DataColumn("AgentReg1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg1)
            Me.columnAgentReg2 = New Global.System.Data.DataColumn("AgentReg2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentReg2)
            Me.columnDBReg1 = New Global.System.Data.DataColumn("DBReg1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg1)
            Me.columnDBReg2 = New Global.System.Data.DataColumn("DBReg2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDBReg2)
            Me.columnDomainName = New Global.System.Data.DataColumn("DomainName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDomainName)
            Me.columnSID = New Global.System.Data.DataColumn("SID", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSID)
            Me.columnCertFindType = New Global.System.Data.DataColumn("CertFindType", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertFindType)
            Me.columnCertMatchValue = New Global.System.Data.DataColumn("CertMatchValue", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCertMatchValue)
            Me.columnClientId = New Global.System.Data.DataColumn("ClientId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnClientId)
            Me.columnServiceConfigFlags = New Global.System.Data.DataColumn("ServiceConfigFlags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceConfigFlags)
            Me.columnLicensedUse = New Global.System.Data.DataColumn("LicensedUse", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicensedUse)
            Me.columnProductUse = New Global.System.Data.DataColumn("ProductUse", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProductUse)
            Me.columnMaxFileCopies = New Global.System.Data.DataColumn("MaxFileCopies", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxFileCopies)
            Me.columnMaxDiskBusy = New Global.System.Data.DataColumn("MaxDiskBusy", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMaxDiskBusy)
            Me.columnSystemLimitBytesPerMS = New Global.System.Data.DataColumn("SystemLimitBytesPerMS", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitBytesPerMS)
            Me.columnSystemLimitPercentOfNet = New Global.System.Data.DataColumn("SystemLimitPercentOfNet", GetType(Single), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemLimitPercentOfNet)
            Me.columnAgentTracePath = New Global.System.Data.DataColumn("AgentTracePath", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentTracePath)
            Me.columnAgentOptions = New Global.System.Data.DataColumn("AgentOptions", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAgentOptions)
            Me.columnServiceVersion = New Global.System.Data.DataColumn("ServiceVersion", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServiceVersion)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.columnAlterUser = New Global.System.Data.DataColumn("AlterUser", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterUser)
            Me.columnStorageType = New Global.System.Data.DataColumn("StorageType", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageType)
            Me.columnStorageAccessName = New Global.System.Data.DataColumn("StorageAccessName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnStorageAccessName)
            Me.columnSendIPAddress = New Global.System.Data.DataColumn("SendIPAddress", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSendIPAddress)
            Me.columnHasScheduler = New Global.System.Data.DataColumn("HasScheduler", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHasScheduler)
            Me.columnSchedBusyProcessId = New Global.System.Data.DataColumn("SchedBusyProcessId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSchedBusyProcessId)
            Me.columnMonitorId = New Global.System.Data.DataColumn("MonitorId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMonitorId)
            ' The final argument, True, marks this unique constraint as the primary key. That is
            ' what lets Rows.Find in FindByServerId work; without a primary key, Find throws
            ' instead of searching.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnServerId}, true))
            ' ServerId can never be DBNull, so every row must carry a real key value before it is
            ' attached.
            Me.columnServerId.AllowDBNull = false
            Me.columnServerId.Unique = true
            ' New rows start with ServerId 0. Two rows added without setting ServerId both carry
            ' 0, so the second Rows.Add fails the unique check.
            Me.columnServerId.DefaultValue = CType(0,Integer)
            ' The string columns given a limit of 254 reject longer values on assignment, with an
            ' exception rather than silent truncation.
            Me.columnServerName.MaxLength = 254
            Me.columnProvider.MaxLength = 254
            Me.columnSecurity.MaxLength = 254
            ' These string columns get a far larger limit than the 254 and 255 character columns,
            ' so in practice their length is bounded only by available memory.
            Me.columnAgentReg1.MaxLength = 536870910
            Me.columnAgentReg2.MaxLength = 536870910
            Me.columnDBReg1.MaxLength = 536870910
            Me.columnDBReg2.MaxLength = 536870910
            Me.columnDomainName.MaxLength = 254
            Me.columnSID.MaxLength = 254
            Me.columnCertMatchValue.MaxLength = 536870910
            Me.columnClientId.MaxLength = 536870910
            ' These five columns allow one character more than the 254 character group above.
            ' Values of 255 characters pass, and values of 256 characters are rejected.
            Me.columnAgentTracePath.MaxLength = 255
            Me.columnServiceVersion.MaxLength = 255
            Me.columnAlterUser.MaxLength = 255
            Me.columnStorageAccessName.MaxLength = 255
            Me.columnSendIPAddress.MaxLength = 255
        End Sub
        
        ''' <summary>
        ''' Returns a detached row filled with column defaults, so ServerId is 0 and the other
        ''' columns are DBNull. The caller sets the values and then adds the row to Rows; until then
        ''' the row is in no collection and Find cannot see it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewServersRow() As ServersRow
            Return CType(Me.NewRow,ServersRow)
        End Function
        
        ''' <summary>
        ''' The hook the base NewRow calls to create rows. Returning a ServersRow here is what makes
        ''' every cast to ServersRow in this class succeed.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ServersRow(builder)
        End Function
        
        ''' <summary>
        ''' Tells the base class which row type to use when it creates typed row arrays for this
        ''' table.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ServersRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent ServersRowChanged(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent ServersRowChanging(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent ServersRowDeleted(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent ServersRowDeleting(Me, New ServersRowChangeEvent(CType(e.Row,ServersRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveServersRow(ByVal row As ServersRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            ' This fresh, empty dataset is used only as the source of the namespace and the
            ' serializable schema; none of its data is read.
            Dim ds As DBServers = New DBServers()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            ' Decimal.MaxValue serves as the unbounded upper limit, so zero or more inline schema
            ' elements are allowed.
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            ' With MinOccurs at 1 and MaxOccurs left at its default of 1, exactly one diffgram
            ' element is required.
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            ' FixedValue means a document that uses this type must carry exactly the dataset's
            ' namespace in this attribute.
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "ServersDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            ' The dataset's full schema. Its target namespace is the key used to look for existing
            ' entries in the caller's set.
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' The comparison runs only when the set already holds schemas under the same target
            ' namespace; otherwise the schema is added directly below.
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    ' The dataset schema is serialized once into s1, and each candidate from the
                    ' set is serialized into s2 for comparison.
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        ' Truncating s2 for each candidate stops the previous candidate's bytes
                        ' from lingering and inflating the length compared on the next line.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Lengths must be equal before any bytes are read. For example, a 900 byte
                        ' dataset schema against a 901 byte candidate moves straight on to the
                        ' next candidate.
                        If (s1.Length = s2.Length) Then
                            ' Writing left both streams positioned at their ends, so both are
                            ' rewound before the byte-by-byte reads.
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' Reads one byte from each stream per step, advancing both, and stops
                            ' either when s1 has no bytes left or when a pair of bytes differs.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            ' Reaching the end of s1 is taken as a match. The type is returned and
                            ' the schema set is left unchanged.
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    ' The Finally block closes both streams on every exit path, including the
                    ' early Return above.
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            ' Reached when there is no schema under that namespace, or when no candidate passed
            ' the comparison. The dataset schema is then registered in the caller's set.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class AgentAdaptersRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Rows are created only through the table's NewRowFromBuilder, so the table the base
        ''' constructor attaches is always an AgentAdaptersDataTable. Caching it here saves a cast
        ''' on every property access.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableAgentAdapters = CType(Me.Table,AgentAdaptersDataTable)
        End Sub
        
        ''' <summary>
        ''' Unlike the other properties in this class, the getter has no catch. A DBNull in this
        ''' column surfaces directly as the cast's InvalidCastException.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentAdapterId() As String
            Get
                Return CType(Me(Me.tableAgentAdapters.AgentAdapterIdColumn),String)
            End Get
            Set
                Me(Me.tableAgentAdapters.AgentAdapterIdColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reading a DBNull makes the Integer cast throw InvalidCastException. That exception is
        ''' rethrown as a StrongTypingException with the original as its inner exception, so callers
        ''' should check IsAgentIdNull first. Assigning Nothing from VB stores 0, not DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AgentId() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AgentIdColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AgentId' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AgentIdColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reading follows the same pattern as AgentId: DBNull becomes a StrongTypingException, so
        ''' check IsAdapterNameNull before reading.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AdapterName() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AdapterNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AdapterName' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AdapterNameColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Guarded in the same way; IsAdapterIdNull reports whether a read would throw.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AdapterId() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AdapterIdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AdapterId' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AdapterIdColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Guarded in the same way; IsNetworkInterfaceTypeNull tells whether the value may be read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NetworkInterfaceType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    ' The message text is split across two source lines and joined with the &
                    ' operator; the resulting string is the same as if written on one line.
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NetworkInterfaceType' in table 'AgentAdapters' is DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DBNull in this column makes the getter throw a StrongTypingException rather than
        ''' return 0.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.FlagsColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DBNull date makes the getter throw rather than return a default Date, so a null date
        ''' cannot be mistaken for a real one.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AlterDateColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterDate' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AlterDateColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DBNull in this column makes the getter throw a StrongTypingException rather than
        ''' return Nothing.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterUser() As String
            Get
                Try 
                    Return CType(Me(Me.tableAgentAdapters.AlterUserColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'AlterUser' in table 'AgentAdapters' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAgentAdapters.AlterUserColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' Lets callers test the column before reading AgentId, which would otherwise throw on
        ''' DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsAgentIdNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AgentIdColumn)
        End Function
        
        ''' <summary>
        ''' The only way through this class to store DBNull in AgentId, because assigning Nothing to
        ''' the Integer property stores 0 instead.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetAgentIdNull()
            Me(Me.tableAgentAdapters.AgentIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' When this returns True, reading AdapterName throws.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsAdapterNameNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AdapterNameColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull explicitly. Assigning Nothing through the String property instead passes a
        ''' null reference to the column rather than DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetAdapterNameNull()
            Me(Me.tableAgentAdapters.AdapterNameColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' When this returns True, reading AdapterId throws.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsAdapterIdNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.AdapterIdColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull in AdapterId; IsAdapterIdNull returns True afterwards.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetAdapterIdNull()
            Me(Me.tableAgentAdapters.AdapterIdColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' When this returns True, reading NetworkInterfaceType throws.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNetworkInterfaceTypeNull() As Boolean
            Return Me.IsNull(Me.tableAgentAdapters.NetworkInterfaceTypeColumn)
        End Function
        
        ''' <summary>
        ''' Stores DBNull, because assigning Nothing to the Integer property would store 0.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNetworkInterfaceTypeNull()
            Me(Me.tableAgentAdapters.NetworkInterfaceTypeColumn) = Global.System.Convert.DBNull
        End Sub
        
    End Class
    
End Class
