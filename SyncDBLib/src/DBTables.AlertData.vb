Option Explicit On

Partial Public Class DBTables
    ''' <summary>
    ''' The AlertData property returns this field as it stands.
    ''' </summary>
    Private tableAlertData As AlertDataDataTable

    ''' <summary>The users that alerts can be sent to, by name.</summary>
    Public ReadOnly Property AlertData() As AlertDataDataTable
        Get
            Return Me.tableAlertData
        End Get
    End Property

    ''' <summary>
    ''' Designer and XML serialization look for a ShouldSerialize method named after a property.
    ''' Returning False makes them leave AlertData out when they write this data set.
    ''' </summary>
    Private Function ShouldSerializeAlertData() As Boolean
        Return False
    End Function

    ''' <summary>Table AlertData: one row a user to alert (AlertName), with the address and the mail profile
    ''' alerts go to.</summary>
    <Global.System.Serializable()>
    Partial Public Class AlertDataDataTable
        Inherits Global.System.Data.TypedTableBase(Of AlertDataRow)

        ''' <summary>
        ''' Names the table, then builds its columns and key between BeginInit and EndInit so they
        ''' are applied as one unit.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.TableName = "AlertData"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        ''' <summary>
        ''' Copies only the source table's name, prefix and minimum capacity.
        ''' </summary>
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        ''' <summary>
        ''' The base constructor restores columns, rows and constraints from the serialized data.
        ''' </summary>
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' An index outside 0 to Rows.Count minus 1 throws. The cast holds because
        ''' NewRowFromBuilder creates every row of this table.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal index As Integer) As AlertDataRow
            Get
                Return CType(Me.Rows(index), AlertDataRow)
            End Get
        End Property

        ''' <summary>
        ''' The row must come from NewAlertDataRow on this table and not yet be added. A duplicate
        ''' or DBNull AlertName makes Rows.Add throw.
        ''' </summary>
        Public Overloads Sub AddAlertDataRow(ByVal row As AlertDataRow)
            Me.Rows.Add(row)
        End Sub

        Public Function NewAlertDataRow() As AlertDataRow
            Return CType(Me.NewRow, AlertDataRow)
        End Function

        ''' <summary>The row of AlertName; Nothing when there is none.</summary>
        Public Function FindByAlertName(ByVal AlertName As String) As AlertDataRow
            ' Rows.Find searches the primary key set in InitClass, so the one-element array holds
            ' only the AlertName value.
            Return CType(Me.Rows.Find(New Object() {AlertName}), AlertDataRow)
        End Function

        Friend Sub InitVars()
        End Sub

        Private Sub InitClass()
            ' AlertName is built as its own object so the same column can be passed to the key
            ' constraint below. By insertion order, AlertName is index 0 and LastAlterUser is
            ' index 5.
            Dim Key As New Global.System.Data.DataColumn("AlertName", GetType(String))
            Me.Columns.Add(Key)
            Me.Columns.Add("AlertAddress", GetType(String))
            Me.Columns.Add("AlertProfile", GetType(String))
            Me.Columns.Add("Flags", GetType(Integer))
            Me.Columns.Add("LastAlterDate", GetType(Date))
            Me.Columns.Add("LastAlterUser", GetType(String))
            ' True makes AlertName the primary key, which Rows.Find in FindByAlertName needs. A
            ' second row with the same name throws ConstraintException on add.
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Key}, True))
            ' An AlertName left as DBNull is rejected with NoNullAllowedException when the row is
            ' added.
            Key.AllowDBNull = False
        End Sub

        ''' <summary>
        ''' The base class calls this when it clones or copies the table, so the new table is an
        ''' AlertDataDataTable too.
        ''' </summary>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New AlertDataDataTable()
        End Function

        ''' <summary>
        ''' NewRow builds rows through here, so the casts to AlertDataRow elsewhere in this class
        ''' succeed.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New AlertDataRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(AlertDataRow)
        End Function
    End Class

    ''' <summary>A row of table AlertData.</summary>
    Partial Public Class AlertDataRow
        Inherits Global.System.Data.DataRow

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property AlertName() As String
            Get
                ' There is no null check here. The column disallows DBNull once the row is in the
                ' table, but a fresh row read before AlertName is set fails the cast.
                Return CType(Me("AlertName"), String)
            End Get
            Set(value As String)
                Me("AlertName") = value
            End Set
        End Property

        Public Property AlertAddress() As String
            Get
                ' A DBNull address reads as an empty string, so an unset address looks the same as
                ' a stored empty one.
                Return If(Me.IsNull("AlertAddress"), "", CType(Me("AlertAddress"), String))
            End Get
            Set(value As String)
                Me("AlertAddress") = value
            End Set
        End Property

        Public Property AlertProfile() As String
            Get
                Return If(Me.IsNull("AlertProfile"), "", CType(Me("AlertProfile"), String))
            End Get
            Set(value As String)
                Me("AlertProfile") = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                ' A DBNull Flags reads as 0, the same as a row whose flags are all clear.
                Return If(Me.IsNull("Flags"), 0, CType(Me("Flags"), Integer))
            End Get
            Set(value As Integer)
                Me("Flags") = value
            End Set
        End Property

        Public Property LastAlterDate() As Date
            Get
                ' Date is a value type, so a DBNull date reads as the fixed default in the
                ' literal.
                Return If(Me.IsNull("LastAlterDate"), #1/1/1900#, CType(Me("LastAlterDate"), Date))
            End Get
            Set(value As Date)
                Me("LastAlterDate") = value
            End Set
        End Property

        Public Property LastAlterUser() As String
            Get
                Return If(Me.IsNull("LastAlterUser"), "", CType(Me("LastAlterUser"), String))
            End Get
            Set(value As String)
                Me("LastAlterUser") = value
            End Set
        End Property
    End Class
End Class
