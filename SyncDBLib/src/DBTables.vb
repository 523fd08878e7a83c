' Holds a strongly typed DataSet, DBTables, that exposes each stored table (agents, alerts,
' archive rules, jobs, queue, servers, profiles and others) as a typed DataTable through a
' read-only property backed by a private field. The parameterless constructor runs BeginInit,
' InitClass, attaches SchemaChanged to both the Tables and Relations collection events, then
' EndInit. A second constructor rebuilds the set from serialized state, either binary or an XML
' schema string plus data, and attaches the same handler only once the restore is complete. Clone,
' InitializeDerivedDataSet and the ShouldSerialize overrides fit the base DataSet's copying and
' design-time persistence to this typed layout. Option Strict Off permits implicit narrowing
' conversions and late binding throughout the class.
Option Strict Off
Option Explicit On


<Serializable(), _
 System.ComponentModel.DesignerCategory("code"), _
 System.ComponentModel.ToolboxItem(True), _
 System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"), _
 System.Xml.Serialization.XmlRootAttribute("DBTables"), _
 System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")> _
Partial Public Class DBTables
    Inherits DataSet

    ''' <summary>
    ''' Typed table references handed out unchanged by the matching read-only properties further
    ''' down. They are plain references, so a property keeps returning whatever its field holds even
    ''' if the Tables collection is later changed by name. A property yields Nothing until its field
    ''' has been assigned.
    ''' </summary>
    Private tableAgentAdapters As AgentAdaptersDataTable

    Private tableMELRADEX_Control As MELRADEX_ControlDataTable

    Private tableAgentConfigs As AgentConfigsDataTable

    Private tableAgentConnections As AgentConnectionsDataTable

    Private tableAlertDefns As AlertDefnsDataTable

    Private tableArchiveRuleIntervals As ArchiveRuleIntervalsDataTable

    Private tableArchiveRules As ArchiveRulesDataTable

    Private tableDesktopFolders As DesktopFoldersDataTable

    Private tableFileActions As FileActionsDataTable

    Private tableFileHistory As FileHistoryDataTable

    Private tableJobDefinitions As JobDefinitionsDataTable

    Private tableJobStatistics As JobStatisticsDataTable

    Private tableLicenses As LicensesDataTable

    Private tableMonitorIntervals As MonitorIntervalsDataTable

    Private tableNodes As NodesDataTable

    Private tablePreview As PreviewDataTable

    Private tablePriorityDefinitions As PriorityDefinitionsDataTable

    Private tableQueue As QueueDataTable

    Private tableRelationRoots As RelationRootsDataTable

    Private tableRelationRulePaths As RelationRulePathsDataTable

    Private tableRelationRules As RelationRulesDataTable

    Private tableSecurity As SecurityDataTable

    Private tableServers As ServersDataTable

    Private tableSmtpProfiles As SmtpProfilesDataTable

    Private tableJobLog As JobLogDataTable

    Private tableFtpProfiles As FtpProfilesDataTable

    Private tableAlerts As AlertsDataTable

    Private tableAlertFilters As AlertFiltersDataTable

    Private tableSchedules As SchedulesDataTable

    Private tableRootPaths As RootPathsDataTable

    ''' <summary>
    ''' Private DataRelation references. No member in this class reads them, so outside code can
    ''' reach relations only through the Relations collection.
    ''' </summary>
    Private relationServersAgentConfigs As DataRelation

    Private relationArchiveRulesArchiveRuleIntervals As DataRelation

    Private _relation_58229F12_ACF9_11D3_9BE8_0050DA6BFA5E_ As DataRelation

    Private _relation_58229F13_ACF9_11D3_9BE8_0050DA6BFA5E_ As DataRelation

    Private _relation_58229F14_ACF9_11D3_9BE8_0050DA6BFA5E_ As DataRelation

    Private relationRelationRoots_RootPaths As DataRelation

    ''' <summary>
    ''' Starts as IncludeSchema, so serialization carries the schema with the data unless a caller
    ''' changes the mode through the SchemaSerializationMode property. Clone copies the current
    ''' value to the copy by hand.
    ''' </summary>
    Private _schemaSerializationMode As System.Data.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema

    ''' <summary>
    ''' Builds an empty set with its typed structure in place. BeginInit and EndInit bracket the
    ''' work so the base DataSet treats it as one initialization. The SchemaChanged handler is
    ''' attached only after InitClass, so tables and relations added by InitClass do not raise it;
    ''' only later changes do.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Public Sub New()
        MyBase.New()
        ' BeginInit must come before InitClass so the structure is laid down while the set is
        ' flagged as initializing.
        Me.BeginInit()
        Me.InitClass()
        ' One delegate instance serves both collections, so adding or removing either a table or a
        ' relation afterward routes to the same SchemaChanged method.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        ' Pairs with the BeginInit above. Without it, the set would stay in its initializing
        ' state.
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Serialization constructor, used when a DBTables is deserialized through ISerializable.
    ''' Passing False as the base constructor's third argument stops the base from constructing the
    ''' schema itself, so this constructor decides how the structure comes back. A binary payload
    ''' takes the early-return branch. Any other payload is read from the XmlSchema string stored in
    ''' info, then its rows are loaded.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, False)
        ' A binary payload returns before the XmlSchema entry is read, so such a payload need not
        ' contain one. The handlers are still attached before returning, exactly as on the XML
        ' path.
        If (Me.IsBinarySerialized(info, context) = True) Then
            ' Called with False here, whereas the XML path below calls InitVars with no argument
            ' after its merge.
            Me.InitVars(False)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The schema travels as an XML string under the XmlSchema key. A payload lacking that
        ' entry makes GetValue throw a SerializationException before any table is built.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(System.String)), String)
        ' When the sender included the schema, each known table is recreated as its typed class
        ' from a parsed copy. In any other mode, the schema string is read straight into this
        ' instance and no typed wrapping takes place.
        If (Me.DetermineSchemaSerializationMode(info, context) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            ' A temporary DataSet parses the schema so each table can be looked up by name before
            ' it is wrapped in its typed class.
            Dim ds As DataSet = New DataSet()
            ' Reading through a StringReader parses the schema text held in memory without any
            ' file or stream beyond the string itself.
            ds.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
            ' Each block first checks that the parsed schema defines the table, so a table absent
            ' from the schema is simply left out rather than failing. For example, a schema
            ' defining only Nodes and Queue yields a set holding just those two typed tables. The
            ' other typed properties then have no matching table in the collection.
            If (Not (ds.Tables("AgentAdapters")) Is Nothing) Then
                MyBase.Tables.Add(New AgentAdaptersDataTable(ds.Tables("AgentAdapters")))
            End If
            If (Not (ds.Tables("MELRADEX_Control")) Is Nothing) Then
                MyBase.Tables.Add(New MELRADEX_ControlDataTable(ds.Tables("MELRADEX_Control")))
            End If
            If (Not (ds.Tables("AgentConfigs")) Is Nothing) Then
                MyBase.Tables.Add(New AgentConfigsDataTable(ds.Tables("AgentConfigs")))
            End If
            If (Not (ds.Tables("AgentConnections")) Is Nothing) Then
                MyBase.Tables.Add(New AgentConnectionsDataTable(ds.Tables("AgentConnections")))
            End If
            If (Not (ds.Tables("AlertDefns")) Is Nothing) Then
                MyBase.Tables.Add(New AlertDefnsDataTable(ds.Tables("AlertDefns")))
            End If
            ' AlertData and RelationAgents are recreated here as typed tables, yet this class
            ' declares no field or property for either. After deserialization they are reachable
            ' only through the Tables collection by name.
            If (Not (ds.Tables("AlertData")) Is Nothing) Then
                MyBase.Tables.Add(New AlertDataDataTable(ds.Tables("AlertData")))
            End If
            If (Not (ds.Tables("RelationAgents")) Is Nothing) Then
                MyBase.Tables.Add(New RelationAgentsDataTable(ds.Tables("RelationAgents")))
            End If
            If (Not (ds.Tables("ArchiveRuleIntervals")) Is Nothing) Then
                MyBase.Tables.Add(New ArchiveRuleIntervalsDataTable(ds.Tables("ArchiveRuleIntervals")))
            End If
            If (Not (ds.Tables("ArchiveRules")) Is Nothing) Then
                MyBase.Tables.Add(New ArchiveRulesDataTable(ds.Tables("ArchiveRules")))
            End If
            If (Not (ds.Tables("DesktopFolders")) Is Nothing) Then
                MyBase.Tables.Add(New DesktopFoldersDataTable(ds.Tables("DesktopFolders")))
            End If
            If (Not (ds.Tables("FileActions")) Is Nothing) Then
                MyBase.Tables.Add(New FileActionsDataTable(ds.Tables("FileActions")))
            End If
            If (Not (ds.Tables("FileHistory")) Is Nothing) Then
                MyBase.Tables.Add(New FileHistoryDataTable(ds.Tables("FileHistory")))
            End If
            If (Not (ds.Tables("JobDefinitions")) Is Nothing) Then
                MyBase.Tables.Add(New JobDefinitionsDataTable(ds.Tables("JobDefinitions")))
            End If
            If (Not (ds.Tables("JobStatistics")) Is Nothing) Then
                MyBase.Tables.Add(New JobStatisticsDataTable(ds.Tables("JobStatistics")))
            End If
            If (Not (ds.Tables("Licenses")) Is Nothing) Then
                MyBase.Tables.Add(New LicensesDataTable(ds.Tables("Licenses")))
            End If
            If (Not (ds.Tables("MonitorIntervals")) Is Nothing) Then
                MyBase.Tables.Add(New MonitorIntervalsDataTable(ds.Tables("MonitorIntervals")))
            End If
            If (Not (ds.Tables("Nodes")) Is Nothing) Then
                MyBase.Tables.Add(New NodesDataTable(ds.Tables("Nodes")))
            End If
            If (Not (ds.Tables("Preview")) Is Nothing) Then
                MyBase.Tables.Add(New PreviewDataTable(ds.Tables("Preview")))
            End If
            If (Not (ds.Tables("PriorityDefinitions")) Is Nothing) Then
                MyBase.Tables.Add(New PriorityDefinitionsDataTable(ds.Tables("PriorityDefinitions")))
            End If
            If (Not (ds.Tables("Queue")) Is Nothing) Then
                MyBase.Tables.Add(New QueueDataTable(ds.Tables("Queue")))
            End If
            If (Not (ds.Tables("RelationRoots")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRootsDataTable(ds.Tables("RelationRoots")))
            End If
            If (Not (ds.Tables("RelationRulePaths")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRulePathsDataTable(ds.Tables("RelationRulePaths")))
            End If
            If (Not (ds.Tables("RelationRules")) Is Nothing) Then
                MyBase.Tables.Add(New RelationRulesDataTable(ds.Tables("RelationRules")))
            End If
            If (Not (ds.Tables("Security")) Is Nothing) Then
                MyBase.Tables.Add(New SecurityDataTable(ds.Tables("Security")))
            End If
            If (Not (ds.Tables("Servers")) Is Nothing) Then
                MyBase.Tables.Add(New ServersDataTable(ds.Tables("Servers")))
            End If
            If (Not (ds.Tables("SmtpProfiles")) Is Nothing) Then
                MyBase.Tables.Add(New SmtpProfilesDataTable(ds.Tables("SmtpProfiles")))
            End If
            If (Not (ds.Tables("JobLog")) Is Nothing) Then
                MyBase.Tables.Add(New JobLogDataTable(ds.Tables("JobLog")))
            End If
            If (Not (ds.Tables("FtpProfiles")) Is Nothing) Then
                MyBase.Tables.Add(New FtpProfilesDataTable(ds.Tables("FtpProfiles")))
            End If
            If (Not (ds.Tables("Alerts")) Is Nothing) Then
                MyBase.Tables.Add(New AlertsDataTable(ds.Tables("Alerts")))
            End If
            If (Not (ds.Tables("AlertFilters")) Is Nothing) Then
                MyBase.Tables.Add(New AlertFiltersDataTable(ds.Tables("AlertFilters")))
            End If
            If (Not (ds.Tables("Schedules")) Is Nothing) Then
                MyBase.Tables.Add(New SchedulesDataTable(ds.Tables("Schedules")))
            End If
            If (Not (ds.Tables("RootPaths")) Is Nothing) Then
                MyBase.Tables.Add(New RootPathsDataTable(ds.Tables("RootPaths")))
            End If
            ' Dataset-level settings are copied from the parsed schema before the merge, so the
            ' merge runs under the sender's name, prefix, namespace, locale, case sensitivity and
            ' constraint setting.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            ' Merge with preserveChanges False and MissingSchemaAction.Add pulls in each schema
            ' element of the temporary set not already present, such as relations, constraints and
            ' any table not caught by the name checks above. Tables already added are matched by
            ' name and keep their typed class. The temporary set carries schema only, so no rows
            ' arrive here.
            Me.Merge(ds, False, System.Data.MissingSchemaAction.Add)
            ' Called only once every wrapped table and the merged schema elements are in place.
            Me.InitVars()
        Else
            ' On this path the whole schema string is read directly into this instance. The tables
            ' are created by ReadXmlSchema itself, and no InitVars call follows here.
            Me.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Row data is loaded only now, after the schema exists on either path, because rows cannot
        ' be placed into tables that have not yet been created.
        Me.GetSerializationData(info, context)
        ' As in the parameterless constructor, the handler is hooked only after all tables,
        ' relations and rows are in place, so the restore itself never invokes SchemaChanged.
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged

        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        ' Me.Relations here and MyBase.Tables above reach the same base collections, because the
        ' shadowing properties below only return MyBase's.
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    ''' <summary>
    ''' Read-only accessor for one typed table. Browsable False hides it from property grids, and
    ''' DesignerSerializationVisibility Content tells design-time serialization to persist the
    ''' table's contents rather than the reference. Every table property below follows this pattern
    ''' and returns only its private field, with no lookup in the Tables collection.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property AgentAdapters() As AgentAdaptersDataTable
        Get
            Return Me.tableAgentAdapters
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property MELRADEX_Control() As MELRADEX_ControlDataTable
        Get
            Return Me.tableMELRADEX_Control
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property AgentConfigs() As AgentConfigsDataTable
        Get
            Return Me.tableAgentConfigs
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property AgentConnections() As AgentConnectionsDataTable
        Get
            Return Me.tableAgentConnections
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property AlertDefns() As AlertDefnsDataTable
        Get
            Return Me.tableAlertDefns
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ArchiveRuleIntervals() As ArchiveRuleIntervalsDataTable
        Get
            Return Me.tableArchiveRuleIntervals
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property ArchiveRules() As ArchiveRulesDataTable
        Get
            Return Me.tableArchiveRules
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property DesktopFolders() As DesktopFoldersDataTable
        Get
            Return Me.tableDesktopFolders
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property FileActions() As FileActionsDataTable
        Get
            Return Me.tableFileActions
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property FileHistory() As FileHistoryDataTable
        Get
            Return Me.tableFileHistory
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property JobDefinitions() As JobDefinitionsDataTable
        Get
            Return Me.tableJobDefinitions
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property JobStatistics() As JobStatisticsDataTable
        Get
            Return Me.tableJobStatistics
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Licenses() As LicensesDataTable
        Get
            Return Me.tableLicenses
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property MonitorIntervals() As MonitorIntervalsDataTable
        Get
            Return Me.tableMonitorIntervals
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Nodes() As NodesDataTable
        Get
            Return Me.tableNodes
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Preview() As PreviewDataTable
        Get
            Return Me.tablePreview
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property PriorityDefinitions() As PriorityDefinitionsDataTable
        Get
            Return Me.tablePriorityDefinitions
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Queue() As QueueDataTable
        Get
            Return Me.tableQueue
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property RelationRoots() As RelationRootsDataTable
        Get
            Return Me.tableRelationRoots
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property RelationRulePaths() As RelationRulePathsDataTable
        Get
            Return Me.tableRelationRulePaths
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property RelationRules() As RelationRulesDataTable
        Get
            Return Me.tableRelationRules
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Security() As SecurityDataTable
        Get
            Return Me.tableSecurity
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Servers() As ServersDataTable
        Get
            Return Me.tableServers
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property SmtpProfiles() As SmtpProfilesDataTable
        Get
            Return Me.tableSmtpProfiles
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property JobLog() As JobLogDataTable
        Get
            Return Me.tableJobLog
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property FtpProfiles() As FtpProfilesDataTable
        Get
            Return Me.tableFtpProfiles
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Alerts() As AlertsDataTable
        Get
            Return Me.tableAlerts
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property AlertFilters() As AlertFiltersDataTable
        Get
            Return Me.tableAlertFilters
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Schedules() As SchedulesDataTable
        Get
            Return Me.tableSchedules
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property RootPaths() As RootPathsDataTable
        Get
            Return Me.tableRootPaths
        End Get
    End Property

    ''' <summary>
    ''' Overrides the base property with a plain backing field, so setting it only records the
    ''' choice. The base DataSet reads this property when serializing, and the deserialization
    ''' constructor above branches on the mode the sender recorded. Browsable True with Visible
    ''' persistence shows the setting in property grids and saves it at design time.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.BrowsableAttribute(True), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property SchemaSerializationMode() As System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As System.Data.SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Uses Shadows rather than Overrides because the base property cannot be overridden. It
    ''' returns the very same collection and only adds Hidden, so design-time serialization skips
    ''' it. Code holding a plain DataSet reference still reaches the base property, with the same
    ''' result.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    ''' <summary>
    ''' Same shadowing as Tables, applied to the relations collection.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    ''' <summary>
    ''' Hook the base DataSet calls when a derived set must lay down its own structure. It repeats
    ''' the parameterless constructor's BeginInit, InitClass and EndInit sequence but does not
    ''' attach the SchemaChanged handler.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Copies the structure without rows and returns it as a DataSet.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Public Overrides Function Clone() As DataSet
        ' The base Clone creates an instance of the runtime type, which is why the cast back to
        ' DBTables succeeds.
        Dim cln As DBTables = CType(MyBase.Clone, DBTables)
        cln.InitVars()
        ' The mode lives in this class's own field, so the copy would otherwise keep its field
        ' initializer value of IncludeSchema. Copying it by hand preserves, for example, a mode of
        ' ExcludeSchema on the clone.
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    ''' <summary>
    ''' Returning False keeps design-time code serialization from writing out the Tables collection.
    ''' The constructors rebuild the typed tables through InitClass instead.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Same as above for Relations. Relations come back with the structure the constructors build,
    ''' not from persisted design-time output.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function
End Class
