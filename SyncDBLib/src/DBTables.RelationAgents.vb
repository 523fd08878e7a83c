Option Explicit On

Partial Public Class DBTables
    ''' <summary>
    ''' Backs RelationAgents, which returns this field as is, so the property reads Nothing until
    ''' the field is assigned.
    ''' </summary>
    Private tableRelationAgents As RelationAgentsDataTable

    ''' <summary>The agents of each relation, with the login each relation uses on them.</summary>
    Public ReadOnly Property RelationAgents() As RelationAgentsDataTable
        Get
            Return Me.tableRelationAgents
        End Get
    End Property

    ''' <summary>
    ''' Under the designer's ShouldSerialize naming rule, False keeps the RelationAgents property
    ''' out of designer serialization.
    ''' </summary>
    Private Function ShouldSerializeRelationAgents() As Boolean
        Return False
    End Function

    ''' <summary>Table RelationAgents: one row a relation (RelationId) and agent (AgentId, a ServerId),
    ''' with the login (AgentReg1, AgentReg2, stored encoded) the relation uses on the agent.</summary>
    <Global.System.Serializable()>
    Partial Public Class RelationAgentsDataTable
        Inherits Global.System.Data.TypedTableBase(Of RelationAgentsRow)

        ''' <summary>
        ''' InitClass runs between BeginInit and EndInit, so the columns and key constraint are
        ''' added as one initialization batch.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.TableName = "RelationAgents"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        ''' <summary>
        ''' Only the name, prefix and minimum capacity are copied. InitClass is not called, so this
        ''' table starts with no columns or key until they are supplied later, as the Merge in the
        ''' DBTables deserializing constructor does.
        ''' </summary>
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Every row comes from NewRowFromBuilder, so the cast holds. An index outside 0 to
        ''' Rows.Count - 1 makes the Rows indexer throw.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal index As Integer) As RelationAgentsRow
            Get
                Return CType(Me.Rows(index), RelationAgentsRow)
            End Get
        End Property

        ''' <summary>
        ''' With EnforceConstraints on, a second row with the same RelationId and AgentId pair
        ''' breaks Constraint1 and throws.
        ''' </summary>
        Public Overloads Sub AddRelationAgentsRow(ByVal row As RelationAgentsRow)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' The new row is detached and its key columns hold DBNull until set. It joins the table
        ''' only when passed to AddRelationAgentsRow.
        ''' </summary>
        Public Function NewRelationAgentsRow() As RelationAgentsRow
            Return CType(Me.NewRow, RelationAgentsRow)
        End Function

        ''' <summary>The row of the relation and agent; Nothing when there is none.</summary>
        Public Function FindByRelationIdAgentId(ByVal RelationId As Integer, ByVal AgentId As Integer) As RelationAgentsRow
            ' Find takes the values in primary-key order, so (3, 7) matches RelationId 3 with
            ' AgentId 7. A table with no primary key makes Find throw.
            Return CType(Me.Rows.Find(New Object() {RelationId, AgentId}), RelationAgentsRow)
        End Function

        ''' <summary>
        ''' Left empty because rows read their columns by name, so there are no column fields to
        ''' cache.
        ''' </summary>
        Friend Sub InitVars()
        End Sub

        Private Sub InitClass()
            ' Both key columns refuse DBNull, so a row can be added only once RelationId and
            ' AgentId are set.
            Dim Relation As New Global.System.Data.DataColumn("RelationId", GetType(Integer)) With {.AllowDBNull = False}
            Dim Agent As New Global.System.Data.DataColumn("AgentId", GetType(Integer)) With {.AllowDBNull = False}
            Me.Columns.Add(Relation)
            Me.Columns.Add(Agent)
            ' The other five columns allow DBNull, and the row getters turn it into a default
            ' value.
            Me.Columns.Add("AgentReg1", GetType(String))
            Me.Columns.Add("AgentReg2", GetType(String))
            Me.Columns.Add("Flags", GetType(Integer))
            Me.Columns.Add("LastAlterDate", GetType(Date))
            Me.Columns.Add("LastAlterUser", GetType(String))
            ' True makes RelationId and AgentId the primary key. This rejects duplicate pairs and
            ' gives FindByRelationIdAgentId its lookup.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Relation, Agent}, True))
        End Sub

        ''' <summary>
        ''' Base operations that build a new table of this kind, such as Clone, get a
        ''' RelationAgentsDataTable through this.
        ''' </summary>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New RelationAgentsDataTable()
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New RelationAgentsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(RelationAgentsRow)
        End Function
    End Class

    ''' <summary>A row of table RelationAgents.</summary>
    Partial Public Class RelationAgentsRow
        Inherits Global.System.Data.DataRow

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property RelationId() As Integer
            Get
                ' A row fresh from NewRelationAgentsRow still holds DBNull here, so this cast
                ' throws InvalidCastException. The same holds for AgentId.
                Return CType(Me("RelationId"), Integer)
            End Get
            Set(value As Integer)
                Me("RelationId") = value
            End Set
        End Property

        Public Property AgentId() As Integer
            Get
                Return CType(Me("AgentId"), Integer)
            End Get
            Set(value As Integer)
                Me("AgentId") = value
            End Set
        End Property

        Public Property AgentReg1() As String
            Get
                ' DBNull reads as "", so callers cannot tell a null login from an empty one.
                Return If(Me.IsNull("AgentReg1"), "", CType(Me("AgentReg1"), String))
            End Get
            Set(value As String)
                Me("AgentReg1") = value
            End Set
        End Property

        Public Property AgentReg2() As String
            Get
                Return If(Me.IsNull("AgentReg2"), "", CType(Me("AgentReg2"), String))
            End Get
            Set(value As String)
                Me("AgentReg2") = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                ' DBNull reads as 0, the same as a stored zero.
                Return If(Me.IsNull("Flags"), 0, CType(Me("Flags"), Integer))
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property

        Public Property LastAlterDate() As Date
            Get
                ' DBNull reads as the fixed date in the literal, not Date.MinValue, so a missing
                ' date shows up as that value.
                Return If(Me.IsNull("LastAlterDate"), #1/1/1900#, CType(Me("LastAlterDate"), Date))
            End Get
            Set(value As Date)
                Me("LastAlterDate") = value
            End Set
        End Property

        Public Property LastAlterUser() As String
            Get
                ' As with the logins, DBNull reads as "".
                Return If(Me.IsNull("LastAlterUser"), "", CType(Me("LastAlterUser"), String))
            End Get
            Set(value As String)
                Me("LastAlterUser") = value
            End Set
        End Property
    End Class
End Class
