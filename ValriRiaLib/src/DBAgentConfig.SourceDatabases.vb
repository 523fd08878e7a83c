Option Explicit On

''' <summary>The agent configuration as sent between computers: the source databases it comes
''' from, the connections between computers, and the columns of the service configurations and
''' listen ports that go with them.</summary>
Partial Public Class DBAgentConfig
    ''' <summary>
    ''' Instance initializers like these run before the rest of the DBAgentConfig constructor body,
    ''' so both tables already exist when that constructor adds them to Tables. The properties are
    ''' read-only, so a data set keeps the same two table objects.
    ''' </summary>
    Public ReadOnly Property SourceDatabases As New SourceDatabasesDataTable
    Public ReadOnly Property AgentConnections As New AgentConnectionsDataTable

    Partial Public Class ServiceConfigsRow
        ''' <summary>
        ''' Bits of the Integer Flags column. Test one with (Flags And
        ''' Flags_Columns.CopiedForImportToNewDB) &lt;&gt; 0; a row with both bits set holds
        ''' &amp;H3.
        ''' </summary>
        <Flags()> Public Enum Flags_Columns
            PrimaryServiceForComputer = &H1
            CopiedForImportToNewDB = &H2
        End Enum

        ''' <summary>
        ''' Each property reads its column by name and converts it. AddColumns gives these columns
        ''' defaults, so a new row reads 0, "" or 1/1/1900 rather than DBNull. A column explicitly
        ''' set to DBNull makes the conversion throw an InvalidCastException.
        ''' </summary>
        Public Property Flags As Integer
            Get
                Return CInt(Me("Flags"))
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        ''' <summary>
        ''' DBGUID is not this table's key column, so AddColumns gives it a default and a new row
        ''' need not set it before being added.
        ''' </summary>
        Public Property DBGUID As Guid
            Get
                Return CType(Me("DBGUID"), Guid)
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        ''' <summary>
        ''' Reads 1/1/1900 on a row whose AlterDate was never assigned.
        ''' </summary>
        Public Property AlterDate As Date
            Get
                Return CDate(Me("AlterDate"))
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property AlterUser As String
            Get
                Return CStr(Me("AlterUser"))
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        ''' <summary>
        ''' MaxDiskBusy and MaxFileCopies read 0 until assigned.
        ''' </summary>
        Public Property MaxDiskBusy As Integer
            Get
                Return CInt(Me("MaxDiskBusy"))
            End Get
            Set(value As Integer)
                Me("MaxDiskBusy") = value
            End Set
        End Property
        Public Property MaxFileCopies As Integer
            Get
                Return CInt(Me("MaxFileCopies"))
            End Get
            Set(value As Integer)
                Me("MaxFileCopies") = value
            End Set
        End Property
        ''' <summary>
        ''' A Double column, unlike the Integer limits above, so a fractional bytes-per-millisecond
        ''' rate such as 12.5 is kept as is.
        ''' </summary>
        Public Property SystemLimitBytesPerMS As Double
            Get
                Return CDbl(Me("SystemLimitBytesPerMS"))
            End Get
            Set(value As Double)
                Me("SystemLimitBytesPerMS") = value
            End Set
        End Property
        Public Property SystemLimitPercentOfNet As Double
            Get
                Return CDbl(Me("SystemLimitPercentOfNet"))
            End Get
            Set(value As Double)
                Me("SystemLimitPercentOfNet") = value
            End Set
        End Property
        Public Property ServerId As Integer
            Get
                Return CInt(Me("ServerId"))
            End Get
            Set(value As Integer)
                Me("ServerId") = value
            End Set
        End Property
        ''' <summary>
        ''' SID, CertMatchValue and SendIPAddress read an empty string until assigned.
        ''' </summary>
        Public Property SID As String
            Get
                Return CStr(Me("SID"))
            End Get
            Set(value As String)
                Me("SID") = value
            End Set
        End Property
        Public Property CertFindType As Integer
            Get
                Return CInt(Me("CertFindType"))
            End Get
            Set(value As Integer)
                Me("CertFindType") = value
            End Set
        End Property
        Public Property CertMatchValue As String
            Get
                Return CStr(Me("CertMatchValue"))
            End Get
            Set(value As String)
                Me("CertMatchValue") = value
            End Set
        End Property
        Public Property SendIPAddress As String
            Get
                Return CStr(Me("SendIPAddress"))
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
        ''' <summary>
        ''' Major and minor are separate Integer columns, and each reads 0 until set.
        ''' </summary>
        Public Property VersionMajor As Integer
            Get
                Return CInt(Me("VersionMajor"))
            End Get
            Set(value As Integer)
                Me("VersionMajor") = value
            End Set
        End Property
        Public Property VersionMinor As Integer
            Get
                Return CInt(Me("VersionMinor"))
            End Get
            Set(value As Integer)
                Me("VersionMinor") = value
            End Set
        End Property

        ''' <summary>The listen ports of this service configuration.</summary>
        Public Function GetAgentConfigsRows() As AgentConfigsRow()
            ' The key is read once into a local for the lambda. The search walks every
            ' AgentConfigs row of the owning data set, since the tables are matched only by value,
            ' and returns an empty array when none match. The cast needs this row's table to
            ' belong to a DBAgentConfig; otherwise Table.DataSet is Nothing and the call fails.
            Dim Id As Guid = ServiceConfigId
            Return CType(Table.DataSet, DBAgentConfig).AgentConfigs.Where(Function(a) a.ServiceConfigId = Id).ToArray
        End Function
    End Class

    Partial Public Class AgentConfigsRow
        ''' <summary>
        ''' Bits for the Integer Flags column of a listen port. A port with both bits set reads
        ''' &amp;H3000.
        ''' </summary>
        <Flags()> Public Enum Flags_Columns
            LocalServiceConfig = &H1000
            ConfigAutoCreated = &H2000
        End Enum
        ''' <summary>
        ''' A value for the Integer BindingType column, alongside the literal values 6 and 7 of
        ''' ConnectionConfig.BindingTypes.
        ''' </summary>
        Public Enum BindingTypeEnum
            ''' <summary>A direct connection between two computers, not through a listen port of the agent.</summary>
            EndToEndDirect = 8
        End Enum

        ''' <summary>
        ''' AlterDate and AlterUser mirror the columns of the same names on ServiceConfigsRow and
        ''' read 1/1/1900 and "" until set.
        ''' </summary>
        Public Property AlterDate As Date
            Get
                Return CDate(Me("AlterDate"))
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        Public Property AlterUser As String
            Get
                Return CStr(Me("AlterUser"))
            End Get
            Set(value As String)
                Me("AlterUser") = value
            End Set
        End Property
        ''' <summary>
        ''' Read through ConnectionConfig.LimitBytesPerMS, whose summary treats 0 as no limit. A new
        ''' row reads 0.0.
        ''' </summary>
        Public Property LimitBytesPerMS As Double
            Get
                Return CDbl(Me("LimitBytesPerMS"))
            End Get
            Set(value As Double)
                Me("LimitBytesPerMS") = value
            End Set
        End Property
        ''' <summary>
        ''' Read through ConnectionConfig.LimitPercentOfNet; 0.0 until set.
        ''' </summary>
        Public Property LimitPercentOfNet As Double
            Get
                Return CDbl(Me("LimitPercentOfNet"))
            End Get
            Set(value As Double)
                Me("LimitPercentOfNet") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Keyed True makes DBGUID the primary key. Rows.Find therefore searches by DBGUID, and adding
    ''' a second row with the same DBGUID throws a ConstraintException.
    ''' </summary>
    Public Class SourceDatabasesDataTable
        Inherits TypedTableBase(Of SourceDatabasesRow)
        Public Sub New()
            TableName = "SourceDatabases"
            ' Names and Types are parallel: the i-th name gets the i-th type. Nesting inside
            ' DBAgentConfig lets this class call the private AddColumns. The key DBGUID gets no
            ' default, so a new row must have DBGUID set before it is added, because a key column
            ' cannot hold null.
            AddColumns(Me, True, {"DBGUID", "AlterDate", "DBDateZero", "Description", "Flags", "SchemaVersion"},
                       {GetType(Guid), GetType(Date), GetType(Date), GetType(String), GetType(Integer), GetType(Integer)})
        End Sub
        Protected Overrides Function GetRowType() As Type
            Return GetType(SourceDatabasesRow)
        End Function
        ''' <summary>
        ''' Together with GetRowType, this makes NewRow build SourceDatabasesRow objects. That is
        ''' what lets the CType in NewSourceDatabasesRow succeed.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New SourceDatabasesRow(builder)
        End Function
        ''' <summary>
        ''' Returns a detached row filled with column defaults. It joins the table only when passed
        ''' to AddSourceDatabasesRow.
        ''' </summary>
        Public Function NewSourceDatabasesRow() As SourceDatabasesRow
            Return CType(NewRow(), SourceDatabasesRow)
        End Function
        ''' <summary>
        ''' Rows.Add enforces the DBGUID key, so a duplicate throws here rather than when the data
        ''' is written.
        ''' </summary>
        Public Sub AddSourceDatabasesRow(Row As SourceDatabasesRow)
            Rows.Add(Row)
        End Sub
    End Class

    ''' <summary>A database whose configuration the agent configuration holds.</summary>
    Public Class SourceDatabasesRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, so code outside the library obtains rows only through the table's NewRow.
        ''' </summary>
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property DBGUID As Guid
            Get
                Return CType(Me("DBGUID"), Guid)
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        Public Property AlterDate As Date
            Get
                Return CDate(Me("AlterDate"))
            End Get
            Set(value As Date)
                Me("AlterDate") = value
            End Set
        End Property
        ''' <summary>
        ''' A Date column that reads 1/1/1900 until assigned, like AlterDate.
        ''' </summary>
        Public Property DBDateZero As Date
            Get
                Return CDate(Me("DBDateZero"))
            End Get
            Set(value As Date)
                Me("DBDateZero") = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return CStr(Me("Description"))
            End Get
            Set(value As String)
                Me("Description") = value
            End Set
        End Property
        Public Property Flags As Integer
            Get
                Return CInt(Me("Flags"))
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property
        ''' <summary>
        ''' Reads 0 until assigned.
        ''' </summary>
        Public Property SchemaVersion As Integer
            Get
                Return CInt(Me("SchemaVersion"))
            End Get
            Set(value As Integer)
                Me("SchemaVersion") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Keyed on ConnectionId. Every other column gets a default, so a new row needs only
    ''' ConnectionId set before it is added.
    ''' </summary>
    Public Class AgentConnectionsDataTable
        Inherits TypedTableBase(Of AgentConnectionsRow)
        Public Sub New()
            TableName = "AgentConnections"
            ' Seven names with seven types in the same order. The four configuration-id columns
            ' are plain Guids; no relation or constraint here ties them to ServiceConfigs or
            ' AgentConfigs rows.
            AddColumns(Me, True, {"ConnectionId", "DBGUID", "SourceServiceConfigId", "DestServiceConfigId", "RouteServiceConfigId", "RouteAgentConfigId", "SendIPAddress"},
                       {GetType(Guid), GetType(Guid), GetType(Guid), GetType(Guid), GetType(Guid), GetType(Guid), GetType(String)})
        End Sub
        Protected Overrides Function GetRowType() As Type
            Return GetType(AgentConnectionsRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New AgentConnectionsRow(builder)
        End Function
        Public Function NewAgentConnectionsRow() As AgentConnectionsRow
            Return CType(NewRow(), AgentConnectionsRow)
        End Function
        Public Sub AddAgentConnectionsRow(Row As AgentConnectionsRow)
            Rows.Add(Row)
        End Sub
    End Class

    ''' <summary>How the agent of SourceServiceConfigId reaches that of DestServiceConfigId: through the listen port RouteAgentConfigId of RouteServiceConfigId.</summary>
    Public Class AgentConnectionsRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, like SourceDatabasesRow's constructor, so rows come from NewAgentConnectionsRow.
        ''' </summary>
        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property ConnectionId As Guid
            Get
                Return CType(Me("ConnectionId"), Guid)
            End Get
            Set(value As Guid)
                Me("ConnectionId") = value
            End Set
        End Property
        Public Property DBGUID As Guid
            Get
                Return CType(Me("DBGUID"), Guid)
            End Get
            Set(value As Guid)
                Me("DBGUID") = value
            End Set
        End Property
        ''' <summary>
        ''' Holds a ServiceConfigsRow.ServiceConfigId value, that of the sending agent.
        ''' </summary>
        Public Property SourceServiceConfigId As Guid
            Get
                Return CType(Me("SourceServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("SourceServiceConfigId") = value
            End Set
        End Property
        Public Property DestServiceConfigId As Guid
            Get
                Return CType(Me("DestServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("DestServiceConfigId") = value
            End Set
        End Property
        ''' <summary>
        ''' Together with RouteAgentConfigId, names the listen port the connection goes through.
        ''' RouteAgentConfigId holds an AgentConfigsRow.AgentConfigId value belonging to this
        ''' service configuration.
        ''' </summary>
        Public Property RouteServiceConfigId As Guid
            Get
                Return CType(Me("RouteServiceConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("RouteServiceConfigId") = value
            End Set
        End Property
        Public Property RouteAgentConfigId As Guid
            Get
                Return CType(Me("RouteAgentConfigId"), Guid)
            End Get
            Set(value As Guid)
                Me("RouteAgentConfigId") = value
            End Set
        End Property
        Public Property SendIPAddress As String
            Get
                Return CStr(Me("SendIPAddress"))
            End Get
            Set(value As String)
                Me("SendIPAddress") = value
            End Set
        End Property
    End Class
End Class
