Option Explicit On

''' <summary>The agent configuration as a typed data set: service configurations, their listen ports
''' (agent configurations) and the routings between listen ports.</summary>
Public Class DBAgentConfig
    Inherits DataSet

    ''' <summary>
    ''' Assigned only in the constructor. Being read-only, callers cannot replace a table held by
    ''' the data set.
    ''' </summary>
    Public ReadOnly Property ServiceConfigs As ServiceConfigsDataTable
    Public ReadOnly Property AgentConfigs As AgentConfigsDataTable
    Public ReadOnly Property AgentRoutings As AgentRoutingsDataTable

    Public Sub New()
        DataSetName = "DBAgentConfig"
        ServiceConfigs = New ServiceConfigsDataTable
        AgentConfigs = New AgentConfigsDataTable
        AgentRoutings = New AgentRoutingsDataTable
        ' The three tables created just above come first, then the two from the other Partial
        ' declaration, whose initializers have already run. Tables keeps this order.
        Tables.AddRange({ServiceConfigs, AgentConfigs, AgentRoutings, SourceDatabases, AgentConnections})
    End Sub

    ''' <summary>Adds the columns Names with the types Types to Table; the first is the key when Keyed.</summary>
    Private Shared Sub AddColumns(Table As DataTable, Keyed As Boolean, Names As String(), Types As Type())
        ' Types must be at least as long as Names; a shorter array throws an
        ' IndexOutOfRangeException partway through adding columns.
        For i As Integer = 0 To Names.Length - 1
            Dim Col As DataColumn = Table.Columns.Add(Names(i), Types(i))
            ' Each column type used here gets a default, so typed getters on a fresh row see a
            ' value instead of DBNull: "" for String, 0 for Integer, False for Boolean and 0.0 for
            ' Double.
            If Types(i) Is GetType(String) Then Col.DefaultValue = ""
            If Types(i) Is GetType(Integer) Then Col.DefaultValue = 0
            If Types(i) Is GetType(Boolean) Then Col.DefaultValue = False
            If Types(i) Is GetType(Double) Then Col.DefaultValue = 0.0
            ' A Guid column gets a default unless it is the first column of a keyed table, that
            ' is, the key. Keyed tables therefore need the key set explicitly, while in
            ' AgentRoutings (Keyed False) even the first column, SourceConfigId, gets a default.
            If Types(i) Is GetType(Guid) AndAlso (i > 0 OrElse Not Keyed) Then Col.DefaultValue = Guid.Empty
            ' A Visual Basic date literal is month/day/year, so this is January 1, 1900.
            If Types(i) Is GetType(Date) Then Col.DefaultValue = #1/1/1900#
        Next
        ' The primary key makes column 0 unique and non-null, and it is the column Rows.Find
        ' searches.
        If Keyed Then Table.PrimaryKey = {Table.Columns(0)}
    End Sub

    Public Class ServiceConfigsDataTable
        Inherits TypedTableBase(Of ServiceConfigsRow)
        Public Sub New()
            TableName = "ServiceConfigs"
            ' Nineteen names paired with nineteen types in the same order; for example, the third
            ' name, AgentOptions, gets the third type, Integer. Most of these columns get their
            ' typed properties in the other Partial declaration of ServiceConfigsRow.
            AddColumns(Me, True, {"ServiceConfigId", "ComputerName", "AgentOptions", "TracePath", "Flags", "DBGUID", "AlterDate", "AlterUser", "MaxDiskBusy", "MaxFileCopies", "SystemLimitBytesPerMS", "SystemLimitPercentOfNet", "ServerId", "SID", "CertFindType", "CertMatchValue", "SendIPAddress", "VersionMajor", "VersionMinor"},
                       {GetType(Guid), GetType(String), GetType(Integer), GetType(String), GetType(Integer), GetType(Guid), GetType(Date), GetType(String), GetType(Integer), GetType(Integer), GetType(Double), GetType(Double), GetType(Integer), GetType(String), GetType(Integer), GetType(String), GetType(String), GetType(Integer), GetType(Integer)})
        End Sub
        Protected Overrides Function GetRowType() As Type
            Return GetType(ServiceConfigsRow)
        End Function
        ''' <summary>
        ''' Makes NewRow create ServiceConfigsRow objects, so the CType in NewServiceConfigsRow
        ''' succeeds.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New ServiceConfigsRow(builder)
        End Function
        ''' <summary>
        ''' A detached row with column defaults. ServiceConfigId has no default and must be set
        ''' before AddServiceConfigsRow.
        ''' </summary>
        Public Function NewServiceConfigsRow() As ServiceConfigsRow
            Return CType(NewRow(), ServiceConfigsRow)
        End Function
        ''' <summary>
        ''' Throws a ConstraintException when the ServiceConfigId is already present.
        ''' </summary>
        Public Sub AddServiceConfigsRow(Row As ServiceConfigsRow)
            Rows.Add(Row)
        End Sub
    End Class

    Public Class ServiceConfigsRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, so rows are built only through the table's NewRow.
        ''' </summary>
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property ServiceConfigId As Guid
            Get
                Return CType(Me("ServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        Public Property ComputerName As String
            Get
                Return CStr(Me("ComputerName"))
            End Get
            Set(value As String)
                Me("ComputerName") = value
            End Set
        End Property
        ''' <summary>The service's options (MFTEnums.Server_ServiceConfigsFlags).</summary>
        Public Property AgentOptions As Integer
            Get
                Return CInt(Me("AgentOptions"))
            End Get
            Set(value As Integer)
                Me("AgentOptions") = value
            End Set
        End Property
        Public Property TracePath As String
            Get
                Return CStr(Me("TracePath"))
            End Get
            Set(value As String)
                Me("TracePath") = value
            End Set
        End Property
    End Class

    Public Class AgentConfigsDataTable
        Inherits TypedTableBase(Of AgentConfigsRow)
        Public Sub New()
            TableName = "AgentConfigs"
            ' Twelve names with twelve types. ServiceConfigId, being the second column, gets a
            ' default and is matched to ServiceConfigs only by value, as in GetAgentConfigsRows
            ' and ConnectionConfig.AccessName.
            AddColumns(Me, True, {"AgentConfigId", "ServiceConfigId", "ListenAccessName", "BindingType", "PortNumber", "EncryptionType", "Flags", "TimeoutSeconds", "AlterDate", "AlterUser", "LimitBytesPerMS", "LimitPercentOfNet"},
                       {GetType(Guid), GetType(Guid), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Date), GetType(String), GetType(Double), GetType(Double)})
        End Sub
        Protected Overrides Function GetRowType() As Type
            Return GetType(AgentConfigsRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New AgentConfigsRow(builder)
        End Function
        Public Function NewAgentConfigsRow() As AgentConfigsRow
            Return CType(NewRow(), AgentConfigsRow)
        End Function
        Public Sub AddAgentConfigsRow(Row As AgentConfigsRow)
            Rows.Add(Row)
        End Sub
        ''' <summary>
        ''' Searches the primary key AgentConfigId. When no row matches, Rows.Find returns Nothing
        ''' and the CType passes Nothing back.
        ''' </summary>
        Public Function FindByAgentConfigId(AgentConfigId As Guid) As AgentConfigsRow
            Return CType(Rows.Find(AgentConfigId), AgentConfigsRow)
        End Function
    End Class

    Public Class AgentConfigsRow
        Inherits DataRow
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property AgentConfigId As Guid
            Get
                Return CType(Me("AgentConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("AgentConfigId") = value
            End Set
        End Property
        ''' <summary>The service configuration that listens on this port.</summary>
        Public Property ServiceConfigId As Guid
            Get
                Return CType(Me("ServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("ServiceConfigId") = value
            End Set
        End Property
        ''' <summary>Host name the port is reached by; empty for the computer's name.</summary>
        Public Property ListenAccessName As String
            Get
                Return CStr(Me("ListenAccessName"))
            End Get
            Set(value As String)
                Me("ListenAccessName") = value
            End Set
        End Property
        ''' <summary>
        ''' Stored as an Integer. ConnectionConfig casts it to MFTEnums.BindingTypes, and
        ''' BindingTypeEnum.EndToEndDirect adds the value 8.
        ''' </summary>
        Public Property BindingType As Integer
            Get
                Return CInt(Me("BindingType"))
            End Get
            Set(value As Integer)
                Me("BindingType") = value
            End Set
        End Property
        ''' <summary>Port number; 0 for the binding's default port.</summary>
        Public Property PortNumber As Integer
            Get
                ' ConnectionConfig.PortResolved turns 0 into a default for the binding: for
                ' example, an HTTP port stored as 0 resolves to 80, and an HttpsS port to 443.
                Return CInt(Me("PortNumber"))
            End Get
            Set(value As Integer)
                Me("PortNumber") = value
            End Set
        End Property
        Public Property EncryptionType As Integer
            Get
                ' ConnectionConfig casts this to MFTEnums.EncryptionTypes, and
                ' EncryptionTypeResolved turns Default into Windows.
                Return CInt(Me("EncryptionType"))
            End Get
            Set(value As Integer)
                Me("EncryptionType") = value
            End Set
        End Property
        ''' <summary>MFTEnums.AgentConfig_Flags of the port.</summary>
        Public Property Flags As Integer
            Get
                Return CInt(Me("Flags"))
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        ''' <summary>Send and receive timeout of the port's binding; 0 for the binding's own.</summary>
        Public Property TimeoutSeconds As Integer
            Get
                Return CInt(Me("TimeoutSeconds"))
            End Get
            Set(value As Integer)
                Me("TimeoutSeconds") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' No primary key, so duplicate routes are accepted and Rows.Find throws a
    ''' MissingPrimaryKeyException. There are no typed New or Add helpers; rows come from NewRow
    ''' with a CType.
    ''' </summary>
    Public Class AgentRoutingsDataTable
        Inherits TypedTableBase(Of AgentRoutingsRow)
        Public Sub New()
            TableName = "AgentRoutings"
            ' PrimaryPath defaults to False, so a newly added route counts as a backup until
            ' PrimaryPath is set to True.
            AddColumns(Me, False, {"SourceConfigId", "DestinationConfigId", "TargetConfigId", "PrimaryPath"},
                       {GetType(Guid), GetType(Guid), GetType(Guid), GetType(Boolean)})
        End Sub
        Protected Overrides Function GetRowType() As Type
            Return GetType(AgentRoutingsRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New AgentRoutingsRow(builder)
        End Function
    End Class

    ''' <summary>One route: messages arriving on listen port SourceConfigId for the agent on
    ''' DestinationConfigId go next to TargetConfigId (the destination itself, or an agent that relays).</summary>
    Public Class AgentRoutingsRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, so rows are created only through the table's NewRow.
        ''' </summary>
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property SourceConfigId As Guid
            Get
                Return CType(Me("SourceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("SourceConfigId") = value
            End Set
        End Property
        Public Property DestinationConfigId As Guid
            Get
                Return CType(Me("DestinationConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("DestinationConfigId") = value
            End Set
        End Property
        Public Property TargetConfigId As Guid
            Get
                Return CType(Me("TargetConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("TargetConfigId") = value
            End Set
        End Property
        ''' <summary>True for the route tried first; the others are backups.</summary>
        Public Property PrimaryPath As Boolean
            Get
                ' Reads False on a row where PrimaryPath was never assigned.
                Return CBool(Me("PrimaryPath"))
            End Get
            Set(value As Boolean)
                Me("PrimaryPath") = value
            End Set
        End Property
    End Class
End Class
